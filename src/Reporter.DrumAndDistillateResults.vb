' Builds the XML for the drum composition tables and the Distillate Results form from values read
' through ControlContext. Each table routine first collects one value per component for every row,
' then writes only the components from StartCol up to StartCol + NCols, so a caller can split a
' wide component list across several tables. BuildDistillateResults adds the Main and Composition
' tabs. The Composition tab's routine calls PopulateDistillateCompositionTab_ once for each block
' of six components. The results basis decides between mole and mass values: only the exact string
' "Mole" picks the mole quantities.
Imports System.Math
Imports System.Xml

Partial Friend Class Reporter

    ''' <summary>
    ''' Fills one drum composition table covering component columns StartCol to StartCol + NCols -
    ''' 1. The node argument is overwritten with the last cell built.
    ''' </summary>
    Private Sub PopulateDrumCompositionTab_(ByRef tab As XmlNode, ByRef node As XmlNode, ByVal basis As String, ByVal NCols As Integer, ByVal StartCol As Integer)
        Dim result, compList As Object
        compList = ControlContext.ComponentList.components
        ' A separate Liquid 1 row appears only for the four three-phase ValidPhases values, in
        ' "Normal" InitMode, and when the drum's liquid 1 holdup Ml1 exceeds 0.00001. setx2
        ' applies the same test to Ml2 for Liquid 2.
        Dim setx1 As Boolean = (Equals(ControlContext.ValidPhases.Value, "Vapor-Liquid-Liquid") OrElse Equals(ControlContext.ValidPhases.Value, "Vapor-Liquid-LiquidCondenser") OrElse Equals(ControlContext.ValidPhases.Value, "Vapor-Liquid-FreeWater") OrElse Equals(ControlContext.ValidPhases.Value, "Vapor-Liquid-FreeWaterCondenser")) AndAlso Equals(ControlContext.InitMode.Value, "Normal") AndAlso ControlContext.Drum(1).Ml1.Value > 0.00001
        Dim setx2 As Boolean = (Equals(ControlContext.ValidPhases.Value, "Vapor-Liquid-Liquid") OrElse Equals(ControlContext.ValidPhases.Value, "Vapor-Liquid-LiquidCondenser") OrElse Equals(ControlContext.ValidPhases.Value, "Vapor-Liquid-FreeWater") OrElse Equals(ControlContext.ValidPhases.Value, "Vapor-Liquid-FreeWaterCondenser")) AndAlso Equals(ControlContext.InitMode.Value, "Normal") AndAlso ControlContext.Drum(1).Ml2.Value > 0.00001
        Dim row As XmlNode
        Dim address As String

        Dim col As Integer = 0
        Dim compNames As New ArrayList
        Dim componentHoldup As New ArrayList
        Dim componentHoldupUnits As New ArrayList
        Dim liquidComposition As New ArrayList
        Dim liquid1Composition As New ArrayList
        Dim liquid2Composition As New ArrayList


        Dim comp As String
        For Each comp In compList
            compNames.Add(comp)
            If basis = "Mole" Then
                address = "Drum(1).Mc(""" & comp & """)"
                result = ControlContext.resolve(address)
                ' col stays 0 for the whole loop, so a unit string is stored for every component.
                ' Only the first one is read later, for the holdup row's units cell.
                If col = 0 Then componentHoldupUnits.Add(result.units("CurrentUnits"))
                componentHoldup.Add(FormatValue(CDbl(result.value("CurrentUnits"))))
                address = "Drum(1).x(""" & comp & """)"
                result = ControlContext.resolve(address)
                ' Compositions are read without a unit argument and get no units cell, unlike the
                ' holdup on the line above.
                liquidComposition.Add(FormatValue(CDbl(result.value)))
                If setx1 Then
                    address = "Drum(1).x1(""" & comp & """)"
                    result = ControlContext.resolve(address)
                    liquid1Composition.Add(FormatValue(CDbl(result.value)))
                End If
                If setx2 Then
                    address = "Drum(1).x2(""" & comp & """)"
                    result = ControlContext.resolve(address)
                    liquid2Composition.Add(FormatValue(CDbl(result.value)))
                End If
            Else
                ' Any basis other than "Mole" reads the mass holdup (Mmc) and mass fractions (xm,
                ' xm1, xm2).
                address = "Drum(1).Mmc(""" & comp & """)"
                result = ControlContext.resolve(address)
                If col = 0 Then componentHoldupUnits.Add(result.units("CurrentUnits"))
                componentHoldup.Add(FormatValue(CDbl(result.value("CurrentUnits"))))
                address = "Drum(1).xm(""" & comp & """)"
                result = ControlContext.resolve(address)
                liquidComposition.Add(FormatValue(CDbl(result.value)))
                If setx1 Then
                    address = "Drum(1).xm1(""" & comp & """)"
                    result = ControlContext.resolve(address)
                    liquid1Composition.Add(FormatValue(CDbl(result.value)))
                End If
                If setx2 Then
                    address = "Drum(1).xm2(""" & comp & """)"
                    result = ControlContext.resolve(address)
                    liquid2Composition.Add(FormatValue(CDbl(result.value)))
                End If
            End If
        Next


        'Build the table
        Dim tbl As XmlNode
        ' Only the first block, with StartCol 0, is titled "Composition". Every later block gets
        ' "(Contd.)".
        If StartCol = 0 Then
            tbl = BuildTable("Composition")
        Else
            tbl = BuildTable("Composition (Contd.)")
        End If
        tab.AppendChild(tbl)

        row = BuildTableHeaderRow()
        tbl.AppendChild(row)


        ' Column 1 holds row labels and column 2 holds units, so component cells start at column
        ' 3.
        node = BuildRowDataElement(1, "", "HeaderCol")
        row.AppendChild(node)
        node = BuildRowDataElement(2, "Units", "Units")
        row.AppendChild(node)

        col = 3

        Dim n As Integer = 0
        For Each comp In compNames
            ' The running index n selects the slice. For example, with StartCol 6 and NCols 6,
            ' components 6 to 11 go to columns 3 to 8. With only 8 components, the last table has
            ' just two component columns.
            If n >= StartCol And n < StartCol + NCols Then
                node = BuildRowDataElement(col, comp, comp)
                row.AppendChild(node)
                col += 1
            End If
            n += 1
        Next

        ' Each data row resets col to 3 so its cells line up under the component headers.
        col = 3
        row = xDoc.CreateElement("Row")
        tbl.AppendChild(row)
        node = BuildRowDataElement(1, "Component holdup", "HeaderCol")
        row.AppendChild(node)
        ' Only the first component's holdup units are shown for the whole row. An empty component
        ' list makes this index raise an exception.
        node = BuildRowDataElement(2, CStr(componentHoldupUnits(0)), "")
        row.AppendChild(node)

        n = 0
        For Each comp In componentHoldup
            If n >= StartCol And n < StartCol + NCols Then
                node = BuildRowDataElement(col, comp, "")
                row.AppendChild(node)
                col += 1
            End If
            n += 1
        Next

        col = 3
        row = xDoc.CreateElement("Row")
        tbl.AppendChild(row)
        node = BuildRowDataElement(1, "Liquid composition", "HeaderCol")
        row.AppendChild(node)
        node = BuildRowDataElement(2, "", "")
        row.AppendChild(node)

        n = 0
        For Each comp In liquidComposition
            If n >= StartCol And n < StartCol + NCols Then
                node = BuildRowDataElement(col, comp, "")
                row.AppendChild(node)
                col += 1
            End If
            n += 1
        Next

        ' These lists fill only when setx1 or setx2 held during collection, so the optional liquid
        ' rows are skipped otherwise.
        If liquid1Composition.Count > 0 Then
            col = 3
            row = xDoc.CreateElement("Row")
            tbl.AppendChild(row)
            node = BuildRowDataElement(1, "Liquid 1 composition", "HeaderCol")
            row.AppendChild(node)
            node = BuildRowDataElement(2, "", "")
            row.AppendChild(node)

            n = 0
            For Each comp In liquid1Composition
                If n >= StartCol And n < StartCol + NCols Then
                    node = BuildRowDataElement(col, comp, "")
                    row.AppendChild(node)
                    col += 1
                End If
                n += 1
            Next
        End If
        If liquid2Composition.Count > 0 Then
            col = 3
            row = xDoc.CreateElement("Row")
            tbl.AppendChild(row)
            node = BuildRowDataElement(1, "Liquid 2 composition", "HeaderCol")
            row.AppendChild(node)
            node = BuildRowDataElement(2, "", "")
            row.AppendChild(node)

            n = 0
            For Each comp In liquid2Composition
                If n >= StartCol And n < StartCol + NCols Then
                    node = BuildRowDataElement(col, comp, "")
                    row.AppendChild(node)
                    col += 1
                End If
                n += 1
            Next
        End If

        ' Runs after every row is appended, so the width is set on the finished table.
        SetWidth(tbl)

    End Sub


    ''' <summary>
    ''' Creates the Distillate Results form with a Main tab and then a Composition tab, in that
    ''' order. Each tab is appended to the form before it is filled.
    ''' </summary>
    Private Function BuildDistillateResults() As XmlNode
        Dim form, tab As XmlNode

        'Create form
        form = BuildResultsForm("Distillate Results")

        'Build Main tab
        tab = BuildTab("Main")
        form.AppendChild(tab)
        PopulateDistillateMainTab(tab)

        'Build Composition tab
        tab = BuildTab("Composition")
        form.AppendChild(tab)
        PopulateDistillateCompositionTab(tab)

        'Return the XML
        Return form

    End Function

    ''' <summary>
    ''' Writes the Basis element, then the flow rate of each distillate stream in the results
    ''' basis. The streams listed follow the same phase and condenser tests as the composition
    ''' table of PopulateDistillateCompositionTab_.
    ''' </summary>
    Private Sub PopulateDistillateMainTab(ByRef tab As XmlNode)
        Dim node As XmlNode
        Dim var As Object
        Dim basis As String = ControlContext.ResultsBasis.value
        Dim phase As String = ControlContext.ValidPhases.value
        Dim CondenserType As String = ControlContext.Condenser.condensertype.value
        ' Detects a second condenser when "2nd condenser" appears anywhere in the condenser type
        ' text.
        Dim C2 As Boolean = Text.RegularExpressions.Regex.IsMatch(CondenserType, "2nd condenser")
        Dim HasPartialCondenser As Boolean
        Dim flow As String
        Dim streams As New ArrayList
        Dim labels As New ArrayList
        Dim i As Integer

        ' Any basis other than exactly "Mole" reads the mass flow.
        If basis = "Mole" Then
            flow = ".F"
        Else
            flow = ".Fm"
        End If

        If C2 Then
            ' With a second condenser, the partial test checks the second condenser's type instead
            ' of the first. The match is case-sensitive and requires "Partial" at the start.
            HasPartialCondenser = Text.RegularExpressions.Regex.IsMatch(ControlContext.Condenser2(1).condensertype.value, "^(Partial)")
        Else
            HasPartialCondenser = Text.RegularExpressions.Regex.IsMatch(CondenserType, "^(Partial)")
        End If

        ' Only the exact phase "Vapor-Liquid" lists a single liquid distillate. Any other value
        ' lists the separate liquid 1 and liquid 2 streams.
        If phase = "Vapor-Liquid" Then
            streams.Add("LiqDist(1)") : labels.Add("Liquid distillate flow rate")
            If C2 Then streams.Add("C2LiqDist(1)") : labels.Add("Liquid distillate flow rate condenser 2")
        Else
            streams.Add("Liq1Dist(1)") : labels.Add("Liquid 1 distillate flow rate")
            streams.Add("Liq2Dist(1)") : labels.Add("Liquid 2 distillate flow rate")
            If C2 Then
                streams.Add("C2Liq1Dist(1)") : labels.Add("Liquid 1 distillate flow rate condenser 2")
                streams.Add("C2Liq2Dist(1)") : labels.Add("Liquid 2 distillate flow rate condenser 2")
            End If
        End If

        ' With a second condenser only its vapor distillate is listed, as in the composition
        ' table.
        If HasPartialCondenser Then
            If C2 Then
                streams.Add("C2VapDist(1)") : labels.Add("Vapor distillate flow rate condenser 2")
            Else
                streams.Add("VapDist(1)") : labels.Add("Vapor distillate flow rate")
            End If
        End If

        node = BuildDataElement("Basis", basis, "")
        tab.AppendChild(node)

        ' streams and labels are filled in pairs, so index i matches a stream with its label.
        For i = 0 To streams.Count - 1
            ' The address joins the stream and flow suffix. For example, a mass basis turns
            ' "Liq1Dist(1)" into "Liq1Dist(1).Fm".
            var = ControlContext.resolve(streams(i) & flow)
            node = BuildDataElement(labels(i), var, True)
            tab.AppendChild(node)
        Next

    End Sub

    ''' <summary>
    ''' Writes the Basis element, then one distillate composition table per block of six
    ''' components.
    ''' </summary>
    Private Sub PopulateDistillateCompositionTab(ByRef tab As XmlNode)

        ' The component count sets how many six-column tables follow.
        Dim ComponentCount As Integer = ControlContext.ComponentList.components.count
        Dim basis As String = ControlContext.ResultsBasis.value

        'Tables can only be 6 wide so split up the table into 6 columns each.
        Dim StartCol As Integer = 0
        Dim NCols As Integer = 6

        Dim node As XmlNode

        node = BuildDataElement("Basis", basis, "")
        tab.AppendChild(node)
        ' For example, 14 components give StartCol values 0, 6 and 12. That makes three tables,
        ' the last holding two components, after which StartCol becomes 18 and the loop stops.
        ' Zero components produce only the Basis element.
        Do While StartCol < ComponentCount
            PopulateDistillateCompositionTab_(tab, node, basis, NCols, StartCol)
            StartCol += NCols
        Loop

    End Sub


End Class
