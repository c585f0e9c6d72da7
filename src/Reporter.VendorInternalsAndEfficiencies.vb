' Adds vendor internals details and stage efficiencies to the report's XML, building nodes with
' the shared Build helpers and appending them under a given tab or form. For packing, one
' TPSARPack is filled from the section's codes by the specification step and then read by the
' pressure-drop and constant steps, so that step has to run first. Tray downcomers and
' efficiencies are laid out as tables whose header columns and data rows follow the same
' conditions, so each row's cells line up under their headers. Code-to-text lookups go through
' GetTextFromCode, and packing values equal to TPSR_RMISS are left out rather than printed.
Partial Friend Class Reporter

    Private Sub PopulateVendorTrayDowncomers(ByRef tab As Xml.XmlNode, ByRef sect As Object, cTray As BatchSep.TPSARTray)
        ' The tray type code does two jobs: it indexes TrayTypes to get the display text tested
        ' further down, and it indexes EdgeTypes to pick the edge list used for the lookup.
        Dim nTrayType As Integer = sect.TrayType.value
        Dim sTrayType As String = cTray.TrayTypes(nTrayType).DisplayText
        Dim nPasses As Integer = sect.Passes.value

        Dim table As Xml.XmlNode = BuildTable("Downcomer Geometry")
        tab.AppendChild(table)

        Dim row As Xml.XmlNode
        Dim cell As Xml.XmlNode

        row = BuildTableHeaderRow()
        table.AppendChild(row)

        'column headers
        cell = BuildRowDataElement(1, "", "Header")
        row.AppendChild(cell)
        cell = BuildRowDataElement(2, "Side", "Side")
        row.AppendChild(cell)
        cell = BuildRowDataElement(3, "", "SideUnits")
        row.AppendChild(cell)

        ' Columns depend on the pass count. For 1 pass there is only Side (columns 2-3). For 2
        ' passes Center takes 4-5. For 3 passes Off Center takes 4-5. For 4 passes Center takes
        ' 4-5 and Off Center takes 6-7.
        Dim nextCol As Integer = 4
        If nPasses = 2 Or nPasses = 4 Then
            cell = BuildRowDataElement(nextCol, "Center", "Center")
            row.AppendChild(cell)
            cell = BuildRowDataElement(nextCol + 1, "", "CenterUnits")
            row.AppendChild(cell)
            nextCol += 2
        End If

        If nPasses > 2 Then
            cell = BuildRowDataElement(nextCol, "Off Center", "OffCenter")
            row.AppendChild(cell)
            cell = BuildRowDataElement(nextCol + 1, "", "OffCenterUnits")
            row.AppendChild(cell)
        End If

        'add rows
        AddDowncomerRow(table, "Downcomer clearance", sect.TDCClr, nPasses)
        AddDowncomerRow(table, "Downcomer width at top", sect.TDCWT, nPasses)
        AddDowncomerRow(table, "Downcomer width at bottom", sect.TDCWB, nPasses)
        AddDowncomerRow(table, "Downcomer straight height", sect.TDCSH, nPasses)

        Dim attrib As Object
        ' This row is appended to the tab, not the table, so it appears after the geometry table
        ' rather than as one of its rows.
        If nPasses > 2 Then
            attrib = sect.TrayOffCD
            row = BuildDataElement("Off-center distance to wall", attrib, True)
            tab.AppendChild(row)
        End If

        'add two passes things
        If sTrayType = "Nutter Float Valve" Then
            attrib = sect.TrayEdge
            ' An edge code with no match in the list gives an empty string, so the row is still
            ' written, just with blank text.
            Dim sText As String = GetTextFromCode(cTray.EdgeTypes(nTrayType), attrib.value)
            row = BuildDataElement("Side edge type", sText, "")
            tab.AppendChild(row)

            attrib = sect.TrayRT
            row = BuildDataElement("Residence time", attrib, True)
            tab.AppendChild(row)
        End If

        SetWidth(table)
    End Sub
    ''' <summary>
    ''' Index 1 of attrib is the side value, 2 the center value and 3 the off-center value. Only the
    ''' indexes the pass count needs are read, so a shorter collection works for fewer passes.
    ''' </summary>
    Private Sub AddDowncomerRow(ByRef table As Xml.XmlNode, ByVal title As String, ByVal attrib As Object, ByVal nPasses As Integer)

        'add initial row
        Dim row As Xml.XmlNode = xDoc.CreateElement("Row")
        table.AppendChild(row)

        'row title
        Dim cell As Xml.XmlNode = BuildRowDataElement(1, title, "")
        row.AppendChild(cell)

        'side data
        Dim obj As Object
        obj = attrib(1)
        ' Value and units are both read in "CurrentUnits", so the number and its unit label stay
        ' consistent.
        cell = BuildRowDataElement(2, obj.value("CurrentUnits"), "")
        row.AppendChild(cell)
        cell = BuildRowDataElement(3, obj.units("CurrentUnits"), "")
        row.AppendChild(cell)

        Dim nextCol As Integer = 4
        If nPasses = 2 Or nPasses = 4 Then
            obj = attrib(2)
            cell = BuildRowDataElement(nextCol, obj.value("CurrentUnits"), "")
            row.AppendChild(cell)
            cell = BuildRowDataElement(nextCol + 1, obj.units("CurrentUnits"), "")
            row.AppendChild(cell)
            nextCol += 2
        End If

        If nPasses > 2 Then
            obj = attrib(3)
            cell = BuildRowDataElement(nextCol, obj.value("CurrentUnits"), "")
            row.AppendChild(cell)
            cell = BuildRowDataElement(nextCol + 1, obj.units("CurrentUnits"), "")
            row.AppendChild(cell)
        End If
    End Sub


    ''' <summary>
    ''' The pack object starts empty and is filled only by PopulateVendorPackingSpec. Moving the
    ''' other two calls before it would leave them reading an unset vendor, name and PackData.
    ''' </summary>
    Private Sub PopulateVendorPacking(ByRef form As Xml.XmlNode, ByVal iNum As Integer)
        Dim cxt As Object = Me.ControlContext
        Dim cSect As Object = cxt.InternalsSections(iNum)

        Dim cPack As New BatchSep.TPSARPack
        Dim tab As Xml.XmlNode

        PopulateVendorPackingSpec(form, cSect, cPack)

        tab = BuildTab("Design/Pressure Drop")
        form.AppendChild(tab)
        PopulateVendorPackingDPDrop(tab, cSect, cPack)

        tab = BuildTab("Stichlmair")
        form.AppendChild(tab)
        PopulateVendorPackingStichlmair(tab, cSect, cPack)
    End Sub
    Private Sub PopulateVendorPackingSpec(ByRef form As Xml.XmlNode, ByRef sect As Object, ByRef cPack As BatchSep.TPSARPack)
        ' The Specification tab must already exist under form. If it is absent, SelectSingleNode
        ' returns Nothing and the first AppendChild fails.
        Dim tab As Xml.XmlNode = form.SelectSingleNode("Tab[@Name = ""Specification""]")

        'packing type
        Dim attrib As Object = sect.PackType
        ' Each code is stored on cPack before its Name property is read, so each display name
        ' reflects the code just set.
        cPack.PackType = attrib.value
        Dim node As Xml.XmlNode = BuildDataElement("Packing type", cPack.PackName, "")
        tab.AppendChild(node)

        'packing vendor
        attrib = sect.PackVndr
        cPack.Vendor = attrib.value
        node = BuildDataElement("Packing vendor", cPack.VendorName, "")
        tab.AppendChild(node)

        'packing material
        attrib = sect.PackMtrl
        cPack.Material = attrib.value
        node = BuildDataElement("Packing material", cPack.MaterialName, "")
        tab.AppendChild(node)

        'packing size (dimension)
        attrib = sect.PackDim
        cPack.PackSize = attrib.value
        node = BuildDataElement("Packing dimension", cPack.PackSizeName, "")
        tab.AppendChild(node)

        'section diameter
        attrib = sect.D
        node = BuildDataElement("Section diameter", attrib, True)
        tab.AppendChild(node)

        ' PackData is read only after the type, vendor, material and size codes above have been
        ' set. The numbers come from PackData, while the unit labels come from the section's own
        ' attributes.
        With cPack.PackData

            'packing size
            If .PackSize <> TPSR_RMISS Then
                attrib = sect.PackSize
                node = BuildDataElement("Packing size", .PackSize, CStr(attrib.units))
                tab.AppendChild(node)
            End If

            'packing factor
            If .Factor <> TPSR_RMISS Then
                attrib = sect.PackFac
                node = BuildDataElement("Packing factor", .Factor, CStr(attrib.units))
                tab.AppendChild(node)
            End If

            'hp
            If sect.HpOption.value = "HETP" Then
                attrib = sect.HETP
                node = BuildDataElement("HETP", attrib, True)
                tab.AppendChild(node)
            Else
                attrib = sect.Hp
                node = BuildDataElement("Packed height", attrib, True)
                tab.AppendChild(node)
            End If
        End With
    End Sub
    Private Sub PopulateVendorPackingDPDrop(ByRef tab As Xml.XmlNode, ByRef sect As Object, ByRef cPack As BatchSep.TPSARPack)
        Dim attrib As Object
        Dim node As Xml.XmlNode
        Dim list As ArrayList
        Dim sText As String
        ' These ten names match the list tested in PopulateVendorPackingStichlmair, but there the
        ' test is combined with the vendor check differently.
        Dim cFO As String() = {"RALU-RING", "RALU-FLOW", "SUPER-RING", "TORUSSADDL", "STORUSSDDL", "RALU-PAK", "SHEET-PACK", _
                               "WIRE-PACK", "GRID-PACK", "SUPER-PAK"}

        'capacity factor/flood factor
        attrib = sect.CapFac
        ' If the capacity factor is missing (TPSR_RMISS), its row is skipped, while the two
        ' factors below are always written.
        If attrib.value <> TPSR_RMISS Then
            node = BuildDataElement("Capacity factor at flooding", attrib, True)
            tab.AppendChild(node)
        End If


        'system foaming factor
        attrib = sect.FoamFac
        node = BuildDataElement("System foaming factor", attrib, False)
        tab.AppendChild(node)

        'over-design factor
        attrib = sect.OverFac
        node = BuildDataElement("Over-design factor", attrib, False)
        tab.AppendChild(node)

        'pressure drop calc method
        ' The method is hidden only when the vendor is RASCHIG and the pack name is also in cFO.
        ' Any other vendor, or a Raschig pack outside the list, still shows it.
        If Not cPack.VendorName.Equals("RASCHIG") Or Array.IndexOf(cFO, cPack.PackName) = -1 Then
            attrib = sect.PDropMeth

            ' The method code is turned into text using the pack's own list of methods. An
            ' unmatched code writes an empty string.
            list = cPack.DisplayPDropMethods
            sText = GetTextFromCode(list, attrib.value)
            node = BuildDataElement("Pressure drop calculation method", sText)
            tab.AppendChild(node)
        End If


    End Sub
    Private Sub PopulateVendorPackingStichlmair(ByRef tab As Xml.XmlNode, ByRef sect As Object, ByRef cPack As BatchSep.TPSARPack)
        Dim attrib As Object
        Dim node As Xml.XmlNode

        With cPack.PackData
            'surface area
            If Not .SurfaceArea = TPSR_RMISS Then
                attrib = sect.SpSurf
                node = BuildDataElement("Surface area", .SurfaceArea, CStr(attrib.units))
                tab.AppendChild(node)
            End If

            'void fraction
            If .VoidFraction <> TPSR_RMISS Then
                attrib = sect.Voidage
                node = BuildDataElement("Void fraction", .VoidFraction, CStr(attrib.units))
                tab.AppendChild(node)
            End If


            ' The three constants are shown only when the vendor name differs and the pack name is
            ' none of the ten listed. A match on either test alone hides them, unlike the
            ' pressure-drop method, which is hidden only when both tests match.
            If Not (cPack.VendorName.Equals("RASCHIG") Or _
                    cPack.PackName.Equals("RALU-RING") Or _
                    cPack.PackName.Equals("RALU-FLOW") Or _
                    cPack.PackName.Equals("SUPER-RING") Or _
                    cPack.PackName.Equals("TORUSSADDL") Or _
                    cPack.PackName.Equals("STORUSSDDL") Or _
                    cPack.PackName.Equals("RALU-PAK") Or _
                    cPack.PackName.Equals("SHEET-PACK") Or _
                    cPack.PackName.Equals("WIRE-PACK") Or _
                    cPack.PackName.Equals("GRID-PACK") Or _
                    cPack.PackName.Equals("SUPER-PAK")) Then

                'c1
                If .C1 <> TPSR_RMISS Then
                    node = BuildDataElement("Stichlmair constant 1", .C1, "")
                    tab.AppendChild(node)
                End If

                'c2
                If .C2 <> TPSR_RMISS Then
                    node = BuildDataElement("Stichlmair constant 2", .C2, "")
                    tab.AppendChild(node)
                End If

                'c3
                If .C3 <> TPSR_RMISS Then
                    node = BuildDataElement("Stichlmair constant 3", .C3, "")
                    tab.AppendChild(node)
                End If
            End If

        End With


    End Sub


    ''' <summary>
    ''' Scans the list from the start and returns the DisplayText of the first entry whose
    ''' OptionValue equals code. For an empty list or no match it returns "". Entries are accessed
    ''' late-bound, so each one needs OptionValue and DisplayText members.
    ''' </summary>
    Private Function GetTextFromCode(ByRef aList As ArrayList, ByVal code As Integer) As String
        For i As Integer = 0 To aList.Count - 1
            If aList(i).OptionValue = code Then
                Return aList(i).DisplayText
            End If
        Next

        'not found
        Return ""
    End Function

    ''' <summary>
    ''' Builds an input form with a single Efficiencies tab and returns it. The caller is
    ''' responsible for attaching the form to the document.
    ''' </summary>
    Private Function BuildEfficiencies() As Xml.XmlNode
        Dim form As Xml.XmlNode = BuildInputForm("Efficiencies", "")
        Dim tab As Xml.XmlNode = BuildTab("Efficiencies")
        form.AppendChild(tab)

        PopulateEfficienciesTab(tab)

        Return form
    End Function

    ''' <summary>
    ''' Writes the efficiency type, then one row of start stage, end stage and efficiency per
    ''' efficiency section, the way PopulateHoldupsTab lists holdup sections.
    ''' </summary>
    Private Sub PopulateEfficienciesTab(ByRef tab As Xml.XmlNode)
        Dim val As Object
        Dim elem As Xml.XmlNode
        Dim tblEff As Xml.XmlNode
        Dim hRow As Xml.XmlNode
        Dim rw As Xml.XmlNode

        val = ControlContext.EffType
        elem = BuildDataElement("Efficiency type", val, False)
        tab.AppendChild(elem)

        tblEff = BuildTable("Efficiencies")
        tab.AppendChild(tblEff)
        hRow = BuildTableHeaderRow()
        tblEff.AppendChild(hRow)
        elem = BuildRowDataElement(1, "Start stage", "StartStage")
        hRow.AppendChild(elem)
        elem = BuildRowDataElement(2, "End stage", "EndStage")
        hRow.AppendChild(elem)
        elem = BuildRowDataElement(3, "Efficiency", "Efficiency")
        hRow.AppendChild(elem)

        ' EffSec is an integer set like InternalsSec, and each member indexes EffSections.
        For Each iNum As Integer In ControlContext.EffSec.value
            ' Rows follow the order in which EffSec yields its members, not the stage order.
            val = ControlContext.EffSections(iNum)
            rw = xDoc.CreateElement("Row")
            tblEff.AppendChild(rw)
            ' Stage numbers are written as raw values, whereas the efficiency goes through
            ' FormatValue.
            elem = BuildRowDataElement(1, val.StartStage.value, "")
            rw.AppendChild(elem)
            elem = BuildRowDataElement(2, val.EndStage.value, "")
            rw.AppendChild(elem)
            elem = BuildRowDataElement(3, FormatValue(val.Eff.value), "")
            rw.AppendChild(elem)
        Next
        ' Width is set after all rows are added, so any sizing based on the table's contents sees
        ' every section.
        SetWidth(tblEff)
    End Sub

End Class
