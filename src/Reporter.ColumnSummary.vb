Imports System.Xml

Partial Friend Class Reporter

    ''' <summary>
    ''' Builds the column table: a header of quantity labels, the total-holdup row, then one holdup
    ''' row and one composition row per component.
    ''' </summary>
    Private Sub PopulateColumnTab(ByRef tab As XmlNode)
        Dim n, t As XmlNode, o
        Dim RB As String = ControlContext.ResultsBasis.value
        Dim PH As String = ControlContext.PressureHoldups.value
        Dim RDDefined As Boolean = False
        Dim NStages As Int32 = ControlContext.NStageAct.value
        Dim RD As String = ControlContext.RefluxDrum.value
        Dim cList = ControlContext.ComponentList.components
        Dim j, i, s As String
        Dim tR As XmlNode
        Dim I3 As Int32
        Dim t2 As String
        Dim aQs As New ArrayList
        Dim aQii As New ArrayList
        Dim aQi As New ArrayList, aQic As ArrayList
        Dim aQc As New ArrayList
        Dim aQcc As New ArrayList
        Dim base, subscr As String
        Dim l As New ArrayList

        ' Vapor holdups are listed only when pressure holdups are "Calculated".
        If PH = "Calculated" Then RDDefined = True

        If RB = "Mole" Then
            base = "M"
        Else
            base = "Mm"
        End If
        ' build quantity lists
        l.Add(base & "Total") : aQs.Add("Total")
        l.Add("Pot." & base & "l") : aQs.Add("Pot Liquid")
        If RDDefined Then l.Add("Pot." & base & "v") : aQs.Add("Pot Vapor")
        ' Tray/packing columns appear only with more than two stages.
        If NStages > 2 Then
            l.Add(base & "lStages") : aQs.Add("Tray/Packing Liquid")
            If RDDefined Then l.Add(base & "vStages") : aQs.Add("Tray/Packing Vapor")
        End If
        If RD = "Yes" Then l.Add("Drum(1)." & base & "l") : aQs.Add("Reflux Drum")

        ' Only the first quantity's units fill the Units column; later quantities add values only.
        I3 = 1
        aQii.Add("Total")
        For Each j In l
            o = ControlContext.resolve(j)
            If I3 = 1 Then aQii.Add(o.units("CurrentUnits"))
            aQii.Add(FormatValue(o.value("CurrentUnits"))) : I3 = I3 + 1
        Next j

        ' Keep this order and these conditions the same as aQs, or values fall under the wrong
        ' headers.
        l.Clear()
        l.Add(base & "cTotal")
        l.Add("Pot." & base & "lc")
        If RDDefined Then l.Add("Pot." & base & "vc")
        ' In a single-line If, the second If is part of the first one's statements, so vapor
        ' stages also need NStages > 2.
        If NStages > 2 Then l.Add(base & "lcStages") : If RDDefined Then l.Add(base & "vcStages")
        If RD = "Yes" Then l.Add("Drum(1)." & base & "c")
        For Each j In cList
            aQic = New ArrayList
            aQi.Add(aQic)
            aQic.Add(j)
            I3 = 1
            For Each i In l
                ' With i = "Pot.Mlc" and component "Water", this gives Pot.Mlc("Water").
                s = i & "(""" & j & """)"
                o = ControlContext.resolve(s)
                If I3 = 1 Then aQic.Add(o.units("CurrentUnits"))
                aQic.Add(FormatValue(o.value("CurrentUnits"))) : I3 = I3 + 1
            Next i
        Next j

        If RB = "Mole" Then
            subscr = ""
        Else
            subscr = "m"
        End If
        l.Clear()
        l.Add("Z" & subscr & "Total")
        l.Add("Pot.x" & subscr)
        If RDDefined Then l.Add("Pot.y" & subscr)
        ' As above, the y stages column is added only when NStages > 2 as well.
        If NStages > 2 Then l.Add("x" & subscr & "Stages") : If RDDefined Then l.Add("y" & subscr & "Stages")
        If RD = "Yes" Then l.Add("Drum(1).x" & subscr)
        For Each j In cList
            aQcc = New ArrayList
            aQc.Add(aQcc)
            aQcc.Add(j)
            I3 = 1
            For Each i In l
                s = i & "(""" & j & """)"
                o = ControlContext.resolve(s)
                If I3 = 1 Then aQcc.Add(o.units("CurrentUnits"))
                aQcc.Add(FormatValue(o.value("CurrentUnits"))) : I3 = I3 + 1
            Next i
        Next j

        'Inventory table
        t = BuildTable("Column")
        tab.AppendChild(t)
        tR = BuildTableHeaderRow()
        t.AppendChild(tR)
        ' The header starts with a blank cell and "Units", so data rows start with a name and
        ' units.
        n = BuildRowDataElement(1, "", "HeaderCol")
        tR.AppendChild(n)
        n = BuildRowDataElement(2, "Units", "Units")
        tR.AppendChild(n)
        I3 = 3
        For Each i In aQs
            n = BuildRowDataElement(I3, i, "")
            tR.AppendChild(n)
            I3 += 1
        Next
        tR = xDoc.CreateElement("Row")
        t.AppendChild(tR)
        I3 = 1
        For Each i In aQii
            n = BuildRowDataElement(I3, i, "")
            tR.AppendChild(n)
            I3 += 1
        Next
        tR = xDoc.CreateElement("Row")
        t.AppendChild(tR)
        ' Section label rows are padded with empty cells to the full table width.
        n = BuildRowDataElement(1, "Holdups", "")
        tR.AppendChild(n)
        n = BuildRowDataElement(2, "", "")
        tR.AppendChild(n)
        I3 = 3
        For Each i In aQs
            n = BuildRowDataElement(I3, "", "")
            tR.AppendChild(n)
            I3 += 1
        Next
        For Each aQic In aQi
            tR = xDoc.CreateElement("Row")
            t.AppendChild(tR)
            I3 = 1
            For Each t2 In aQic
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
        For Each i In aQs
            n = BuildRowDataElement(I3, "", "")
            tR.AppendChild(n)
            I3 += 1
        Next
        For Each aQic In aQc
            tR = xDoc.CreateElement("Row")
            t.AppendChild(tR)
            I3 = 1
            For Each t2 In aQic
                n = BuildRowDataElement(I3, t2, "")
                tR.AppendChild(n)
                I3 += 1
            Next
        Next
        SetWidth(t)
    End Sub

End Class
