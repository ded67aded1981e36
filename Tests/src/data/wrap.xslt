<?xml version="1.0" encoding="utf-8"?>
<!-- Test data: puts whatever the root holds into a pnml root. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="/*"><pnml><xsl:copy-of select="*"/></pnml></xsl:template>
</xsl:stylesheet>
