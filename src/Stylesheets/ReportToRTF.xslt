<?xml version="1.0" encoding="utf-8"?>
<!-- Renders a BatchSepReportDocument as an RTF document. The reporter writes the result through
     an XmlTextWriter, which ignores xsl:output and escapes text, so the whole text is built in a
     variable and written once with escaping disabled. Table cells are sized by the TwipWidth of
     their column's header cell. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="us-ascii"/>

  <xsl:variable name="nl" select="'&#13;&#10;'"/>
  <!-- Characters written as they are: printable ASCII except \ { }. -->
  <xsl:variable name="plain"> !"#$%&amp;'()*+,-./0123456789:;&lt;=&gt;?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[]^_`abcdefghijklmnopqrstuvwxyz|~</xsl:variable>
  <!-- Characters 160 to 255, written as \uN. -->
  <xsl:variable name="latin1" select="'&#160;&#161;&#162;&#163;&#164;&#165;&#166;&#167;&#168;&#169;&#170;&#171;&#172;&#173;&#174;&#175;&#176;&#177;&#178;&#179;&#180;&#181;&#182;&#183;&#184;&#185;&#186;&#187;&#188;&#189;&#190;&#191;&#192;&#193;&#194;&#195;&#196;&#197;&#198;&#199;&#200;&#201;&#202;&#203;&#204;&#205;&#206;&#207;&#208;&#209;&#210;&#211;&#212;&#213;&#214;&#215;&#216;&#217;&#218;&#219;&#220;&#221;&#222;&#223;&#224;&#225;&#226;&#227;&#228;&#229;&#230;&#231;&#232;&#233;&#234;&#235;&#236;&#237;&#238;&#239;&#240;&#241;&#242;&#243;&#244;&#245;&#246;&#247;&#248;&#249;&#250;&#251;&#252;&#253;&#254;&#255;'"/>

  <xsl:template match="/">
    <xsl:variable name="out">
      <xsl:apply-templates select="BatchSepReportDocument"/>
    </xsl:variable>
    <xsl:value-of select="$out" disable-output-escaping="yes"/>
  </xsl:template>

  <xsl:template match="BatchSepReportDocument">
    <xsl:value-of select="concat('{\rtf1\ansi\deff0\uc1{\fonttbl{\f0\fswiss Arial;}}\f0\fs20', $nl)"/>
    <xsl:apply-templates select="Header|Inputs|Results"/>
    <xsl:value-of select="concat('\pard\par', $nl, '}', $nl)"/>
  </xsl:template>

  <xsl:template match="Header">
    <xsl:text>\pard{\b\fs32 </xsl:text>
    <xsl:call-template name="esc">
      <xsl:with-param name="s" select="Title"/>
    </xsl:call-template>
    <xsl:value-of select="concat('}\par', $nl)"/>
    <xsl:call-template name="para">
      <xsl:with-param name="s" select="concat('Input file: ', InputFilename)"/>
    </xsl:call-template>
    <xsl:call-template name="para">
      <xsl:with-param name="s" select="concat('Date: ', Date)"/>
    </xsl:call-template>
    <xsl:call-template name="para">
      <xsl:with-param name="s" select="concat('Time: ', Time)"/>
    </xsl:call-template>
    <xsl:call-template name="para">
      <xsl:with-param name="s" select="concat('Version: ', Version)"/>
    </xsl:call-template>
  </xsl:template>

  <xsl:template match="Inputs">
    <xsl:value-of select="concat('\pard\sb360{\b\fs28 Inputs}\par', $nl)"/>
    <xsl:apply-templates select="InputForm"/>
  </xsl:template>

  <xsl:template match="Results">
    <xsl:text>\pard\sb360{\b\fs28 Results: </xsl:text>
    <xsl:apply-templates select="ResultPoint/ResultDescription/*[1]" mode="point"/>
    <xsl:value-of select="concat('}\par', $nl)"/>
    <xsl:for-each select="ResultPoint/OperatingStepName">
      <xsl:call-template name="para">
        <xsl:with-param name="s" select="concat('Operating step: ', .)"/>
      </xsl:call-template>
    </xsl:for-each>
    <xsl:call-template name="para">
      <xsl:with-param name="s" select="concat('Simulation time: ', ResultPoint/SimulationTime)"/>
    </xsl:call-template>
    <xsl:call-template name="para">
      <xsl:with-param name="s" select="concat('Batch number: ', ResultPoint/BatchNumber)"/>
    </xsl:call-template>
    <xsl:for-each select="ResultPoint/@Description">
      <xsl:call-template name="para">
        <xsl:with-param name="s" select="."/>
      </xsl:call-template>
    </xsl:for-each>
    <xsl:apply-templates select="ResultsForm"/>
  </xsl:template>

  <xsl:template match="StartofRun" mode="point">Start of run</xsl:template>
  <xsl:template match="EndofRun" mode="point">End of run</xsl:template>
  <xsl:template match="EndofBatch" mode="point">End of batch</xsl:template>
  <xsl:template match="EndofOperatingStep" mode="point">End of operating step</xsl:template>
  <xsl:template match="Intermediate" mode="point">Intermediate</xsl:template>

  <xsl:template match="InputForm|ResultsForm">
    <xsl:text>\pard\sb240{\b\fs24 </xsl:text>
    <xsl:call-template name="esc">
      <xsl:with-param name="s" select="@Name"/>
    </xsl:call-template>
    <xsl:if test="@NodeType">
      <xsl:call-template name="esc">
        <xsl:with-param name="s" select="concat(' (', @NodeType, ')')"/>
      </xsl:call-template>
    </xsl:if>
    <xsl:value-of select="concat('}\par', $nl)"/>
    <xsl:for-each select="Status">
      <xsl:call-template name="para">
        <xsl:with-param name="s" select="concat('Status: ', .)"/>
      </xsl:call-template>
    </xsl:for-each>
    <xsl:for-each select="Active">
      <xsl:call-template name="para">
        <xsl:with-param name="s" select="concat('Active: ', .)"/>
      </xsl:call-template>
    </xsl:for-each>
    <xsl:apply-templates select="Tab|DataElement|Table"/>
  </xsl:template>

  <xsl:template match="Tab">
    <xsl:text>\pard\sb120{\b </xsl:text>
    <xsl:call-template name="esc">
      <xsl:with-param name="s" select="@Name"/>
    </xsl:call-template>
    <xsl:value-of select="concat('}\par', $nl)"/>
    <xsl:apply-templates select="Tab|DataElement|Table"/>
  </xsl:template>

  <!-- One table row of three fixed cells: text, value, units. -->
  <xsl:template match="DataElement">
    <xsl:text>\trowd\trgaph108\cellx4320\cellx6840\cellx8640\pard\intbl </xsl:text>
    <xsl:call-template name="esc">
      <xsl:with-param name="s" select="Text"/>
    </xsl:call-template>
    <xsl:text>\cell </xsl:text>
    <xsl:call-template name="esc">
      <xsl:with-param name="s" select="Value"/>
    </xsl:call-template>
    <xsl:text>\cell </xsl:text>
    <xsl:call-template name="esc">
      <xsl:with-param name="s" select="Units"/>
    </xsl:call-template>
    <xsl:value-of select="concat('\cell\row', $nl)"/>
  </xsl:template>

  <xsl:template match="Table">
    <xsl:text>\pard\sb120{\i </xsl:text>
    <xsl:call-template name="esc">
      <xsl:with-param name="s" select="@Name"/>
    </xsl:call-template>
    <xsl:value-of select="concat('}\par', $nl)"/>
    <xsl:for-each select="HeaderRow|UnitsRow|Row">
      <xsl:text>\trowd\trgaph108</xsl:text>
      <xsl:call-template name="cellx">
        <xsl:with-param name="row" select="."/>
      </xsl:call-template>
      <xsl:text>\pard\intbl </xsl:text>
      <!-- Header and units rows in bold. -->
      <xsl:variable name="bold" select="not(self::Row)"/>
      <xsl:for-each select="RowDataElement">
        <xsl:sort select="@ColNumber" data-type="number"/>
        <xsl:if test="$bold">{\b </xsl:if>
        <xsl:call-template name="esc">
          <xsl:with-param name="s" select="."/>
        </xsl:call-template>
        <xsl:if test="$bold">}</xsl:if>
        <xsl:text>\cell </xsl:text>
      </xsl:for-each>
      <xsl:value-of select="concat('\row', $nl)"/>
    </xsl:for-each>
  </xsl:template>

  <!-- \cellx for each cell of row, in ColNumber order: the right edge, in twips, of the cell,
       whose width is the header cell's TwipWidth (else 120 twips a character) plus the gaps. -->
  <xsl:template name="cellx">
    <xsl:param name="row"/>
    <xsl:param name="col" select="1"/>
    <xsl:param name="x" select="0"/>
    <xsl:if test="$row/RowDataElement[@ColNumber &gt;= $col]">
      <xsl:choose>
        <xsl:when test="$row/RowDataElement[@ColNumber = $col]">
          <xsl:variable name="head" select="$row/../HeaderRow/RowDataElement[@ColNumber = $col]"/>
          <xsl:variable name="width">
            <xsl:choose>
              <xsl:when test="number($head/@TwipWidth) &gt; 0">
                <xsl:value-of select="$head/@TwipWidth"/>
              </xsl:when>
              <xsl:when test="number($head/@Width) &gt; 0">
                <xsl:value-of select="($head/@Width + 1) * 120"/>
              </xsl:when>
              <xsl:otherwise>
                <xsl:for-each select="$row/../*/RowDataElement[@ColNumber = $col]">
                  <xsl:sort select="string-length(.)" data-type="number" order="descending"/>
                  <xsl:if test="position() = 1">
                    <xsl:value-of select="(string-length(.) + 1) * 120"/>
                  </xsl:if>
                </xsl:for-each>
              </xsl:otherwise>
            </xsl:choose>
          </xsl:variable>
          <xsl:value-of select="concat('\cellx', $x + $width + 216)"/>
          <xsl:call-template name="cellx">
            <xsl:with-param name="row" select="$row"/>
            <xsl:with-param name="col" select="$col + 1"/>
            <xsl:with-param name="x" select="$x + $width + 216"/>
          </xsl:call-template>
        </xsl:when>
        <xsl:otherwise>
          <xsl:call-template name="cellx">
            <xsl:with-param name="row" select="$row"/>
            <xsl:with-param name="col" select="$col + 1"/>
            <xsl:with-param name="x" select="$x"/>
          </xsl:call-template>
        </xsl:otherwise>
      </xsl:choose>
    </xsl:if>
  </xsl:template>

  <!-- A paragraph of plain text. -->
  <xsl:template name="para">
    <xsl:param name="s"/>
    <xsl:text>\pard </xsl:text>
    <xsl:call-template name="esc">
      <xsl:with-param name="s" select="$s"/>
    </xsl:call-template>
    <xsl:value-of select="concat('\par', $nl)"/>
  </xsl:template>

  <!-- s as RTF text: \ { } escaped, characters 160 to 255 as \uN, any other character as ?. -->
  <xsl:template name="esc">
    <xsl:param name="s"/>
    <xsl:choose>
      <xsl:when test="translate($s, $plain, '') = ''">
        <xsl:value-of select="$s"/>
      </xsl:when>
      <xsl:otherwise>
        <xsl:variable name="c" select="substring($s, 1, 1)"/>
        <xsl:choose>
          <xsl:when test="contains($plain, $c)">
            <xsl:value-of select="$c"/>
          </xsl:when>
          <xsl:when test="$c = '\' or $c = '{' or $c = '}'">
            <xsl:value-of select="concat('\', $c)"/>
          </xsl:when>
          <xsl:when test="contains($latin1, $c)">
            <xsl:value-of select="concat('\u', 160 + string-length(substring-before($latin1, $c)), '?')"/>
          </xsl:when>
          <xsl:otherwise>?</xsl:otherwise>
        </xsl:choose>
        <xsl:call-template name="esc">
          <xsl:with-param name="s" select="substring($s, 2)"/>
        </xsl:call-template>
      </xsl:otherwise>
    </xsl:choose>
  </xsl:template>
</xsl:stylesheet>
