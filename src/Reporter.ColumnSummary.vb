' Builds the "Column" inventory table for a report tab. It collects quantities by resolving path
' strings through ControlContext: one total row, then one holdup row and one composition row per
' component. It then writes them under a header row as XML row elements. Vapor columns appear only
' when PressureHoldups is "Calculated", stage columns only when NStageAct exceeds 2, and a drum
' column only when RefluxDrum is "Yes". The three path lists use these same conditions in the same
' order, so that each value falls under its header.
Imports System.Xml

Partial Friend Class Reporter

    Private Sub PopulateColumnTab(ByRef tab As XmlNode)
        Dim n, t As XmlNode, o
        Dim RB As String = ControlContext.ResultsBasis.value
        Dim PH As String = ControlContext.PressureHoldups.value
        Dim hasVapor As Boolean = False
        Dim NStages As Int32 = ControlContext.NStageAct.value
        Dim RD As String = ControlContext.RefluxDrum.value
        Dim cList = ControlContext.ComponentList.components
        Dim j, i, s As String
        Dim tR As XmlNode
        Dim I3 As Int32
        Dim t2 As String
        Dim columnNames As New ArrayList
        Dim totalRow As New ArrayList
        Dim holdupRows As New ArrayList, holdupRow As ArrayList
        Dim compositionRows As New ArrayList
        Dim compositionRow As New ArrayList
        Dim base, subscr As String
        Dim paths As New ArrayList

        If PH = "Calculated" Then hasVapor = True

        ' A "Mole" basis gives the prefix "M" and any other basis gives "Mm". For example, the pot
        ' liquid path is "Pot.Ml" on a mole basis and "Pot.Mml" otherwise.
        If RB = "Mole" Then
            base = "M"
        Else
            base = "Mm"
        End If
        ' build quantity lists
        paths.Add(base & "Total") : columnNames.Add("Total")
        paths.Add("Pot." & base & "l") : columnNames.Add("Pot Liquid")
        If hasVapor Then paths.Add("Pot." & base & "v") : columnNames.Add("Pot Vapor")
        If NStages > 2 Then
            paths.Add(base & "lStages") : columnNames.Add("Tray/Packing Liquid")
            If hasVapor Then paths.Add(base & "vStages") : columnNames.Add("Tray/Packing Vapor")
        End If
        If RD = "Yes" Then paths.Add("Drum(1)." & base & "l") : columnNames.Add("Reflux Drum")

        I3 = 1
        totalRow.Add("Total")
        ' The units cell is taken from the first path only and stands for the whole row. With no
        ' vapor, three stages and no drum, the paths are MTotal, Pot.Ml and MlStages, so the row
        ' has five cells: the label, the units and three values.
        For Each j In paths
            o = ControlContext.resolve(j)
            If I3 = 1 Then totalRow.Add(o.units("CurrentUnits"))
            totalRow.Add(FormatValue(o.value("CurrentUnits"))) : I3 = I3 + 1
        Next j

        ' Keep this order and these conditions the same as columnNames, or values fall under the
        ' wrong headers.
        paths.Clear()
        paths.Add(base & "cTotal")
        paths.Add("Pot." & base & "lc")
        If hasVapor Then paths.Add("Pot." & base & "vc")
        ' In a single-line If, everything after the colon is also governed by the first condition.
        ' So vcStages is added only when there are more than two stages and vapor is present,
        ' which matches the header conditions.
        If NStages > 2 Then paths.Add(base & "lcStages") : If hasVapor Then paths.Add(base & "vcStages")
        If RD = "Yes" Then paths.Add("Drum(1)." & base & "c")
        For Each j In cList
            holdupRow = New ArrayList
            holdupRows.Add(holdupRow)
            holdupRow.Add(j)
            I3 = 1
            For Each i In paths
                ' Each path is indexed by the component name in double quotes, for example
                ' Pot.Mlc("name").
                s = i & "(""" & j & """)"
                o = ControlContext.resolve(s)
                If I3 = 1 Then holdupRow.Add(o.units("CurrentUnits"))
                holdupRow.Add(FormatValue(o.value("CurrentUnits"))) : I3 = I3 + 1
            Next i
        Next j

        ' Composition paths use an empty subscript for a mole basis and "m" otherwise, giving for
        ' example "Pot.x" or "Pot.xm".
        If RB = "Mole" Then
            subscr = ""
        Else
            subscr = "m"
        End If
        paths.Clear()
        paths.Add("Z" & subscr & "Total")
        paths.Add("Pot.x" & subscr)
        If hasVapor Then paths.Add("Pot.y" & subscr)
        If NStages > 2 Then paths.Add("x" & subscr & "Stages") : If hasVapor Then paths.Add("y" & subscr & "Stages")
        If RD = "Yes" Then paths.Add("Drum(1).x" & subscr)
        For Each j In cList
            compositionRow = New ArrayList
            compositionRows.Add(compositionRow)
            compositionRow.Add(j)
            I3 = 1
            For Each i In paths
                s = i & "(""" & j & """)"
                o = ControlContext.resolve(s)
                If I3 = 1 Then compositionRow.Add(o.units("CurrentUnits"))
                compositionRow.Add(FormatValue(o.value("CurrentUnits"))) : I3 = I3 + 1
            Next i
        Next j

        'Inventory table
        t = BuildTable("Column")
        tab.AppendChild(t)
        tR = BuildTableHeaderRow()
        t.AppendChild(tR)
        ' Header cells are numbered 1 and 2 for the label and the units, then from 3 for each
        ' column name. This matches the layout of the data rows, which place the label first, the
        ' units second and the values after.
        n = BuildRowDataElement(1, "", "HeaderCol")
        tR.AppendChild(n)
        n = BuildRowDataElement(2, "Units", "Units")
        tR.AppendChild(n)
        I3 = 3
        For Each i In columnNames
            n = BuildRowDataElement(I3, i, "")
            tR.AppendChild(n)
            I3 += 1
        Next
        tR = xDoc.CreateElement("Row")
        t.AppendChild(tR)
        I3 = 1
        For Each i In totalRow
            n = BuildRowDataElement(I3, i, "")
            tR.AppendChild(n)
            I3 += 1
        Next
        tR = xDoc.CreateElement("Row")
        t.AppendChild(tR)
        ' The section label row is padded with one blank cell per column, so it is as wide as the
        ' data rows.
        n = BuildRowDataElement(1, "Holdups", "")
        tR.AppendChild(n)
        n = BuildRowDataElement(2, "", "")
        tR.AppendChild(n)
        I3 = 3
        For Each i In columnNames
            n = BuildRowDataElement(I3, "", "")
            tR.AppendChild(n)
            I3 += 1
        Next
        ' Each stored row is written cell by cell in its stored order, numbered from 1.
        For Each holdupRow In holdupRows
            tR = xDoc.CreateElement("Row")
            t.AppendChild(tR)
            I3 = 1
            For Each t2 In holdupRow
                n = BuildRowDataElement(I3, t2, "")
                tR.AppendChild(n)
                I3 += 1
            Next
        Next
        tR = xDoc.CreateElement("Row")
        t.AppendChild(tR)
        n = BuildRowDataElement(1, "Composition", "")
        tR.AppendChild(n)
        n = BuildRowDataElement(2, "", "")
        tR.AppendChild(n)
        I3 = 3
        For Each i In columnNames
            n = BuildRowDataElement(I3, "", "")
            tR.AppendChild(n)
            I3 += 1
        Next
        For Each compositionRow In compositionRows
            tR = xDoc.CreateElement("Row")
            t.AppendChild(tR)
            I3 = 1
            For Each t2 In compositionRow
                n = BuildRowDataElement(I3, t2, "")
                tR.AppendChild(n)
                I3 += 1
            Next
        Next
        ' The widths are set only after every row has been appended.
        SetWidth(t)
    End Sub

End Class
