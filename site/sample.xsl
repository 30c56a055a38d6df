<?xml version="1.0"?>
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:xmld="urn:wdk-xmld" exclude-result-prefixes="xmld">
  <xsl:output method="html" />
  <xsl:template match="/page">
    <html>
      <body>
        <h1><xsl:value-of select="title" /></h1>
        <p>version: <xsl:value-of select="xmld:version()" /></p>
        <p>name: <xsl:value-of select="xmld:querystring('name')" /></p>
        <p>query: <xsl:value-of select="xmld:querystring('')" /></p>
        <p>method: <xsl:value-of select="xmld:servervariables('REQUEST_METHOD')" /></p>
        <xsl:if test="xmld:querystring('name') != ''">
          <xsl:value-of select="xmld:setsession('name', xmld:querystring('name'))" />
        </xsl:if>
        <p>name in session: <xsl:value-of select="xmld:getssession('name')" /></p>
        <p>session: <xsl:value-of select="xmld:sessionid()" /></p>
        <p><xsl:value-of select="xmld:href(title, 'sample.xmld', '_self')" disable-output-escaping="yes" /></p>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
