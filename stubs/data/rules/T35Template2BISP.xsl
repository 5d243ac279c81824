<?xml version="1.0" encoding="utf-8"?>
<!--
  Rule T35Template2BISP: turns a parsed older (3.x) web template into the template markup.
  Applied in place by the XMLBIIt step of the 3.x template conversion (T32T) to the document that
  READXML produced: a bi:bisp root holding the html page, with the 3.x object blocks still as
  object/param elements.

  - An object block whose param OWNER is SAP_BW becomes a template element, by its param CMD:
      SET_DATA_PROVIDER  bi:data_provider name=NAME
      SET_PROPERTIES     bi:item type="CL_RSR_WWW_TEMPLATE_PROPERTIES" (name=NAME if given)
      GET_ITEM           bi:item name=NAME type=ITEM_CLASS (no type for a library item, which
                         only has ITEM_ID: the migration step types it from the server)
      any other CMD      bi:command type=CMD
    The other params become bi:param children (name upper case, value as written). The block's text
    (the designer's label such as "ITEM: TABLE_1") is dropped.
  - Html elements (no namespace or the HTML 4.0 namespace) are written lower case in the HTML 4.0
    namespace; elements of other namespaces (bi:, jsp:, ...) are copied.
  - A bi:jspattribute holding a bi:SAP_BW_URL or bi:SAP_BW_TEXT tag (left by the attribute wrap
    step for tags that span lines) is put back as an attribute of its element, with the tag masked
    as [SAP_BW_URL:...:SAP_BW_URL] or [SAP_BW_TEXT:...:SAP_BW_TEXT], the form the first step gives
    all other such tags. A stray bi:SAP_BW_URL or bi:SAP_BW_TEXT tag becomes that mask as text.
  Case of element and attribute names in the input does not matter.
-->
<xsl:stylesheet version="1.0"
    xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
    xmlns:bi="http://xml.sap.com/2005/01/bi/wad/bisp"
    xmlns:h="http://www.w3.org/TR/REC-html40"
    exclude-result-prefixes="h">

  <xsl:output method="xml" encoding="utf-8" indent="no"/>

  <xsl:variable name="uc" select="'ABCDEFGHIJKLMNOPQRSTUVWXYZ'"/>
  <xsl:variable name="lc" select="'abcdefghijklmnopqrstuvwxyz'"/>
  <xsl:variable name="html" select="'http://www.w3.org/TR/REC-html40'"/>

  <!-- ============================================================ plain nodes -->
  <xsl:template match="comment()|processing-instruction()|text()|@*">
    <xsl:copy/>
  </xsl:template>

  <!-- ============================================================ html elements -->
  <xsl:template match="*">
    <xsl:element name="{translate(local-name(), $uc, $lc)}" namespace="{$html}">
      <xsl:call-template name="content"/>
    </xsl:element>
  </xsl:template>

  <!-- elements of any other namespace are copied with their namespaces -->
  <xsl:template match="*[namespace-uri() != '' and namespace-uri() != 'http://www.w3.org/TR/REC-html40']" priority="1">
    <xsl:copy>
      <xsl:call-template name="content"/>
    </xsl:copy>
  </xsl:template>

  <!-- attributes first, then the wrapped SAP_BW_* attributes, then the children -->
  <xsl:template name="content">
    <xsl:apply-templates select="@*"/>
    <xsl:apply-templates select="bi:jspattribute[bi:SAP_BW_URL or bi:SAP_BW_TEXT]" mode="attribute"/>
    <xsl:apply-templates select="node()[not(self::bi:jspattribute[bi:SAP_BW_URL or bi:SAP_BW_TEXT])]"/>
  </xsl:template>

  <xsl:template match="bi:jspattribute" mode="attribute">
    <xsl:attribute name="{@name}">
      <xsl:apply-templates select="(bi:SAP_BW_URL|bi:SAP_BW_TEXT)[1]" mode="mask"/>
    </xsl:attribute>
  </xsl:template>

  <xsl:template match="bi:SAP_BW_URL|bi:SAP_BW_TEXT" priority="2">
    <xsl:apply-templates select="." mode="mask"/>
  </xsl:template>

  <xsl:template match="bi:SAP_BW_URL|bi:SAP_BW_TEXT" mode="mask">
    <xsl:value-of select="concat('[', local-name(), ':')"/>
    <xsl:for-each select="@*">
      <xsl:value-of select="concat(' ', local-name(), '=&quot;', ., '&quot;')"/>
    </xsl:for-each>
    <xsl:value-of select="concat(':', local-name(), ']')"/>
  </xsl:template>

  <!-- ============================================================ 3.x object blocks -->
  <xsl:template match="*[translate(local-name(), 'OBJECT', 'object') = 'object']" priority="3">
    <xsl:variable name="owner">
      <xsl:call-template name="param-value">
        <xsl:with-param name="name" select="'OWNER'"/>
      </xsl:call-template>
    </xsl:variable>
    <xsl:choose>
      <xsl:when test="translate($owner, $lc, $uc) = 'SAP_BW'">
        <xsl:call-template name="bw-object"/>
      </xsl:when>
      <xsl:when test="namespace-uri() = '' or namespace-uri() = $html">
        <xsl:element name="{translate(local-name(), $uc, $lc)}" namespace="{$html}">
          <xsl:call-template name="content"/>
        </xsl:element>
      </xsl:when>
      <xsl:otherwise>
        <xsl:copy>
          <xsl:call-template name="content"/>
        </xsl:copy>
      </xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <xsl:template name="bw-object">
    <xsl:variable name="cmd">
      <xsl:call-template name="param-value">
        <xsl:with-param name="name" select="'CMD'"/>
      </xsl:call-template>
    </xsl:variable>
    <xsl:variable name="name">
      <xsl:call-template name="param-value">
        <xsl:with-param name="name" select="'NAME'"/>
      </xsl:call-template>
    </xsl:variable>
    <xsl:variable name="class">
      <xsl:call-template name="param-value">
        <xsl:with-param name="name" select="'ITEM_CLASS'"/>
      </xsl:call-template>
    </xsl:variable>
    <xsl:variable name="CMD" select="translate($cmd, $lc, $uc)"/>
    <xsl:choose>
      <xsl:when test="$CMD = 'SET_DATA_PROVIDER'">
        <bi:data_provider name="{$name}">
          <xsl:call-template name="params">
            <xsl:with-param name="skip" select="'|OWNER|CMD|NAME|'"/>
          </xsl:call-template>
        </bi:data_provider>
      </xsl:when>
      <xsl:when test="$CMD = 'SET_PROPERTIES'">
        <bi:item type="CL_RSR_WWW_TEMPLATE_PROPERTIES">
          <xsl:if test="$name != ''">
            <xsl:attribute name="name"><xsl:value-of select="$name"/></xsl:attribute>
          </xsl:if>
          <xsl:call-template name="params">
            <xsl:with-param name="skip" select="'|OWNER|CMD|NAME|'"/>
          </xsl:call-template>
        </bi:item>
      </xsl:when>
      <xsl:when test="$CMD = 'GET_ITEM'">
        <bi:item name="{$name}">
          <xsl:if test="$class != ''">
            <xsl:attribute name="type"><xsl:value-of select="$class"/></xsl:attribute>
          </xsl:if>
          <xsl:call-template name="params">
            <xsl:with-param name="skip" select="'|OWNER|CMD|NAME|ITEM_CLASS|'"/>
          </xsl:call-template>
        </bi:item>
      </xsl:when>
      <xsl:otherwise>
        <bi:command type="{$CMD}">
          <xsl:call-template name="params">
            <xsl:with-param name="skip" select="'|OWNER|CMD|'"/>
          </xsl:call-template>
        </bi:command>
      </xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <!-- the param children of the current object, in document order, less those named in $skip -->
  <xsl:template name="params">
    <xsl:param name="skip"/>
    <xsl:for-each select="*[translate(local-name(), 'PARAM', 'param') = 'param']">
      <xsl:variable name="pname" select="translate(normalize-space(@*[translate(local-name(), 'NAME', 'name') = 'name']), $lc, $uc)"/>
      <xsl:if test="$pname != '' and not(contains($skip, concat('|', $pname, '|')))">
        <bi:param name="{$pname}" value="{@*[translate(local-name(), 'VALUE', 'value') = 'value']}"/>
      </xsl:if>
    </xsl:for-each>
  </xsl:template>

  <!-- value of the current object's first param with this name (upper case), '' if none -->
  <xsl:template name="param-value">
    <xsl:param name="name"/>
    <xsl:value-of select="*[translate(local-name(), 'PARAM', 'param') = 'param']
        [translate(normalize-space(@*[translate(local-name(), 'NAME', 'name') = 'name']), $lc, $uc) = $name][1]
        /@*[translate(local-name(), 'VALUE', 'value') = 'value']"/>
  </xsl:template>

</xsl:stylesheet>
