<?xml version="1.0" encoding="utf-8"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:include href="common.xsl"/>
  <xsl:template match="/weather">
    <div class="Weather"><xsl:call-template name="title"/><xsl:call-template name="extended"/></div>
  </xsl:template>
</xsl:stylesheet>
