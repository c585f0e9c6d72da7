<?xml version="1.0" encoding="utf-8"?>
<!-- Renders a BatchSepReportDocument as an HTML page. The reporter writes the result through an
     XmlTextWriter, which ignores xsl:output and writes XML syntax, so the doctype is written as
     raw text and no element is left empty. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>

  <xsl:template match="/">
    <xsl:text disable-output-escaping="yes">&lt;!DOCTYPE html&gt;&#10;</xsl:text>
    <xsl:apply-templates select="BatchSepReportDocument"/>
  </xsl:template>

  <xsl:template match="BatchSepReportDocument">
    <html>
      <head>
        <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
        <title>
          <xsl:call-template name="text">
            <xsl:with-param name="s" select="Header/Title"/>
          </xsl:call-template>
        </title>
        <style type="text/css">table { border-collapse: collapse; margin-bottom: 1em; } th, td { border: 1px solid #808080; padding: 2px 6px; text-align: left; }</style>
      </head>
      <body>
        <xsl:apply-templates select="Header|Inputs|Results"/>
      </body>
    </html>
  </xsl:template>

  <xsl:template match="Header">
    <h1>
      <xsl:call-template name="text">
        <xsl:with-param name="s" select="Title"/>
      </xsl:call-template>
    </h1>
    <table>
      <xsl:call-template name="pair">
        <xsl:with-param name="a" select="'Input file'"/>
        <xsl:with-param name="b" select="InputFilename"/>
      </xsl:call-template>
      <xsl:call-template name="pair">
        <xsl:with-param name="a" select="'Date'"/>
        <xsl:with-param name="b" select="Date"/>
      </xsl:call-template>
      <xsl:call-template name="pair">
        <xsl:with-param name="a" select="'Time'"/>
        <xsl:with-param name="b" select="Time"/>
      </xsl:call-template>
      <xsl:call-template name="pair">
        <xsl:with-param name="a" select="'Version'"/>
        <xsl:with-param name="b" select="Version"/>
      </xsl:call-template>
    </table>
  </xsl:template>

  <xsl:template match="Inputs">
    <h2>Inputs</h2>
    <xsl:apply-templates select="InputForm"/>
  </xsl:template>

  <xsl:template match="Results">
    <h2>
      <xsl:text>Results: </xsl:text>
      <xsl:apply-templates select="ResultPoint/ResultDescription/*[1]" mode="point"/>
    </h2>
    <table>
      <xsl:for-each select="ResultPoint/OperatingStepName">
        <xsl:call-template name="pair">
          <xsl:with-param name="a" select="'Operating step'"/>
          <xsl:with-param name="b" select="."/>
        </xsl:call-template>
      </xsl:for-each>
      <xsl:call-template name="pair">
        <xsl:with-param name="a" select="'Simulation time'"/>
        <xsl:with-param name="b" select="ResultPoint/SimulationTime"/>
      </xsl:call-template>
      <xsl:call-template name="pair">
        <xsl:with-param name="a" select="'Batch number'"/>
        <xsl:with-param name="b" select="ResultPoint/BatchNumber"/>
      </xsl:call-template>
    </table>
    <xsl:for-each select="ResultPoint/@Description">
      <p><xsl:value-of select="."/></p>
    </xsl:for-each>
    <xsl:apply-templates select="ResultsForm"/>
  </xsl:template>

  <xsl:template match="StartofRun" mode="point">Start of run</xsl:template>
  <xsl:template match="EndofRun" mode="point">End of run</xsl:template>
  <xsl:template match="EndofBatch" mode="point">End of batch</xsl:template>
  <xsl:template match="EndofOperatingStep" mode="point">End of operating step</xsl:template>
  <xsl:template match="Intermediate" mode="point">Intermediate</xsl:template>

  <xsl:template match="InputForm|ResultsForm">
    <h3>
      <xsl:call-template name="text">
        <xsl:with-param name="s" select="@Name"/>
      </xsl:call-template>
      <xsl:if test="@NodeType">
        <xsl:value-of select="concat(' (', @NodeType, ')')"/>
      </xsl:if>
    </h3>
    <xsl:for-each select="Status">
      <p>Status: <xsl:value-of select="."/></p>
    </xsl:for-each>
    <xsl:for-each select="Active">
      <p>Active: <xsl:value-of select="."/></p>
    </xsl:for-each>
    <xsl:apply-templates select="Tab|DataElement|Table"/>
  </xsl:template>

  <xsl:template match="Tab">
    <h4>
      <xsl:call-template name="text">
        <xsl:with-param name="s" select="@Name"/>
      </xsl:call-template>
    </h4>
    <xsl:apply-templates select="Tab|DataElement|Table"/>
  </xsl:template>

  <!-- A run of DataElements makes one table, started by its first element. -->
  <xsl:template match="DataElement">
    <xsl:if test="not(preceding-sibling::*[1][self::DataElement])">
      <table>
        <xsl:apply-templates select="." mode="row"/>
      </table>
    </xsl:if>
  </xsl:template>

  <xsl:template match="DataElement" mode="row">
    <tr>
      <td>
        <xsl:call-template name="text">
          <xsl:with-param name="s" select="Text"/>
        </xsl:call-template>
      </td>
      <td>
        <xsl:call-template name="text">
          <xsl:with-param name="s" select="Value"/>
        </xsl:call-template>
      </td>
      <td>
        <xsl:call-template name="text">
          <xsl:with-param name="s" select="Units"/>
        </xsl:call-template>
      </td>
    </tr>
    <xsl:apply-templates select="following-sibling::*[1][self::DataElement]" mode="row"/>
  </xsl:template>

  <xsl:template match="Table">
    <h5>
      <xsl:call-template name="text">
        <xsl:with-param name="s" select="@Name"/>
      </xsl:call-template>
    </h5>
    <table>
      <xsl:for-each select="HeaderRow|UnitsRow">
        <tr>
          <xsl:for-each select="RowDataElement">
            <xsl:sort select="@ColNumber" data-type="number"/>
            <th>
              <xsl:call-template name="text">
                <xsl:with-param name="s" select="."/>
              </xsl:call-template>
            </th>
          </xsl:for-each>
        </tr>
      </xsl:for-each>
      <xsl:for-each select="Row">
        <tr>
          <xsl:for-each select="RowDataElement">
            <xsl:sort select="@ColNumber" data-type="number"/>
            <td>
              <xsl:call-template name="text">
                <xsl:with-param name="s" select="."/>
              </xsl:call-template>
            </td>
          </xsl:for-each>
        </tr>
      </xsl:for-each>
    </table>
  </xsl:template>

  <xsl:template name="pair">
    <xsl:param name="a"/>
    <xsl:param name="b"/>
    <tr>
      <td><xsl:value-of select="$a"/></td>
      <td>
        <xsl:call-template name="text">
          <xsl:with-param name="s" select="$b"/>
        </xsl:call-template>
      </td>
    </tr>
  </xsl:template>

  <!-- s, or a no-break space when s is empty, so that no element is written as <x />. -->
  <xsl:template name="text">
    <xsl:param name="s"/>
    <xsl:choose>
      <xsl:when test="string($s) != ''">
        <xsl:value-of select="$s"/>
      </xsl:when>
      <xsl:otherwise>&#160;</xsl:otherwise>
    </xsl:choose>
  </xsl:template>
</xsl:stylesheet>
