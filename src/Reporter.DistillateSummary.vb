' Builds the distillate holdup summary table of a report from the current values of the distillate
' receivers. The receiver values, units and per-component figures are first gathered into
' ArrayLists of formatted strings, and only then written out as XML rows under the given tab. The
' results basis decides which set of receiver properties is read: "Mole" picks one set, and any
' other value picks the alternative set. Receiver objects are late bound, which is why Option
' Strict is off.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Xml

Partial Friend Class Reporter

#Region "Populate Tabs"
    ''' <summary>
    ''' Appends one complete table to tab and reads everything it shows from ControlContext. At
    ''' least one receiver is required, because the units cells index into UnitsList, which only
    ''' receiver 1 fills.
    ''' </summary>
    Private Sub PopulateSummaryDistillateTab(ByRef tab As XmlNode)
        Dim table, row, rowData As XmlNode
        Dim obj As Object

        ' Any basis other than the exact string "Mole" falls through to the Fmin, Mm, Mmc and Zm
        ' properties.
        Dim basis As String = ControlContext.ResultsBasis.value
        Dim nrcv As Integer = ControlContext.NDistRecv.value
        Dim components As Object = ControlContext.ComponentList.components

        Dim RcvList As New ArrayList
        Dim UnitsList As New ArrayList
        Dim InFlowList As New ArrayList
        Dim HoldupList As New ArrayList

        Dim HoldupByComp As New ArrayList
        Dim CompositionByComp As New ArrayList

        Dim strComp As String
        Dim i As Integer
        Dim strItem As String, value As String

        Dim DataForThisComp As ArrayList

        ' Units are taken from receiver 1 alone, and the flow units are always added before the
        ' holdup units. This leaves UnitsList(0) holding the flow units and UnitsList(1) holding
        ' the holdup units, which is how the rows below read them.
        For i = 1 To nrcv
            RcvList.Add("Receiver " & i.ToString)
            If basis = "Mole" Then
                obj = ControlContext.DistRecv(i)
                obj = obj.Fin
                If i = 1 Then UnitsList.Add(obj.units("CurrentUnits"))
                InFlowList.Add(FormatValue(obj.value("CurrentUnits")))

                obj = ControlContext.DistRecv(i)
                obj = obj.M
                If i = 1 Then UnitsList.Add(obj.units("CurrentUnits"))
                HoldupList.Add(FormatValue(obj.value("CurrentUnits")))
            Else
                obj = ControlContext.DistRecv(i)
                obj = obj.Fmin
                If i = 1 Then UnitsList.Add(obj.units("CurrentUnits"))
                InFlowList.Add(FormatValue(obj.value("CurrentUnits")))

                obj = ControlContext.DistRecv(i)
                obj = obj.Mm
                If i = 1 Then UnitsList.Add(obj.units("CurrentUnits"))
                HoldupList.Add(FormatValue(obj.value("CurrentUnits")))
            End If
        Next

        ' Each component's list becomes one table row laid out as name, units, then one value per
        ' receiver. With two receivers this gives four cells, which lines up with the header
        ' columns blank, Units, Receiver 1 and Receiver 2.
        For Each strComp In components
            DataForThisComp = New ArrayList
            HoldupByComp.Add(DataForThisComp)
            DataForThisComp.Add(strComp)

            For i = 1 To nrcv
                If basis = "Mole" Then
                    ' The property path is built as text for resolve. For receiver 2 and component
                    ' A it reads DistRecv(2).Mc("A"), with the doubled quotes producing the inner
                    ' quotation marks.
                    strItem = "DistRecv(" & i.ToString & ").Mc(""" & strComp & """)"
                    obj = ControlContext.resolve(strItem)
                    If i = 1 Then DataForThisComp.Add(obj.units("CurrentUnits"))
                    DataForThisComp.Add(FormatValue(obj.value("CurrentUnits")))
                Else
                    strItem = "DistRecv(" & i.ToString & ").Mmc(""" & strComp & """)"
                    obj = ControlContext.resolve(strItem)
                    If i = 1 Then DataForThisComp.Add(obj.units("CurrentUnits"))
                    DataForThisComp.Add(FormatValue(obj.value("CurrentUnits")))
                End If
            Next
        Next

        For Each strComp In components
            DataForThisComp = New ArrayList
            CompositionByComp.Add(DataForThisComp)
            DataForThisComp.Add(strComp)

            For i = 1 To nrcv
                If basis = "Mole" Then
                    strItem = "DistRecv(" & i.ToString & ").Z(""" & strComp & """)"
                    obj = ControlContext.resolve(strItem)
                    If i = 1 Then DataForThisComp.Add(obj.units("CurrentUnits"))
                    DataForThisComp.Add(FormatValue(obj.value("CurrentUnits")))
                Else
                    strItem = "DistRecv(" & i.ToString & ").Zm(""" & strComp & """)"
                    obj = ControlContext.resolve(strItem)
                    If i = 1 Then DataForThisComp.Add(obj.units("CurrentUnits"))
                    DataForThisComp.Add(FormatValue(obj.value("CurrentUnits")))
                End If
            Next
        Next

        ' Row order is fixed: header, inlet flow, total holdup, a "Holdup" label row with its
        ' per-component rows, then a "Composition" label row with its per-component rows.
        table = BuildTable("Distillate Holdup Summary")
        tab.AppendChild(table)

        row = BuildTableHeaderRow()
        table.AppendChild(row)

        ' Columns 1 and 2 hold the row label and the units, so the receiver columns start at 3.
        rowData = BuildRowDataElement(1, "", "HeaderCol")
        row.AppendChild(rowData)

        rowData = BuildRowDataElement(2, "Units", "Units")
        row.AppendChild(rowData)

        i = 3
        For Each value In RcvList
            rowData = BuildRowDataElement(i, value, "")
            row.AppendChild(rowData)
            i = i + 1
        Next

        row = xDoc.CreateElement("Row")
        table.AppendChild(row)

        rowData = BuildRowDataElement(1, "Inlet flow", "")
        row.AppendChild(rowData)

        rowData = BuildRowDataElement(2, UnitsList(0), "")
        row.AppendChild(rowData)

        i = 3
        For Each value In InFlowList
            rowData = BuildRowDataElement(i, value, "")
            row.AppendChild(rowData)
            i = i + 1
        Next

        row = xDoc.CreateElement("Row")
        table.AppendChild(row)

        rowData = BuildRowDataElement(1, "Total holdup", "")
        row.AppendChild(rowData)

        rowData = BuildRowDataElement(2, UnitsList(1), "")
        row.AppendChild(rowData)

        i = 3
        For Each value In HoldupList
            rowData = BuildRowDataElement(i, value, "")
            row.AppendChild(rowData)
            i = i + 1
        Next

        row = xDoc.CreateElement("Row")
        table.AppendChild(row)

        rowData = BuildRowDataElement(1, "Holdup", "")
        row.AppendChild(rowData)

        ' This loop runs nrcv + 1 times and appends blank cells, so the label row has as many
        ' cells as the data rows.
        For i = 2 To nrcv + 2
            rowData = BuildRowDataElement(1, "", "")
            row.AppendChild(rowData)
        Next

        ' Cell positions restart at 1 for each component row, because the component name is the
        ' first entry in its list.
        For Each DataForThisComp In HoldupByComp
            row = xDoc.CreateElement("Row")
            table.AppendChild(row)
            i = 1
            For Each value In DataForThisComp
                rowData = BuildRowDataElement(i, value, "")
                row.AppendChild(rowData)
                i = i + 1
            Next
        Next

        row = xDoc.CreateElement("Row")
        table.AppendChild(row)

        rowData = BuildRowDataElement(1, "Composition", "")
        row.AppendChild(rowData)

        For i = 2 To nrcv + 2
            rowData = BuildRowDataElement(1, "", "")
            row.AppendChild(rowData)
        Next

        For Each DataForThisComp In CompositionByComp
            row = xDoc.CreateElement("Row")
            table.AppendChild(row)
            i = 1
            For Each value In DataForThisComp
                rowData = BuildRowDataElement(i, value, "")
                row.AppendChild(rowData)
                i = i + 1
            Next
        Next

        ' Runs only after every row has been appended, so it sees the finished table.
        SetWidth(table)

    End Sub

#End Region

End Class
