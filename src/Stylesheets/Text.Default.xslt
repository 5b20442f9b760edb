<?xml version="1.0"?>
<!-- The default text output: a saved list as lines, one line an item. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="UTF-8"/>
  <xsl:template match="/Items">
    <xsl:value-of select="@PlayerName"/> - <xsl:value-of select="@Server"/> (<xsl:value-of select="@Type"/>)<xsl:text>&#10;</xsl:text>
    <xsl:for-each select="Item">
      <xsl:value-of select="@ItemName"/> [<xsl:value-of select="@ItemCategory"/>] Value: <xsl:value-of select="@Value"/> Burden: <xsl:value-of select="@Burden"/>
      <xsl:if test="@MaterialName"> Material: <xsl:value-of select="@MaterialName"/></xsl:if>
      <xsl:if test="@Workmanship"> Work: <xsl:value-of select="@Workmanship"/></xsl:if>
      <xsl:for-each select="Spells/Spell"> - <xsl:value-of select="."/></xsl:for-each>
      <xsl:text>&#10;</xsl:text>
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>
