<?xml version="1.0" encoding="utf-8"?>
<!--
  Stand-in for the host program's rule HTMLParse2Perrors: the HTML parser's error document to the
  parse error list.

  Input (the parser's config.errxml):
    <errors>
      <error line="L" col="C" severity="Error|Warning" key="K">text</error> ...
    </errors>
    line and col are 1-based as the parser reports them; severity defaults to Error; key names
    the tag the error is about ("tag" or "tag name", e.g. "bi:item ITEM_1") and may be empty.
    Any other root, or a document without error elements, gives an empty list.

  Output (BE = http://xml.sap.com/2005/01/bi/wad/bisp):
    <BE:PERRORS count="n" errors="e" warnings="w">
      <BE:PERROR no="1" line="L" col="C" severity="Error" key="K" value="L;C;K" str="text">text</BE:PERROR> ...
    </BE:PERRORS>
    value is what the error page hands to the editor (row;col;key); str is the error text, or
    "no text yet" when the error has none.
-->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
    xmlns:BE="http://xml.sap.com/2005/01/bi/wad/bisp">
  <xsl:output method="xml" encoding="utf-8" indent="yes"/>

  <xsl:template match="/">
    <xsl:variable name="all" select="//error"/>
    <BE:PERRORS count="{count($all)}"
        errors="{count($all[not(@severity) or @severity = '' or @severity = 'Error'])}"
        warnings="{count($all[@severity = 'Warning'])}">
      <xsl:for-each select="$all">
        <xsl:variable name="line" select="normalize-space(@line)"/>
        <xsl:variable name="col" select="normalize-space(@col)"/>
        <xsl:variable name="key" select="normalize-space(@key)"/>
        <xsl:variable name="text" select="normalize-space(.)"/>
        <BE:PERROR no="{position()}" line="{$line}" col="{$col}" key="{$key}"
            value="{concat($line, ';', $col, ';', $key)}">
          <xsl:attribute name="severity">
            <xsl:choose>
              <xsl:when test="normalize-space(@severity) = ''">Error</xsl:when>
              <xsl:otherwise><xsl:value-of select="normalize-space(@severity)"/></xsl:otherwise>
            </xsl:choose>
          </xsl:attribute>
          <xsl:attribute name="str">
            <xsl:choose>
              <xsl:when test="$text = ''">no text yet</xsl:when>
              <xsl:otherwise><xsl:value-of select="$text"/></xsl:otherwise>
            </xsl:choose>
          </xsl:attribute>
          <xsl:value-of select="$text"/>
        </BE:PERROR>
      </xsl:for-each>
    </BE:PERRORS>
  </xsl:template>
</xsl:stylesheet>
