<?xml version="1.0" encoding="utf-8"?>
<!--
  Stand-in for the host program's rule Template2Errors.ParseErrors2Errors: the parse error list to
  the error page (well-formed XHTML).

  It runs on any document (the caller passes an empty BE:TEMPLATEERRORS root) and reads
    FILENAME         path or URL of the parse error list (BE:PERRORS, made by HTMLParse2Perrors)
    FILENAMEVERRORS  optional second list of the same form, listed after the first
    MIMEPATH         folder of the page's style sheet errors.css (ends in a separator)
    RSWADMD          page texts, as a node set (the loaded file) or a path: <md><text id="...">...</text></md>
    RSWADTAGLIST     known template tags, as a node set or a path: <taglist><tag name="bi:item" text="..."/></taglist>

  The page (namespace http://www.w3.org/1999/xhtml) holds, in this order:
    <input type="hidden" id="exchangevalue" name="exchangevalue" value=""/>
    <input type="hidden" id="exchangestr" name="exchangestr" value=""/>
    <input type="text" id="exchangeupdate" name="exchangeupdate" value=""/>   (hidden by style)
    <ul id="errors">
      <li id="err1" class="Error" data-value="L;C;K" data-str="text" data-line="L" data-col="C" data-key="K">...</li> ...
    </ul>
  (or <p id="noerrors"> when there are none). Choosing an entry (its onclick) copies data-value
  to exchangevalue and data-str to exchangestr, sets exchangeupdate to the entry's id and fires
  exchangeupdate's change event; the host reads the two fields in that event.
-->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
    xmlns:BE="http://xml.sap.com/2005/01/bi/wad/bisp"
    xmlns:exsl="http://exslt.org/common"
    xmlns="http://www.w3.org/1999/xhtml"
    exclude-result-prefixes="BE exsl">
  <xsl:output method="xml" encoding="utf-8" indent="yes" omit-xml-declaration="yes"/>

  <xsl:param name="FILENAME" select="''"/>
  <xsl:param name="FILENAMEVERRORS" select="''"/>
  <xsl:param name="MIMEPATH" select="''"/>
  <xsl:param name="RSWADMD" select="''"/>
  <xsl:param name="RSWADTAGLIST" select="''"/>

  <!-- A file parameter may come as a node set (the loaded file) or as a path or URL (a string,
       read with document(); document('') is this stylesheet, so an empty one gives nothing). -->
  <xsl:variable name="mdRTF">
    <xsl:choose>
      <xsl:when test="exsl:object-type($RSWADMD) = 'node-set'"><xsl:copy-of select="$RSWADMD/md"/></xsl:when>
      <xsl:otherwise><xsl:copy-of select="document($RSWADMD)/md"/></xsl:otherwise>
    </xsl:choose>
  </xsl:variable>
  <xsl:variable name="tagsRTF">
    <xsl:choose>
      <xsl:when test="exsl:object-type($RSWADTAGLIST) = 'node-set'"><xsl:copy-of select="$RSWADTAGLIST/taglist"/></xsl:when>
      <xsl:otherwise><xsl:copy-of select="document($RSWADTAGLIST)/taglist"/></xsl:otherwise>
    </xsl:choose>
  </xsl:variable>
  <xsl:variable name="md" select="exsl:node-set($mdRTF)/md"/>
  <xsl:variable name="tags" select="exsl:node-set($tagsRTF)/taglist/tag"/>
  <xsl:variable name="list1" select="document($FILENAME)/BE:PERRORS/BE:PERROR"/>
  <xsl:variable name="list2" select="document($FILENAMEVERRORS)/BE:PERRORS/BE:PERROR"/>

  <!-- A page text from RSWADMD, else the default. -->
  <xsl:template name="text">
    <xsl:param name="id"/>
    <xsl:param name="default"/>
    <xsl:choose>
      <xsl:when test="$md/text[@id = $id]"><xsl:value-of select="$md/text[@id = $id]"/></xsl:when>
      <xsl:otherwise><xsl:value-of select="$default"/></xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <xsl:template match="/">
    <html>
      <head>
        <title>
          <xsl:call-template name="text">
            <xsl:with-param name="id" select="'title'"/>
            <xsl:with-param name="default" select="'Parse Errors'"/>
          </xsl:call-template>
        </title>
        <xsl:if test="$MIMEPATH != ''">
          <link rel="stylesheet" type="text/css" href="{concat($MIMEPATH, 'errors.css')}"/>
        </xsl:if>
        <script type="text/javascript">
function gotoErr(li) {
  document.getElementById('exchangevalue').value = li.getAttribute('data-value');
  document.getElementById('exchangestr').value = li.getAttribute('data-str');
  var u = document.getElementById('exchangeupdate');
  u.value = li.id;
  if (u.fireEvent) { u.fireEvent('onchange'); }
  else { var e = document.createEvent('HTMLEvents'); e.initEvent('change', true, true); u.dispatchEvent(e); }
  return false;
}
        </script>
      </head>
      <body>
        <form id="exchange" action="about:blank" onsubmit="return false;">
          <input type="hidden" id="exchangevalue" name="exchangevalue" value=""/>
          <input type="hidden" id="exchangestr" name="exchangestr" value=""/>
          <input type="text" id="exchangeupdate" name="exchangeupdate" value="" style="display:none"/>
        </form>
        <xsl:choose>
          <xsl:when test="$list1 | $list2">
            <ul id="errors">
              <xsl:apply-templates select="$list1"/>
              <xsl:apply-templates select="$list2">
                <xsl:with-param name="offset" select="count($list1)"/>
              </xsl:apply-templates>
            </ul>
          </xsl:when>
          <xsl:otherwise>
            <p id="noerrors">
              <xsl:call-template name="text">
                <xsl:with-param name="id" select="'noerrors'"/>
                <xsl:with-param name="default" select="'No errors'"/>
              </xsl:call-template>
            </p>
          </xsl:otherwise>
        </xsl:choose>
      </body>
    </html>
  </xsl:template>

  <xsl:template match="BE:PERROR">
    <xsl:param name="offset" select="0"/>
    <xsl:variable name="tagname" select="substring-before(concat(@key, ' '), ' ')"/>
    <li id="err{position() + $offset}" class="{@severity}" data-value="{@value}" data-str="{@str}"
        data-line="{@line}" data-col="{@col}" data-key="{@key}" onclick="return gotoErr(this);">
      <span class="severity">
        <xsl:call-template name="text">
          <xsl:with-param name="id" select="@severity"/>
          <xsl:with-param name="default" select="@severity"/>
        </xsl:call-template>
      </span>
      <!-- Separators are written with value-of: white-space-only text, in the stylesheet or in
           the page, may be dropped when either is loaded as XML. -->
      <xsl:value-of select="' '"/>
      <xsl:call-template name="text">
        <xsl:with-param name="id" select="'line'"/>
        <xsl:with-param name="default" select="'Line'"/>
      </xsl:call-template>
      <xsl:value-of select="concat(' ', @line, ', ')"/>
      <xsl:call-template name="text">
        <xsl:with-param name="id" select="'col'"/>
        <xsl:with-param name="default" select="'Column'"/>
      </xsl:call-template>
      <xsl:value-of select="concat(' ', @col, ': ')"/>
      <span class="text"><xsl:value-of select="."/></span>
      <xsl:if test="$tagname != ''">
        <span class="tag">
          <xsl:value-of select="concat(' [', @key)"/>
          <xsl:if test="$tags[@name = $tagname]">
            <xsl:value-of select="concat(': ', $tags[@name = $tagname]/@text)"/>
          </xsl:if>
          <xsl:text>]</xsl:text>
        </span>
      </xsl:if>
    </li>
  </xsl:template>
</xsl:stylesheet>
