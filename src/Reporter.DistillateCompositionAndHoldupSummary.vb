' Builds XML report content for a distillation run. The composition method reads one value per
' component from ControlContext through text keys and gathers them into parallel lists, one per
' phase and condenser. It then writes a table with one column for each component inside a window
' set by StartCol and NCols. BuildHoldupSummaryResults builds a results form and adds the Column,
' Distillate and Side Draws tabs according to the configuration and the side-draw record. Both
' methods depend on the shared ControlContext, and the rows are created in the shared xDoc.
Imports System.Text.RegularExpressions

Partial Class Reporter

    ''' <summary>
    ''' Appends one composition table to tab, covering only the components with list index from
    ''' StartCol to StartCol + NCols - 1. The caller can call it again with a later StartCol to
    ''' continue a wide table, and any nonzero StartCol gets the "(Contd.)" title. A basis of
    ''' exactly "Mole" selects the Zn keys, and any other text selects Zmn. Because node is ByRef,
    ''' the caller gets back the last cell built here.
    ''' </summary>
    Private Sub PopulateDistillateCompositionTab_(ByRef tab As Xml.XmlNode,
                                                  ByRef node As Xml.XmlNode,
                                                  basis As String,
                                                  NCols As Integer,
                                                  StartCol As Integer)
        ' Partitollc condenser results

        Dim value As Object
        ' Only the exact text "Vapor-Liquid" counts as a single liquid phase. Any other value
        ' takes the two-liquid path, which uses the Liq1Dist and Liq2Dist keys.
        Dim VLE2P As Boolean = Equals(ControlContext.ValidPhases.Value, "Vapor-Liquid")
        Dim compList As Object = ControlContext.ComponentList.components
        Dim comp As String
        Dim CondenserType As String = ControlContext.Condenser.condensertype.value
        ' The second condenser is detected by a substring match anywhere in the condenser type
        ' text.
        Dim C2 As Boolean = Regex.IsMatch(CondenserType, "2nd condenser")
        Dim HasPartialCondenser As Boolean
        Dim key As String
        Dim temptable, temprow As Xml.XmlNode
        Dim colCount As Integer

        Dim compNames, liquidComp, liquid1Comp, liquid2Comp, vaporComp As ArrayList
        Dim c2LiquidComp, c2Liquid1Comp, c2Liquid2Comp, c2VaporComp As ArrayList
        compNames = New ArrayList
        liquidComp = New ArrayList
        liquid1Comp = New ArrayList
        liquid2Comp = New ArrayList
        c2LiquidComp = New ArrayList
        c2Liquid1Comp = New ArrayList
        c2Liquid2Comp = New ArrayList
        vaporComp = New ArrayList
        c2VaporComp = New ArrayList

        If C2 Then
            ' When a second condenser is present, the vapour rows depend on whether Condenser2(1)
            ' is partial, not on the first condenser. The pattern is anchored, so the type must
            ' begin with "Partial".
            HasPartialCondenser = Regex.IsMatch(ControlContext.Condenser2(1).condensertype.value, "^(Partial)")
        Else
            HasPartialCondenser = Regex.IsMatch(CondenserType, "^(Partial)")
        End If

        ' Liquid composition

        For Each comp In compList
            ' Every list gains at most one entry per component in this same pass, so index c
            ' refers to the same component in compNames and in each value list that is filled.
            compNames.Add(comp)
            If VLE2P Then
                If basis = "Mole" Then
                    ' The doubled quotes produce single quotes in the key. For example, component
                    ' Water on a mole basis gives the key LiqDist(1).Zn("Water").
                    key = "LiqDist(1).Zn(""" + comp + """)"
                Else
                    key = "LiqDist(1).Zmn(""" + comp + """)"
                End If
                ' resolve returns an object whose value member is read late-bound and then
                ' formatted to text before it is stored.
                value = ControlContext.resolve(key)
                liquidComp.Add(FormatValue(value.value))
                If C2 Then
                    If basis = "Mole" Then
                        key = "C2LiqDist(1).Zn(""" + comp + """)"
                    Else
                        key = "C2LiqDist(1).Zmn(""" + comp + """)"
                    End If
                    value = ControlContext.resolve(key)
                    c2LiquidComp.Add(FormatValue(value.value))
                End If
            Else
                ' In the two-liquid case, each component adds one entry to both liquid1Comp and
                ' liquid2Comp, so the two lists stay the same length as compNames.
                If basis = "Mole" Then
                    key = "Liq1Dist(1).Zn(""" + comp + """)"
                    value = ControlContext.resolve(key)
                    liquid1Comp.Add(FormatValue(value.value))
                    key = "Liq2Dist(1).Zn(""" + comp + """)"
                    value = ControlContext.resolve(key)
                    liquid2Comp.Add(FormatValue(value.value))
                Else
                    key = "Liq1Dist(1).Zmn(""" + comp + """)"
                    value = ControlContext.resolve(key)
                    liquid1Comp.Add(FormatValue(value.value))
                    key = "Liq2Dist(1).Zmn(""" + comp + """)"
                    value = ControlContext.resolve(key)
                    liquid2Comp.Add(FormatValue(value.value))
                End If
                If C2 Then
                    If basis = "Mole" Then
                        key = "C2Liq1Dist(1).Zn(""" + comp + """)"
                        value = ControlContext.resolve(key)
                        c2Liquid1Comp.Add(FormatValue(value.value))
                        key = "C2Liq2Dist(1).Zn(""" + comp + """)"
                        value = ControlContext.resolve(key)
                        c2Liquid2Comp.Add(FormatValue(value.value))
                    Else
                        key = "C2Liq1Dist(1).Zmn(""" + comp + """)"
                        value = ControlContext.resolve(key)
                        c2Liquid1Comp.Add(FormatValue(value.value))
                        key = "C2Liq2Dist(1).Zmn(""" + comp + """)"
                        value = ControlContext.resolve(key)
                        c2Liquid2Comp.Add(FormatValue(value.value))
                    End If
                End If
            End If
            ' The two vapour rows exclude each other. c2VaporComp (second condenser) is filled only
            ' when that condenser is present and partial. vaporComp (first condenser) is filled only
            ' when there is no second condenser.
            If C2 Then
                ' When the second condenser is not partial, neither vapour list gets entries, and
                ' no vapour row is written.
                If HasPartialCondenser Then
                    ' Vapor composition condenser 2
                    If basis = "Mole" Then
                        key = "C2VapDist(1).Zn(""" + comp + """)"
                        value = ControlContext.resolve(key)
                        c2VaporComp.Add(FormatValue(value.value))
                    Else
                        key = "C2VapDist(1).Zmn(""" + comp + """)"
                        value = ControlContext.resolve(key)
                        c2VaporComp.Add(FormatValue(value.value))
                    End If
                End If
            Else
                ' Vapor composition condenser 1
                If HasPartialCondenser Then
                    If basis = "Mole" Then
                        key = "VapDist(1).Zn(""" + comp + """)"
                        value = ControlContext.resolve(key)
                        vaporComp.Add(FormatValue(value.value))
                    Else
                        key = "VapDist(1).Zmn(""" + comp + """)"
                        value = ControlContext.resolve(key)
                        vaporComp.Add(FormatValue(value.value))
                    End If
                End If
            End If
        Next

        ' Build table

        If StartCol = 0 Then
            ' Only the first slice, where StartCol is 0, gets the plain title. Every later slice
            ' is marked as a continuation.
            temptable = BuildTable("Composition")
        Else
            temptable = BuildTable("Composition (Contd.)")
        End If
        tab.AppendChild(temptable)

        ' Column headers

        temprow = BuildTableHeaderRow
        temptable.AppendChild(temprow)
        ' Column 1 is kept for row labels, so component cells are numbered from 2 in every row.
        node = BuildRowDataElement(1, "", "HeaderCol")
        temprow.AppendChild(node)
        colCount = 2
        For c = 0 To compNames.Count - 1
            comp = compNames(c)
            ' For example, with 7 components, StartCol 5 and NCols 5, only indices 5 and 6 pass,
            ' and they land in columns 2 and 3. Every data row below uses the same test, so its
            ' values line up under these headers.
            If c >= StartCol And c < (StartCol + NCols) Then
                node = BuildRowDataElement(colCount, comp, comp)
                temprow.AppendChild(node)
                colCount = colCount + 1
            End If
        Next

        ' Liquid composition

        If liquidComp.Count > 0 Then
            ' A row is written only for a list that was filled, so an empty list skips its row.
            ' Rows always appear in this fixed order: liquid, liquid 1, liquid 2, then the
            ' condenser 2 liquids, then the vapours.
            colCount = 2
            ' Data rows are plain Row elements from xDoc, while the header row comes from
            ' BuildTableHeaderRow.
            temprow = xDoc.CreateElement("Row")
            temptable.AppendChild(temprow)
            node = BuildRowDataElement(1, "Liquid composition", "HeaderCol")
            temprow.AppendChild(node)
            For c = 0 To liquidComp.Count - 1
                comp = liquidComp(c)
                If c >= StartCol And c < (StartCol + NCols) Then
                    ' The third argument is blank for value cells, whereas the header cells pass
                    ' the component name there.
                    node = BuildRowDataElement(colCount, comp, "")
                    temprow.AppendChild(node)
                    colCount = colCount + 1
                End If
            Next
        End If

        ' Liquid 1 composition
        If liquid1Comp.Count > 0 Then
            ' This reuses the same windowing as the header, so the column numbering restarts at 2
            ' for this row.
            colCount = 2
            temprow = xDoc.CreateElement("Row")
            temptable.AppendChild(temprow)
            node = BuildRowDataElement(1, "Liquid 1 composition", "HeaderCol")
            temprow.AppendChild(node)
            For c = 0 To liquid1Comp.Count - 1
                comp = liquid1Comp(c)
                If c >= StartCol And c < (StartCol + NCols) Then
                    node = BuildRowDataElement(colCount, comp, "")
                    temprow.AppendChild(node)
                    colCount = colCount + 1
                End If
            Next
        End If

        ' Liquid 2 composition
        If liquid2Comp.Count > 0 Then
            colCount = 2
            temprow = xDoc.CreateElement("Row")
            temptable.AppendChild(temprow)
            node = BuildRowDataElement(1, "Liquid 2 composition", "HeaderCol")
            temprow.AppendChild(node)
            For c = 0 To liquid2Comp.Count - 1
                comp = liquid2Comp(c)
                If c >= StartCol And c < (StartCol + NCols) Then
                    node = BuildRowDataElement(colCount, comp, "")
                    temprow.AppendChild(node)
                    colCount = colCount + 1
                End If
            Next
        End If

        ' Liquid composition condenser 2
        If c2LiquidComp.Count > 0 Then
            ' This list is filled only in the single-liquid case with a second condenser present.
            colCount = 2
            temprow = xDoc.CreateElement("Row")
            temptable.AppendChild(temprow)
            node = BuildRowDataElement(1, "Liquid composition condenser 2", "HeaderCol")
            temprow.AppendChild(node)
            For c = 0 To c2LiquidComp.Count - 1
                comp = c2LiquidComp(c)
                If c >= StartCol And c < (StartCol + NCols) Then
                    node = BuildRowDataElement(colCount, comp, "")
                    temprow.AppendChild(node)
                    colCount = colCount + 1
                End If
            Next
        End If

        ' Liquid 1 composition condenser 2
        If c2Liquid1Comp.Count > 0 Then
            ' This list and the next are filled only when both the two-liquid case and a second
            ' condenser apply.
            colCount = 2
            temprow = xDoc.CreateElement("Row")
            temptable.AppendChild(temprow)
            node = BuildRowDataElement(1, "Liquid 1 composition condenser 2", "HeaderCol")
            temprow.AppendChild(node)
            For c = 0 To c2Liquid1Comp.Count - 1
                comp = c2Liquid1Comp(c)
                If c >= StartCol And c < (StartCol + NCols) Then
                    node = BuildRowDataElement(colCount, comp, "")
                    temprow.AppendChild(node)
                    colCount = colCount + 1
                End If
            Next
        End If

        ' Liquid 2 composition condenser 2
        If c2Liquid2Comp.Count > 0 Then
            colCount = 2
            temprow = xDoc.CreateElement("Row")
            temptable.AppendChild(temprow)
            node = BuildRowDataElement(1, "Liquid 2 composition condenser 2", "HeaderCol")
            temprow.AppendChild(node)
            For c = 0 To c2Liquid2Comp.Count - 1
                comp = c2Liquid2Comp(c)
                If c >= StartCol And c < (StartCol + NCols) Then
                    node = BuildRowDataElement(colCount, comp, "")
                    temprow.AppendChild(node)
                    colCount = colCount + 1
                End If
            Next
        End If

        ' Vapor composition
        If vaporComp.Count > 0 Then
            ' This row appears only when there is no second condenser and the first condenser is
            ' partial. It never appears together with the condenser 2 vapour row.
            colCount = 2
            temprow = xDoc.CreateElement("Row")
            temptable.AppendChild(temprow)
            node = BuildRowDataElement(1, "Vapor composition", "HeaderCol")
            temprow.AppendChild(node)
            For c = 0 To vaporComp.Count - 1
                comp = vaporComp(c)
                If c >= StartCol And c < (StartCol + NCols) Then
                    node = BuildRowDataElement(colCount, comp, "")
                    temprow.AppendChild(node)
                    colCount = colCount + 1
                End If
            Next
        End If
        ' Vapor composition condenser 2
        If c2VaporComp.Count > 0 Then
            ' This row depends on the partiality of the second condenser, not of the first.
            colCount = 2
            temprow = xDoc.CreateElement("Row")
            temptable.AppendChild(temprow)
            node = BuildRowDataElement(1, "Vapor composition condenser 2", "HeaderCol")
            temprow.AppendChild(node)
            For c = 0 To c2VaporComp.Count - 1
                comp = c2VaporComp(c)
                If c >= StartCol And c < (StartCol + NCols) Then
                    node = BuildRowDataElement(colCount, comp, "")
                    temprow.AppendChild(node)
                    colCount = colCount + 1
                End If
            Next
        End If

        ' Widths are set after every row has been appended, so SetWidth sees the full table.
        SetWidth(temptable)

    End Sub
    ''' <summary>
    ''' Builds the Holdup Summary form. The Column tab is always added first, the Distillate tab
    ''' follows unless the configuration is "Pot", and the Side Draws tab is added last when the
    ''' side-draw record has entries. Each tab node is attached to the form before its populate
    ''' method runs.
    ''' </summary>
    Private Function BuildHoldupSummaryResults() As Xml.XmlNode

        Dim node As Xml.XmlNode
        ' sd is read late-bound, and only its count is used, to decide whether the Side Draws tab
        ' appears.
        Dim sd As Object = ControlContext.SDRec.value
        Dim reportname As String
        Dim cfg As String = ControlContext.Configuration.value

        reportname = "Holdup Summary Results"
        ' Assigning to the function name sets the return value. Later lines append tabs to that
        ' same form node.
        BuildHoldupSummaryResults = BuildResultsForm(reportname)
        node = BuildTab("Column")
        BuildHoldupSummaryResults.AppendChild(node)
        PopulateColumnTab(node)

        ' Only the exact text "Pot" suppresses the Distillate tab. Any other configuration value
        ' gets one.
        If cfg <> "Pot" Then
            node = BuildTab("Distillate")
            BuildHoldupSummaryResults.AppendChild(node)
            PopulateSummaryDistillateTab(node)
        End If

        ' A record with a count of zero adds no Side Draws tab, so the form then ends with Column,
        ' or with Column and Distillate.
        If sd.count > 0 Then
            node = BuildTab("Side Draws")
            BuildHoldupSummaryResults.AppendChild(node)
            PopulateSummarySideDrawsTab(node)
        End If

    End Function

End Class
