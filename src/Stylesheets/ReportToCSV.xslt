<?xml version="1.0" encoding="utf-8"?>
<!-- Renders a BatchSepReportDocument as comma-separated lines. The reporter writes the result
     through an XmlTextWriter, which ignores xsl:output and escapes text, so the whole text is
     built in a variable and written once with escaping disabled. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>

  <xsl:variable name="nl" select="'&#13;&#10;'"/>

  <xsl:template match="/">
    <xsl:variable name="out">
      <xsl:apply-templates select="BatchSepReportDocument"/>
    </xsl:variable>
    <xsl:value-of select="$out" disable-output-escaping="yes"/>
  </xsl:template>

  <xsl:template match="BatchSepReportDocument">
    <xsl:apply-templates select="Header|Inputs|Results"/>
  </xsl:template>

  <xsl:template match="Header">
    <xsl:call-template name="line">
      <xsl:with-param name="a" select="Title"/>
    </xsl:call-template>
    <xsl:call-template name="line">
      <xsl:with-param name="a" select="'Input file'"/>
      <xsl:with-param name="b" select="InputFilename"/>
    </xsl:call-template>
    <xsl:call-template name="line">
      <xsl:with-param name="a" select="'Date'"/>
      <xsl:with-param name="b" select="Date"/>
    </xsl:call-template>
    <xsl:call-template name="line">
      <xsl:with-param name="a" select="'Time'"/>
      <xsl:with-param name="b" select="Time"/>
    </xsl:call-template>
    <xsl:call-template name="line">
      <xsl:with-param name="a" select="'Version'"/>
      <xsl:with-param name="b" select="Version"/>
    </xsl:call-template>
    <xsl:value-of select="$nl"/>
  </xsl:template>

  <xsl:template match="Inputs">
    <xsl:value-of select="concat('Inputs', $nl, $nl)"/>
    <xsl:apply-templates select="InputForm"/>
  </xsl:template>

  <xsl:template match="Results">
    <xsl:call-template name="line">
      <xsl:with-param name="a" select="'Results'"/>
      <xsl:with-param name="b">
        <xsl:apply-templates select="ResultPoint/ResultDescription/*[1]" mode="point"/>
      </xsl:with-param>
    </xsl:call-template>
    <xsl:for-each select="ResultPoint/OperatingStepName">
      <xsl:call-template name="line">
        <xsl:with-param name="a" select="'Operating step'"/>
        <xsl:with-param name="b" select="."/>
      </xsl:call-template>
    </xsl:for-each>
    <xsl:call-template name="line">
      <xsl:with-param name="a" select="'Simulation time'"/>
      <xsl:with-param name="b" select="ResultPoint/SimulationTime"/>
    </xsl:call-template>
    <xsl:call-template name="line">
      <xsl:with-param name="a" select="'Batch number'"/>
      <xsl:with-param name="b" select="ResultPoint/BatchNumber"/>
    </xsl:call-template>
    <xsl:for-each select="ResultPoint/@Description">
      <xsl:call-template name="line">
        <xsl:with-param name="a" select="."/>
      </xsl:call-template>
    </xsl:for-each>
    <xsl:value-of select="$nl"/>
    <xsl:apply-templates select="ResultsForm"/>
  </xsl:template>

  <xsl:template match="StartofRun" mode="point">Start of run</xsl:template>
  <xsl:template match="EndofRun" mode="point">End of run</xsl:template>
  <xsl:template match="EndofBatch" mode="point">End of batch</xsl:template>
  <xsl:template match="EndofOperatingStep" mode="point">End of operating step</xsl:template>
  <xsl:template match="Intermediate" mode="point">Intermediate</xsl:template>

  <xsl:template match="InputForm|ResultsForm">
    <xsl:call-template name="field">
      <xsl:with-param name="s" select="@Name"/>
    </xsl:call-template>
    <xsl:if test="@NodeType">
      <xsl:text>,</xsl:text>
      <xsl:call-template name="field">
        <xsl:with-param name="s" select="@NodeType"/>
      </xsl:call-template>
    </xsl:if>
    <xsl:value-of select="$nl"/>
    <xsl:for-each select="Status">
      <xsl:call-template name="line">
        <xsl:with-param name="a" select="'Status'"/>
        <xsl:with-param name="b" select="."/>
      </xsl:call-template>
    </xsl:for-each>
    <xsl:for-each select="Active">
      <xsl:call-template name="line">
        <xsl:with-param name="a" select="'Active'"/>
        <xsl:with-param name="b" select="."/>
      </xsl:call-template>
    </xsl:for-each>
    <xsl:apply-templates select="Tab|DataElement|Table"/>
    <xsl:value-of select="$nl"/>
  </xsl:template>

  <xsl:template match="Tab">
    <xsl:call-template name="line">
      <xsl:with-param name="a" select="'Tab'"/>
      <xsl:with-param name="b" select="@Name"/>
    </xsl:call-template>
    <xsl:apply-templates select="Tab|DataElement|Table"/>
  </xsl:template>

  <xsl:template match="DataElement">
    <xsl:call-template name="line">
      <xsl:with-param name="a" select="Text"/>
      <xsl:with-param name="b" select="Value"/>
      <xsl:with-param name="c" select="Units"/>
    </xsl:call-template>
  </xsl:template>

  <xsl:template match="Table">
    <xsl:call-template name="line">
      <xsl:with-param name="a" select="'Table'"/>
      <xsl:with-param name="b" select="@Name"/>
    </xsl:call-template>
    <xsl:for-each select="HeaderRow|UnitsRow|Row">
      <xsl:for-each select="RowDataElement">
        <xsl:sort select="@ColNumber" data-type="number"/>
        <xsl:if test="position() &gt; 1">
          <xsl:text>,</xsl:text>
        </xsl:if>
        <xsl:call-template name="field">
          <xsl:with-param name="s" select="."/>
        </xsl:call-template>
      </xsl:for-each>
      <xsl:value-of select="$nl"/>
    </xsl:for-each>
  </xsl:template>

  <!-- One line of one to three fields: a, then b and c when given. -->
  <xsl:template name="line">
    <xsl:param name="a"/>
    <xsl:param name="b" select="/.."/>
    <xsl:param name="c" select="/.."/>
    <xsl:call-template name="field">
      <xsl:with-param name="s" select="$a"/>
    </xsl:call-template>
    <xsl:if test="string($b) != '' or string($c) != ''">
      <xsl:text>,</xsl:text>
      <xsl:call-template name="field">
        <xsl:with-param name="s" select="$b"/>
      </xsl:call-template>
    </xsl:if>
    <xsl:if test="string($c) != ''">
      <xsl:text>,</xsl:text>
      <xsl:call-template name="field">
        <xsl:with-param name="s" select="$c"/>
      </xsl:call-template>
    </xsl:if>
    <xsl:value-of select="$nl"/>
  </xsl:template>

  <!-- One field, in double quotes (inner quotes doubled) when it holds a comma, a quote or a
       line break. -->
  <xsl:template name="field">
    <xsl:param name="s"/>
    <xsl:choose>
      <xsl:when test="contains($s, ',') or contains($s, '&quot;') or contains($s, '&#10;') or contains($s, '&#13;')">
        <xsl:text>"</xsl:text>
        <xsl:call-template name="doublequotes">
          <xsl:with-param name="s" select="string($s)"/>
        </xsl:call-template>
        <xsl:text>"</xsl:text>
      </xsl:when>
      <xsl:otherwise>
        <xsl:value-of select="$s"/>
      </xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <xsl:template name="doublequotes">
    <xsl:param name="s"/>
    <xsl:choose>
      <xsl:when test="contains($s, '&quot;')">
        <xsl:value-of select="concat(substring-before($s, '&quot;'), '&quot;&quot;')"/>
        <xsl:call-template name="doublequotes">
          <xsl:with-param name="s" select="substring-after($s, '&quot;')"/>
        </xsl:call-template>
      </xsl:when>
      <xsl:otherwise>
        <xsl:value-of select="$s"/>
      </xsl:otherwise>
    </xsl:choose>
  </xsl:template>
</xsl:stylesheet>
