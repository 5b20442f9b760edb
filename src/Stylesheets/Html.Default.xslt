<?xml version="1.0"?>
<!-- The default HTML output: a saved list as a table, one row an item. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="UTF-8"/>
  <xsl:template match="/Items">
    <html>
      <head><title><xsl:value-of select="@PlayerName"/> - <xsl:value-of select="@Server"/> (<xsl:value-of select="@Type"/>)</title></head>
      <body>
        <h1><xsl:value-of select="@PlayerName"/> - <xsl:value-of select="@Server"/> (<xsl:value-of select="@Type"/>)</h1>
        <table border="1">
          <tr><th>Name</th><th>Category</th><th>Value</th><th>Burden</th><th>Material</th><th>Work</th><th>Owner</th><th>Spells</th></tr>
          <xsl:for-each select="Item">
            <tr>
              <td><xsl:value-of select="@ItemName"/></td>
              <td><xsl:value-of select="@ItemCategory"/></td>
              <td><xsl:value-of select="@Value"/></td>
              <td><xsl:value-of select="@Burden"/></td>
              <td><xsl:value-of select="@MaterialName"/></td>
              <td><xsl:value-of select="@Workmanship"/></td>
              <td><xsl:value-of select="@Owner"/></td>
              <td><xsl:for-each select="Spells/Spell"><xsl:value-of select="."/><xsl:if test="position() != last()">, </xsl:if></xsl:for-each></td>
            </tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
