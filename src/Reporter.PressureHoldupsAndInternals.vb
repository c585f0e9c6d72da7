' Builds the XML report nodes for a column's pressure profile, holdups and internals, reading
' every value from ControlContext. BuildPressureHoldups creates a form with a Pressure tab and,
' unless the pressure and holdup mode is "Calculated", a Holdups tab. BuildInternals is skipped
' for the "Pot" configuration and for the "Fixed" mode. Otherwise it creates one node per
' internals section under head, fills a Specification tab for each, and adds further tabs for
' vendor tray or vendor packing sections. Each Populate routine appends elements to the node it is
' given, so the order of the appends is the order shown in the report.
Imports System.Text.RegularExpressions
Partial Friend Class Reporter
    Private Function BuildPressureHoldups() As Xml.XmlNode
        Dim frm As Xml.XmlNode, tab As Xml.XmlNode
        frm = BuildInputForm("Pressure Holdups", "")
        tab = BuildTab("Pressure")
        frm.AppendChild(tab)
        PopulatePressureTab(tab)
        ' Any mode other than "Calculated", such as "Fixed", gets both tabs; "Calculated" gets
        ' only the Pressure tab.
        If ControlContext.PressureHoldups.Value <> "Calculated" Then
            tab = BuildTab("Holdups")
            frm.AppendChild(tab)
            PopulateHoldupsTab(tab)
        End If
        Return frm
    End Function
    Private Sub PopulatePressureTab(ByRef tab As Xml.XmlNode)
        Dim elem As Xml.XmlNode
        Dim val As Object
        Dim s As String
        ' The mode value is read once into s so that the later branch tests the same value that
        ' was reported.
        val = ControlContext.PressureHoldups
        s = val.value
        elem = BuildDataElement("Pressure profile and holdups", val)
        tab.AppendChild(elem)
        val = ControlContext.Condenser.P
        elem = BuildDataElement("Condenser pressure", val, True)
        tab.AppendChild(elem)
        ' The pattern has no special characters, so this acts as a substring test: any condenser
        ' type whose text contains "2nd condenser" adds the pressure of Condenser2(1).
        If Regex.IsMatch(ControlContext.Condenser.condensertype.value, "2nd condenser") Then
            val = ControlContext.Condenser2(1).P
            elem = BuildDataElement("Second Condenser pressure", val, True)
            tab.AppendChild(elem)
        End If
        ' When the pressure is not calculated, the fixed inputs are reported: stage 2 pressure if
        ' it is specified, plus one pressure-drop spec. In "Calculated" mode only the condenser
        ' inlet diameter is added.
        If s <> "Calculated" Then
            If ControlContext.Stage2Spec.value = True Then
                val = ControlContext.Stage(2).P
                elem = BuildDataElement("Stage 2 pressure", val, True)
                tab.AppendChild(elem)
            End If
            ' The spec is compared as text; a value that matches none of the three cases adds no
            ' element.
            Dim pdrop As String = ControlContext.PDropSpec.value.ToString
            Select Case pdrop
                Case "Column pressure drop"
                    val = ControlContext.DPCol
                    elem = BuildDataElement("Column pressure drop", val, True)
                    tab.AppendChild(elem)
                Case "Pot pressure"
                    val = ControlContext.Pot.P
                    elem = BuildDataElement("Pot pressure", val, True)
                    tab.AppendChild(elem)
                Case "Stage pressure drop"
                    val = ControlContext.DPStage
                    elem = BuildDataElement("Stage pressure drop", val, True)
                    tab.AppendChild(elem)
            End Select
        Else
            val = ControlContext.Condenser.DIn
            elem = BuildDataElement("Condenser inlet diameter", val, True)
            tab.AppendChild(elem)
        End If
    End Sub
    'Reporting Holdups
    Private Sub PopulateHoldupsTab(ByRef tab As Xml.XmlNode)
        ' The basis picks both the drum property and the resolve key m. For example, "Volume"
        ' reports Drum(1).Vl and sets m to "HoldupVol". An unrecognised basis adds no drum element
        ' and leaves m empty.
        Dim basis As String = ControlContext.HoldupBasis.value
        Dim val, val1 As Object
        Dim elem As Xml.XmlNode
        Dim tblHoldup As Xml.XmlNode
        Dim hRow As Xml.XmlNode, uRow As Xml.XmlNode
        Dim m As String = String.Empty
        Dim configuration As String = ControlContext.configuration.value
        ' In the "Pot" configuration the Holdups tab is left empty.
        If configuration <> "Pot" Then
            If ControlContext.RefluxDrum.value = "Yes" Then
                Select Case basis
                    Case "Mass"
                        val = ControlContext.Drum(1).Mml
                        elem = BuildDataElement("Reflux drum liquid holdup", val, True)
                        tab.AppendChild(elem)
                    Case "Mole"
                        val = ControlContext.Drum(1).Ml
                        elem = BuildDataElement("Reflux drum liquid holdup", val, True)
                        tab.AppendChild(elem)
                    Case "Volume"
                        val = ControlContext.Drum(1).Vl
                        elem = BuildDataElement("Reflux drum liquid holdup", val, True)
                        tab.AppendChild(elem)
                End Select
            End If
            Select Case basis
                Case "Mass"
                    m = "HoldupMass"
                Case "Mole"
                    m = "HoldupMole"
                Case "Volume"
                    m = "HoldupVol"
            End Select
            ' The table has three columns: a header row, a units row, then one Row per holdup
            ' section.
            tblHoldup = BuildTable("Holdups")
            tab.AppendChild(tblHoldup)
            hRow = BuildTableHeaderRow()
            tblHoldup.AppendChild(hRow)
            elem = BuildRowDataElement(1, "Start stage", "StartStage")
            hRow.AppendChild(elem)
            elem = BuildRowDataElement(2, "End stage", "EndStage")
            hRow.AppendChild(elem)
            elem = BuildRowDataElement(3, "Holdup", "Holdup")
            hRow.AppendChild(elem)
            uRow = xDoc.CreateElement("UnitsRow")
            tblHoldup.AppendChild(uRow)
            elem = BuildRowDataElement(1, "", "StartStage")
            uRow.AppendChild(elem)
            elem = BuildRowDataElement(2, "", "EndStage")
            uRow.AppendChild(elem)
            ' The units cell comes from the first section's resolved property, so every row is
            ' shown under that single unit heading.
            val = ControlContext.HoldupSections(1).resolve(m)
            elem = BuildRowDataElement(3, val.units, "Holdup")
            uRow.AppendChild(elem)
            ' The row count comes from HoldupSec.value, while rows read HoldupSections from index
            ' 1. For a count of 3, rows are built for sections 1, 2 and 3.
            val1 = ControlContext.HoldupSec.value
            For i As Integer = 1 To val1.count
                Dim rw As Xml.XmlNode
                rw = xDoc.CreateElement("Row")
                tblHoldup.AppendChild(rw)
                val = ControlContext.HoldupSections(i)
                elem = BuildRowDataElement(1, val.StartStage.value, "")
                rw.AppendChild(elem)
                elem = BuildRowDataElement(2, val.EndStage.value, "")
                rw.AppendChild(elem)
                ' The holdup is read in its current units and passed through FormatValue; the
                ' start and end stages are written unformatted.
                elem = BuildRowDataElement(3, FormatValue(val.resolve(m).value("CurrentUnits")), "")
                rw.AppendChild(elem)
            Next
            ' SetWidth is called only after every row has been appended, so it runs on the
            ' complete table.
            SetWidth(tblHoldup)
        End If
    End Sub
    Private Sub BuildInternals(ByRef head As Xml.XmlNode)
        Dim sections As Object
        Dim frm As Xml.XmlNode, tab As Xml.XmlNode
        Dim iNum As Integer
        Dim type As String
        ' The section list is read before the exit checks, but it is used only when neither check
        ' exits.
        sections = ControlContext.InternalsSec.value
        Dim configuration As String = ControlContext.configuration.value
        If configuration = "Pot" Then
            Exit Sub
        End If
        If ControlContext.PressureHoldups.value = "Fixed" Then
            Exit Sub
        End If
        ' This must run before the loop, because FindNode looks up the "Internal" node for each
        ' section number under head.
        BuildIntSetNodes(head, "InternalsSec", "Internal", "InternalsSecValid")
        ' Each entry is taken as an integer section number and used to index InternalsSections.
        For Each iNum In sections
            frm = FindNode(iNum, "Internal", head)
            tab = BuildTab("Specification")
            frm.AppendChild(tab)
            PopulateSpecification(tab, iNum)
            type = ControlContext.InternalsSections(iNum).Internals.value
            ' Other types, such as "Tray" and "Packing", get only the Specification tab.
            Select Case type
                Case "Vendor Tray"
                    PopulateVendorTray(frm, iNum)
                Case "Vendor Packing"
                    PopulateVendorPacking(frm, iNum)
            End Select
        Next
    End Sub
    Private Sub PopulateSpecification(ByRef tab As Xml.XmlNode, ByVal iNum As Integer)
        Dim v As Object
        Dim elem As Xml.XmlNode
        Dim type As String
        Dim spec As Object
        spec = ControlContext.InternalsSections(iNum)
        Dim configuration As String = ControlContext.configuration.value
        ' This repeats the caller's "Pot" check, so a direct call in that configuration adds
        ' nothing.
        If configuration = "Pot" Then
            Exit Sub
        End If
        v = spec.StartStage
        elem = BuildDataElement("Section Start stage", v)
        tab.AppendChild(elem)
        v = spec.EndStage
        elem = BuildDataElement("Section End stage", v)
        tab.AppendChild(elem)
        v = spec.Internals
        type = v.value
        elem = BuildDataElement("Section type", v)
        tab.AppendChild(elem)
        ' Tray sections list seven items and packing sections four. The vendor types fall through
        ' with nothing extra here, because their details go on the tabs built by
        ' PopulateVendorTray or PopulateVendorPacking.
        Select Case type
            Case "Tray"
                v = spec.D
                elem = BuildDataElement("Diameter", v, True)
                tab.AppendChild(elem)
                v = spec.Ht
                elem = BuildDataElement("Tray spacing", v, True)
                tab.AppendChild(elem)
                v = spec.Hw
                elem = BuildDataElement("Weir height", v, True)
                tab.AppendChild(elem)
                v = spec.LwD
                elem = BuildDataElement("Lw/D", v)
                tab.AppendChild(elem)
                v = spec.PctActive
                elem = BuildDataElement("Percent active area", v)
                tab.AppendChild(elem)
                v = spec.PctHole
                elem = BuildDataElement("Percent hole area", v)
                tab.AppendChild(elem)
                v = spec.Cd
                elem = BuildDataElement("Discharge coefficient", v)
                tab.AppendChild(elem)
            Case "Packing"
                v = spec.D
                elem = BuildDataElement("Diameter", v, True)
                tab.AppendChild(elem)
                v = spec.HETP
                elem = BuildDataElement("HETP", v, True)
                tab.AppendChild(elem)
                v = spec.Voidage
                elem = BuildDataElement("Voidage", v)
                tab.AppendChild(elem)
                v = spec.SpSurf
                elem = BuildDataElement("Specific surface", v, True)
                tab.AppendChild(elem)
            Case "Vendor Tray", "Vendor Packing"
        End Select
    End Sub
    Private Sub PopulateVendorTray(ByRef form As Xml.XmlNode, ByVal iNum As Integer)
        Dim assigned As Object
        Dim spec As BatchSep.TPSARTray
        Dim tab As Xml.XmlNode
        assigned = ControlContext.InternalsSections(iNum)
        ' A new TPSARTray object is shared by the four populate calls that follow, so every tab
        ' works from the same object.
        spec = New BatchSep.TPSARTray
        ' This receives the form rather than a tab and is called before the three tabs are
        ' created, so anything it adds comes ahead of them.
        PopulateVendorTraySpec(form, assigned, spec)
        ' The tabs are appended in a fixed order: Design/Pressure Drop, Layout, then Downcomers.
        tab = BuildTab("Design/Pressure Drop")
        form.AppendChild(tab)
        PopulateVendorTrayDPDrop(tab, assigned, spec)
        tab = BuildTab("Layout")
        form.AppendChild(tab)
        PopulateVendorTrayLayout(tab, assigned, spec)
        tab = BuildTab("Downcomers")
        form.AppendChild(tab)
        PopulateVendorTrayDowncomers(tab, assigned, spec)
    End Sub
End Class
