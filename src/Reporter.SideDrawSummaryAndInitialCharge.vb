' Builds XML report sections for side-draw receivers, the initial pot charge and controllers,
' reading every value from ControlContext. The side-draw summary builds path strings such as
' SDReceivers("name").Mc("comp") and resolves them, choosing mole or mass properties from the
' results basis. It gathers all values into lists first and only then writes rows, in a fixed
' order: header, inlet flow, total holdup, component holdups, then compositions. The initial
' charge and controller builders return Nothing when their section does not apply, so callers must
' check for a missing node.
Imports System.Xml

Partial Friend Class Reporter

#Region " Summary Side Draws Tab "
    ''' <summary>
    ''' Values are collected before any XML is written, so each row can be emitted whole. Units are
    ''' read only from the first receiver (col = 1), so later code assumes that receiver's units
    ''' hold for all receivers.
    ''' </summary>
    Private Sub PopulateSummarySideDrawsTab(ByRef tab As XmlNode)

        Dim cell As XmlNode
        Dim table As XmlNode
        Dim row As XmlNode
        Dim dat

        ' Only the exact string "Mole" selects mole quantities; any other basis falls through to
        ' the mass properties.
        Dim resultsBasis As String = ControlContext.ResultsBasis.value
        Dim SDRec = ControlContext.SDRec.value
        Dim comp = ControlContext.ComponentList.components

        Dim c As String
        Dim s As String

        ' Keep track of column number: units are taken from the first column
        Dim col As Integer = 1

        Dim receiver As String
        Dim cellText As String

        ' Receiver names, units, inlet flows and total holdups
        Dim names As New ArrayList()
        Dim units As New ArrayList()
        Dim flows As New ArrayList()
        Dim holdups As New ArrayList()

        ' Component holdups and compositions, one list per component
        Dim compHoldups As New ArrayList()
        Dim compositions As New ArrayList()

        For Each s In SDRec

            ' add the receiver name to the collection
            names.Add(s)

            ' The doubled quotes put literal quote characters in the path; for a receiver named R1
            ' this yields SDReceivers("R1").
            receiver = "SDReceivers(""" & s & """)"

            If resultsBasis = "Mole" Then
                dat = ControlContext.resolve(receiver).Fin
                ' Units are added only on the first pass, so the list ends as exactly two entries:
                ' index 0 is the flow unit and index 1 is the holdup unit, used by the inlet flow
                ' and total holdup rows.
                If col = 1 Then units.Add(dat.units("CurrentUnits"))
                flows.Add(FormatValue(dat.value("CurrentUnits")))

                dat = ControlContext.resolve(receiver).M
                If col = 1 Then units.Add(dat.units("CurrentUnits"))
                holdups.Add(FormatValue(dat.value("CurrentUnits")))
            Else
                dat = ControlContext.resolve(receiver).Fmin
                If col = 1 Then units.Add(dat.units("CurrentUnits"))
                flows.Add(FormatValue(dat.value("CurrentUnits")))

                dat = ControlContext.resolve(receiver).Mm
                If col = 1 Then units.Add(dat.units("CurrentUnits"))
                holdups.Add(FormatValue(dat.value("CurrentUnits")))
            End If

            col += 1
        Next

        ' Each component gets one list holding its name, one unit from the first receiver, then
        ' one formatted value per receiver. With 2 receivers a list has 4 entries, filling columns
        ' 1 to 4 to line up with the header's blank, Units and two receiver-name columns.
        For Each c In comp
            Dim ar As New ArrayList()
            compHoldups.Add(ar)
            ar.Add(c)

            ' Add component holdups to collection
            col = 1
            For Each s In SDRec
                If resultsBasis = "Mole" Then
                    receiver = "SDReceivers(""" & s & """).Mc(""" & c & """)"
                    dat = ControlContext.resolve(receiver)
                    If col = 1 Then ar.Add(dat.units("CurrentUnits"))
                    ar.Add(FormatValue(dat.value("CurrentUnits")))
                Else
                    receiver = "SDReceivers(""" & s & """).Mmc(""" & c & """)"
                    dat = ControlContext.resolve(receiver)
                    If col = 1 Then ar.Add(dat.units("CurrentUnits"))
                    ar.Add(FormatValue(dat.value("CurrentUnits")))
                End If
                col += 1
            Next
        Next

        ' Same row shape as the holdup lists, but reading the composition properties Z or Zm
        ' instead of Mc or Mmc.
        For Each c In comp
            Dim ar As New ArrayList()
            compositions.Add(ar)
            ar.Add(c)

            ' Add component compositions to collection
            col = 1
            For Each s In SDRec
                If resultsBasis = "Mole" Then
                    receiver = "SDReceivers(""" & s & """).Z(""" & c & """)"
                    dat = ControlContext.resolve(receiver)
                    If col = 1 Then ar.Add(dat.units("CurrentUnits"))
                    ar.Add(FormatValue(dat.value("CurrentUnits")))
                Else
                    receiver = "SDReceivers(""" & s & """).Zm(""" & c & """)"
                    dat = ControlContext.resolve(receiver)
                    If col = 1 Then ar.Add(dat.units("CurrentUnits"))
                    ar.Add(FormatValue(dat.value("CurrentUnits")))
                End If
                col += 1
            Next
        Next

        table = BuildTable("Side Draws Holdup Summary")
        tab.AppendChild(table)

        row = BuildTableHeaderRow()
        table.AppendChild(row)

        ' Header layout is a blank label column, the Units column, then one column per receiver
        ' starting at column 3; every data row below follows this layout.
        cell = BuildRowDataElement(1, "", "HeaderCol")
        row.AppendChild(cell)

        cell = BuildRowDataElement(2, "Units", "Units")
        row.AppendChild(cell)

        col = 3
        For Each cellText In names
            cell = BuildRowDataElement(col, cellText, "")
            row.AppendChild(cell)
            col += 1
        Next

        ' We now add the holdup summary table first

        ' Inlet flows

        row = xDoc.CreateElement("Row")
        table.AppendChild(row)

        cell = BuildRowDataElement(1, "Inlet flow", "")
        row.AppendChild(cell)
        ' One unit cell serves the whole row, since flows for all receivers are shown in the first
        ' receiver's flow unit.
        cell = BuildRowDataElement(2, units(0), "")
        row.AppendChild(cell)

        col = 3
        For Each cellText In flows
            cell = BuildRowDataElement(col, cellText, "")
            row.AppendChild(cell)
            col += 1
        Next


        ' Total holdups
        row = xDoc.CreateElement("Row")
        table.AppendChild(row)

        cell = BuildRowDataElement(1, "Total holdup", "")
        row.AppendChild(cell)
        cell = BuildRowDataElement(2, units(1), "")
        row.AppendChild(cell)

        col = 3
        For Each cellText In holdups
            cell = BuildRowDataElement(col, cellText, "")
            row.AppendChild(cell)
            col += 1
        Next

        row = xDoc.CreateElement("Row")
        table.AppendChild(row)
        cell = BuildRowDataElement(1, "Holdup", "")
        row.AppendChild(cell)

        ' Pads the "Holdup" label row with blank cells. The loop runs SDRec.count + 1 times,
        ' covering the Units column plus one per receiver; with 2 receivers it adds 3 blanks. Each
        ' blank is passed column number 1 rather than col.
        For col = 2 To SDRec.count + 2
            cell = BuildRowDataElement(1, "", "")
            row.AppendChild(cell)
        Next

        For Each ar As ArrayList In compHoldups

            row = xDoc.CreateElement("Row")
            table.AppendChild(row)

            col = 1
            For Each cellText In ar
                cell = BuildRowDataElement(col, cellText, "")
                row.AppendChild(cell)
                col += 1
            Next
        Next

        ' Now add the composition table
        row = xDoc.CreateElement("Row")
        table.AppendChild(row)
        cell = BuildRowDataElement(1, "Composition", "")
        row.AppendChild(cell)

        ' Same padding as the "Holdup" label row, giving the "Composition" label row the full
        ' table width.
        For col = 2 To SDRec.count + 2
            cell = BuildRowDataElement(1, "", "")
            row.AppendChild(cell)
        Next

        For Each ar As ArrayList In compositions

            row = xDoc.CreateElement("Row")
            table.AppendChild(row)

            col = 1
            For Each cellText In ar
                cell = BuildRowDataElement(col, cellText, "")
                row.AppendChild(cell)
                col += 1
            Next
        Next

        SetWidth(table)

    End Sub

#End Region

#Region " Initial Charge Tab "

    ''' <summary>
    ''' Returns Nothing unless the initial condition is "Total reflux" or "Initial charge", so callers must
    ''' handle a missing section.
    ''' </summary>
    Private Function BuildMultipleBatchInitialCharge() As XmlNode

        Dim section As XmlNode
        Dim IC As String = ControlContext.InitialCond.value

        section = Nothing

        ' Only these two initial conditions produce a section; any other value returns Nothing.
        If IC = "Total reflux" Or IC = "Initial charge" Then
            section = BuildResultsForm("Initial Charge")
            Dim tab As XmlNode
            tab = BuildTab("Charge")
            section.AppendChild(tab)
            ' The tab is attached to the section before it is filled, and populating it adds
            ' children to that same node.
            PopulateMultipleBatchInitialChargeTab(tab)
        End If

        Return section

    End Function

    ''' <summary>
    ''' The composition basis is always written first. The basis then chooses between the mass set
    ''' (Mm* values and Pot.ZmInitial) and the mole set (M* values and Pot.ZInitial). A basis
    ''' matching neither pair leaves the tab with only the basis element.
    ''' </summary>
    Private Sub PopulateMultipleBatchInitialChargeTab(ByRef tab As XmlNode)
        Dim element As XmlNode
        Dim dat As Object

        dat = ControlContext.Pot.CompBasis
        Dim CB As String = dat.value

        element = BuildDataElement("Composition basis", dat, False)
        tab.AppendChild(element)

        If CB = "Mass-frac" OrElse CB = "Mass-holdup" Then
            dat = ControlContext.Pot.MmInitial
            element = BuildDataElement("Total charge", dat, True)
            tab.AppendChild(element)

            dat = ControlContext.Pot.MmFresh
            element = BuildDataElement("Fresh charge", dat, True)
            tab.AppendChild(element)

            dat = ControlContext.Pot.MmRecycle
            element = BuildDataElement("Recycled charge", dat, True)
            tab.AppendChild(element)

            ' The component table is driven by a property path string rather than by a value,
            ' matching the mass basis chosen above.
            BuildComponentsTable(tab, "Pot.ZmInitial", "Charge Composition", False)

        ElseIf CB = "Mole-frac" OrElse CB = "Mole-holdup" Then
            dat = ControlContext.Pot.MInitial
            element = BuildDataElement("Total charge", dat, True)
            tab.AppendChild(element)

            dat = ControlContext.Pot.MFresh
            element = BuildDataElement("Fresh charge", dat, True)
            tab.AppendChild(element)

            dat = ControlContext.Pot.MRecycle
            element = BuildDataElement("Recycled charge", dat, True)
            tab.AppendChild(element)

            ' Mole bases use Pot.ZInitial so the charge composition agrees with the mole totals
            ' written just before it.
            BuildComponentsTable(tab, "Pot.ZInitial", "Charge Composition", False)

        End If

    End Sub

#End Region

    Private Function BuildControllerResults() As XmlNode
        Dim section As XmlNode
        Dim tab As XmlNode

        ' With no controllers no section is built, and callers receive Nothing, as with the
        ' initial charge section.
        If ControlContext.Controllers.value.count = 0 Then Return Nothing

        section = BuildResultsForm("Controller Results")
        tab = BuildTab("Main")
        section.AppendChild(tab)
        PopulateControllerMainTab(tab)

        Return section
    End Function


End Class
