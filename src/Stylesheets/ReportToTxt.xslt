<?xml version="1.0" encoding="utf-8"?>
<!-- Renders a BatchSepReportDocument as plain text. The reporter writes the result through an
     XmlTextWriter, which ignores xsl:output and escapes text, so the whole text is built in a
     variable and written once with escaping disabled. -->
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
    <xsl:call-template name="underlined">
      <xsl:with-param name="s" select="Title"/>
      <xsl:with-param name="c" select="'='"/>
    </xsl:call-template>
    <xsl:value-of select="concat('Input file: ', InputFilename, $nl)"/>
    <xsl:value-of select="concat('Date: ', Date, $nl)"/>
    <xsl:value-of select="concat('Time: ', Time, $nl)"/>
    <xsl:value-of select="concat('Version: ', Version, $nl, $nl)"/>
  </xsl:template>

  <xsl:template match="Inputs">
    <xsl:call-template name="underlined">
      <xsl:with-param name="s" select="'INPUTS'"/>
      <xsl:with-param name="c" select="'='"/>
    </xsl:call-template>
    <xsl:value-of select="$nl"/>
    <xsl:apply-templates select="InputForm"/>
  </xsl:template>

  <xsl:template match="Results">
    <xsl:variable name="point">
      <xsl:apply-templates select="ResultPoint/ResultDescription/*[1]" mode="point"/>
    </xsl:variable>
    <xsl:call-template name="underlined">
      <xsl:with-param name="s" select="concat('RESULTS: ', $point)"/>
      <xsl:with-param name="c" select="'='"/>
    </xsl:call-template>
    <xsl:for-each select="ResultPoint/OperatingStepName">
      <xsl:value-of select="concat('Operating step: ', ., $nl)"/>
    </xsl:for-each>
    <xsl:value-of select="concat('Simulation time: ', ResultPoint/SimulationTime, $nl)"/>
    <xsl:value-of select="concat('Batch number: ', ResultPoint/BatchNumber, $nl)"/>
    <xsl:for-each select="ResultPoint/@Description">
      <xsl:value-of select="concat(., $nl)"/>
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
    <xsl:call-template name="underlined">
      <xsl:with-param name="s">
        <xsl:value-of select="@Name"/>
        <xsl:if test="@NodeType">
          <xsl:value-of select="concat(' (', @NodeType, ')')"/>
        </xsl:if>
      </xsl:with-param>
      <xsl:with-param name="c" select="'-'"/>
    </xsl:call-template>
    <xsl:for-each select="Status">
      <xsl:value-of select="concat('Status: ', ., $nl)"/>
    </xsl:for-each>
    <xsl:for-each select="Active">
      <xsl:value-of select="concat('Active: ', ., $nl)"/>
    </xsl:for-each>
    <xsl:value-of select="$nl"/>
    <xsl:apply-templates select="Tab|DataElement|Table"/>
  </xsl:template>

  <xsl:template match="Tab">
    <xsl:value-of select="concat('  Tab: ', @Name, $nl)"/>
    <xsl:apply-templates select="Tab|DataElement|Table"/>
    <xsl:value-of select="$nl"/>
  </xsl:template>

  <xsl:template match="DataElement">
    <xsl:text>    </xsl:text>
    <xsl:value-of select="Text"/>
    <xsl:call-template name="repeat">
      <xsl:with-param name="n" select="40 - string-length(Text)"/>
    </xsl:call-template>
    <xsl:value-of select="concat(' ', Value)"/>
    <xsl:if test="Units">
      <xsl:value-of select="concat(' ', Units)"/>
    </xsl:if>
    <xsl:value-of select="$nl"/>
  </xsl:template>

  <xsl:template match="Table">
    <xsl:value-of select="concat('    ', @Name, $nl)"/>
    <xsl:for-each select="HeaderRow|UnitsRow|Row">
      <xsl:text>    </xsl:text>
      <xsl:for-each select="RowDataElement">
        <xsl:sort select="@ColNumber" data-type="number"/>
        <xsl:variable name="col" select="@ColNumber"/>
        <!-- The Width attribute of the header cell, else the longest text of the column. -->
        <xsl:variable name="width">
          <xsl:variable name="w" select="../../HeaderRow/RowDataElement[@ColNumber = $col]/@Width"/>
          <xsl:choose>
            <xsl:when test="number($w) &gt; 0">
              <xsl:value-of select="$w"/>
            </xsl:when>
            <xsl:otherwise>
              <xsl:for-each select="../../*/RowDataElement[@ColNumber = $col]">
                <xsl:sort select="string-length(.)" data-type="number" order="descending"/>
                <xsl:if test="position() = 1">
                  <xsl:value-of select="string-length(.)"/>
                </xsl:if>
              </xsl:for-each>
            </xsl:otherwise>
          </xsl:choose>
        </xsl:variable>
        <xsl:value-of select="."/>
        <xsl:call-template name="repeat">
          <xsl:with-param name="n" select="$width + 2 - string-length(.)"/>
        </xsl:call-template>
      </xsl:for-each>
      <xsl:value-of select="$nl"/>
    </xsl:for-each>
    <xsl:if test="following-sibling::*">
      <xsl:value-of select="$nl"/>
    </xsl:if>
  </xsl:template>

  <!-- s, then a line of c as long as s. -->
  <xsl:template name="underlined">
    <xsl:param name="s"/>
    <xsl:param name="c"/>
    <xsl:value-of select="concat($s, $nl)"/>
    <xsl:call-template name="repeat">
      <xsl:with-param name="n" select="string-length($s)"/>
      <xsl:with-param name="c" select="$c"/>
    </xsl:call-template>
    <xsl:value-of select="$nl"/>
  </xsl:template>

  <!-- c written n times (nothing when n is 0 or less). -->
  <xsl:template name="repeat">
    <xsl:param name="n"/>
    <xsl:param name="c" select="' '"/>
    <xsl:if test="$n &gt; 0">
      <xsl:value-of select="$c"/>
      <xsl:call-template name="repeat">
        <xsl:with-param name="n" select="$n - 1"/>
        <xsl:with-param name="c" select="$c"/>
      </xsl:call-template>
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>
