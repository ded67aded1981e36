<?xml version="1.0" encoding="utf-8"?>
<!-- PNML, as Pnml2Any exports it, to CPN Tools XML of file format 6: one CPN page per net with
     the places, transitions and arcs of all its pages; reference nodes stand for the node they
     refer to. PNML elements are matched by local name, in any namespace. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" encoding="iso-8859-1"
              doctype-public="-//CPN//DTD CPNXML 1.0//EN" doctype-system="http://cpntools.org/DTD/6/cpn.dtd"/>

  <xsl:key name="node" match="*[@id]" use="@id"/>

  <xsl:template match="/">
    <workspaceElements>
      <generator tool="CPN Tools" version="4.0.1" format="6"/>
      <cpnet>
        <globbox>
          <color id="UNIT"><id>UNIT</id><unit/></color>
        </globbox>
        <xsl:apply-templates select="*[local-name()='pnml']/*[local-name()='net']"/>
      </cpnet>
    </workspaceElements>
  </xsl:template>

  <xsl:template match="*[local-name()='net']">
    <page id="{@id}">
      <pageattr name="{@id}"/>
      <xsl:apply-templates select=".//*[local-name()='place' or local-name()='transition' or local-name()='arc']"/>
    </page>
  </xsl:template>

  <xsl:template match="*[local-name()='place']">
    <place id="{@id}">
      <xsl:call-template name="posattr"/>
      <text><xsl:call-template name="name"/></text>
      <ellipse w="40" h="40"/>
      <type id="{@id}.type"><posattr x="0" y="0"/><text>UNIT</text></type>
      <initmark id="{@id}.initmark">
        <posattr x="0" y="0"/>
        <xsl:variable name="tokens" select="normalize-space(*[local-name()='initialMarking']/*[local-name()='text'])"/>
        <text><xsl:if test="$tokens != '' and $tokens != '0'"><xsl:value-of select="$tokens"/>`()</xsl:if></text>
      </initmark>
    </place>
  </xsl:template>

  <xsl:template match="*[local-name()='transition']">
    <trans id="{@id}" explicit="false">
      <xsl:call-template name="posattr"/>
      <text><xsl:call-template name="name"/></text>
      <box w="40" h="40"/>
    </trans>
  </xsl:template>

  <xsl:template match="*[local-name()='arc']">
    <xsl:variable name="source"><xsl:call-template name="deref"><xsl:with-param name="id" select="@source"/></xsl:call-template></xsl:variable>
    <xsl:variable name="target"><xsl:call-template name="deref"><xsl:with-param name="id" select="@target"/></xsl:call-template></xsl:variable>
    <xsl:variable name="fromPlace" select="local-name(key('node', $source)) = 'place'"/>
    <xsl:variable name="weight" select="normalize-space(*[local-name()='inscription']/*[local-name()='text'])"/>
    <arc id="{@id}">
      <xsl:attribute name="orientation"><xsl:choose><xsl:when test="$fromPlace">PtoT</xsl:when><xsl:otherwise>TtoP</xsl:otherwise></xsl:choose></xsl:attribute>
      <posattr x="0" y="0"/>
      <xsl:choose>
        <xsl:when test="$fromPlace"><transend idref="{$target}"/><placeend idref="{$source}"/></xsl:when>
        <xsl:otherwise><transend idref="{$source}"/><placeend idref="{$target}"/></xsl:otherwise>
      </xsl:choose>
      <annot id="{@id}.annot">
        <posattr x="0" y="0"/>
        <text><xsl:choose><xsl:when test="$weight != ''"><xsl:value-of select="$weight"/></xsl:when><xsl:otherwise>1</xsl:otherwise></xsl:choose>`()</text>
      </annot>
    </arc>
  </xsl:template>

  <!-- The id of the node that a reference node refers to, followed to the end. -->
  <xsl:template name="deref">
    <xsl:param name="id"/>
    <xsl:choose>
      <xsl:when test="key('node', $id)/@ref">
        <xsl:call-template name="deref"><xsl:with-param name="id" select="key('node', $id)/@ref"/></xsl:call-template>
      </xsl:when>
      <xsl:otherwise><xsl:value-of select="$id"/></xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <!-- CPN's y axis points up, PNML's down. -->
  <xsl:template name="posattr">
    <xsl:variable name="position" select="*[local-name()='graphics']/*[local-name()='position']"/>
    <posattr x="{sum($position/@x)}" y="{-sum($position/@y)}"/>
  </xsl:template>

  <xsl:template name="name">
    <xsl:value-of select="*[local-name()='name']/*[local-name()='text']"/>
  </xsl:template>
</xsl:stylesheet>
