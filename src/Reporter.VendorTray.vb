' Adds vendor-specific tray rows to the XML report form, one element per field, under a
' Specification tab and under tabs supplied by the caller. Each routine reads properties from the
' late-bound section object, so names such as TrayType, Passes and PanelHw are resolved only at
' runtime. The tray type code is turned into display text through the TPSARTray lookups, and that
' text decides which fields are written. The pass count then limits the per-panel rows to panels A
' through D.
Imports System.Xml
Imports System.Windows.Forms
Imports System.Xml.XPath

Partial Friend Class Reporter

#Region "Post-Population"
#Region "Vendor Specific Form Population"
    ''' <summary>
    ''' Writes the general geometry rows. The form must have a Tab child whose Name attribute is
    ''' "Specification", because every row is appended to that node.
    ''' </summary>
    Private Sub PopulateVendorTraySpec(ByRef form As XmlNode, ByRef sect As Object, cTray As BatchSep.TPSARTray)
        ' If the form has no such tab, this is Nothing and the first AppendChild fails with a
        ' NullReferenceException.
        Dim oParentTab As XmlNode = form.SelectSingleNode("Tab[@Name = ""Specification""]")
        Dim attrib As Object = sect.TrayType
        ' The tray type value indexes TrayTypes directly. The display text found here is matched
        ' by exact string below, so renaming an entry in TrayTypes silently drops the rows it
        ' gates.
        Dim sTrayTypeText As String = cTray.TrayTypes(attrib.value).DisplayText
        Dim oElement As XmlNode = BuildDataElement("Tray type", sTrayTypeText, "")
        oParentTab.AppendChild(oElement)
        attrib = sect.D
        oElement = BuildDataElement("Diameter", attrib, True)
        oParentTab.AppendChild(oElement)
        attrib = sect.Ht
        oElement = BuildDataElement("Tray spacing", attrib, True)
        oParentTab.AppendChild(oElement)
        Dim vcPasses As Object = sect.Passes
        Dim iPasses As Integer = vcPasses.value
        ' The raw Passes object goes to the element builder, while iPasses keeps its number for
        ' the panel checks that follow.
        oElement = BuildDataElement("Number of passes", vcPasses, False)
        oParentTab.AppendChild(oElement)
        ' Deck thickness is only reported for these three tray types. Every operand of Or is
        ' evaluated, which costs nothing here because each one is a plain string comparison.
        If sTrayTypeText = "Sieve" Or sTrayTypeText = "Glitsch Ballast" Or sTrayTypeText = "Nutter Float Valve" Then
            attrib = sect.DeckThck
            Dim sDeckThck As String = GetTextFromCode(cTray.DeckThicknesses, attrib.value)
            oElement = BuildDataElement("Deck thickness", sDeckThck, "")
            oParentTab.AppendChild(oElement)
        End If
        ' Panel A is always written. Panel B needs iPasses above 1, C above 2 and D above 3. For
        ' example, 3 passes writes A, B and C and skips D; 5 or more passes still stops at D.
        attrib = sect.PanelHw(1)
        oElement = BuildDataElement("Weir height Panel A", attrib, True)
        oParentTab.AppendChild(oElement)
        If iPasses > 1 Then
            attrib = sect.PanelHw(2)
            oElement = BuildDataElement("Weir height Panel B", attrib, True)
            oParentTab.AppendChild(oElement)
        End If
        If iPasses > 2 Then
            attrib = sect.PanelHw(3)
            oElement = BuildDataElement("Weir height Panel C", attrib, True)
            oParentTab.AppendChild(oElement)
        End If
        If iPasses > 3 Then
            attrib = sect.PanelHw(4)
            oElement = BuildDataElement("Weir height Panel D", attrib, True)
            oParentTab.AppendChild(oElement)
        End If
    End Sub
    ''' <summary>
    ''' Writes the design factors into the given tab, then adds the flooding calculation method for
    ''' the tray types that have one.
    ''' </summary>
    Private Sub PopulateVendorTrayDPDrop(ByRef tab As XmlNode, ByRef sect As Object, cTray As BatchSep.TPSARTray)
        Dim attrib As Object = sect.FoamFac
        Dim oElement As XmlNode = BuildDataElement("System foaming factor", attrib, False)
        tab.AppendChild(oElement)
        attrib = sect.AeraFac
        oElement = BuildDataElement("Aeration factor multiplier", attrib, False)
        tab.AppendChild(oElement)
        attrib = sect.OverFac
        oElement = BuildDataElement("Over-design factor", attrib, False)
        tab.AppendChild(oElement)
        attrib = sect.OSecEff
        oElement = BuildDataElement("Overall section efficiency", attrib, False)
        tab.AppendChild(oElement)

        Dim sTrayTypeText As String
        Dim vcTrayType As Object = sect.TrayType
        Dim iTrayType As Integer = vcTrayType.value
        sTrayTypeText = cTray.TrayTypes(iTrayType).DisplayText
        ' The flood method list is kept per tray type. It is indexed by the same integer code, so
        ' the stored code is decoded against the list for this tray type only.
        If sTrayTypeText = "Sieve" Or sTrayTypeText = "Bubble Cap" Or sTrayTypeText = "Glitsch Ballast" Then
            attrib = sect.FldClcMth
            Dim sFldClcMth As String = GetTextFromCode(cTray.FloodCalcMethods(iTrayType), attrib.value)
            oElement = BuildDataElement("Flooding calculation method", sFldClcMth, "")
            tab.AppendChild(oElement)
        End If
    End Sub
    ''' <summary>
    ''' Writes the layout rows for the tab. Which fields appear depends entirely on the tray type's
    ''' display text; a type that matches none of the cases adds nothing.
    ''' </summary>
    Private Sub PopulateVendorTrayLayout(ByRef tab As XmlNode, ByRef sect As Object, cTray As BatchSep.TPSARTray)
        Dim sTrayTypeText As String = cTray.TrayTypes(sect.TrayType.value).DisplayText
        ' The pass count is read once and used by every per-panel block below.
        Dim iPasses As Integer = sect.Passes.value
        Dim attrib As Object
        Dim oElement As XmlNode
        Dim sWorkString As String
        Dim iTrayType As Integer = sect.TrayType.value
        Select Case sTrayTypeText
            Case "Bubble Cap"
                attrib = sect.CapDia
                ' Cap diameter and skirt height are stored as indexes into lists on TrayTypes, so
                ' only their display text reaches the report.
                sWorkString = cTray.CapDiameters(attrib.value).DisplayText
                oElement = BuildDataElement("Cap diameter", sWorkString, "")
                tab.AppendChild(oElement)
                attrib = sect.SkrtHght
                sWorkString = cTray.SkirtHeights(attrib.value).DisplayText
                oElement = BuildDataElement("Skirt height", sWorkString, "")
                tab.AppendChild(oElement)
                attrib = sect.CapSpace
                oElement = BuildDataElement("Cap spacing", attrib, True)
                tab.AppendChild(oElement)
                attrib = sect.CapSpec
                ' The cap specification value is kept as text so it can choose which count rows
                ' follow, while the element itself is built from the original object.
                sWorkString = attrib.value
                oElement = BuildDataElement("Cap specification", attrib, False)
                tab.AppendChild(oElement)
                ' The match is a case-sensitive substring test. A specification that contains both
                ' "caps" and "rows" writes both sets of panel rows, and one that contains neither
                ' writes none.
                If System.Text.RegularExpressions.Regex.IsMatch(sWorkString, "caps") Then
                    attrib = sect.NumCaps(1)
                    oElement = BuildDataElement("Number of caps Panel A", attrib, True)
                    tab.AppendChild(oElement)
                    If iPasses > 1 Then
                        attrib = sect.NumCaps(2)
                        oElement = BuildDataElement("Number of caps Panel B", attrib, True)
                        tab.AppendChild(oElement)
                    End If
                    If iPasses > 2 Then
                        attrib = sect.NumCaps(3)
                        oElement = BuildDataElement("Number of caps Panel C", attrib, True)
                        tab.AppendChild(oElement)
                    End If
                    If iPasses > 3 Then
                        attrib = sect.NumCaps(4)
                        oElement = BuildDataElement("Number of caps Panel D", attrib, True)
                        tab.AppendChild(oElement)
                    End If
                End If
                ' Row counts follow the same pass rule as cap counts. For example, 2 passes gives
                ' rows for Panel A and Panel B only.
                If System.Text.RegularExpressions.Regex.IsMatch(sWorkString, "rows") Then
                    attrib = sect.NumRows(1)
                    oElement = BuildDataElement("Number of rows Panel A", attrib, True)
                    tab.AppendChild(oElement)
                    If iPasses > 1 Then
                        attrib = sect.NumRows(2)
                        oElement = BuildDataElement("Number of rows Panel B", attrib, True)
                        tab.AppendChild(oElement)
                    End If
                    If iPasses > 2 Then
                        attrib = sect.NumRows(3)
                        oElement = BuildDataElement("Number of rows Panel C", attrib, True)
                        tab.AppendChild(oElement)
                    End If
                    If iPasses > 3 Then
                        attrib = sect.NumRows(4)
                        oElement = BuildDataElement("Number of rows Panel D", attrib, True)
                        tab.AppendChild(oElement)
                    End If
                End If
            ' Sieve trays report only hole geometry and the open-area fraction; they have no valve
            ' or cap rows.
            Case "Sieve"
                attrib = sect.HlDia
                oElement = BuildDataElement("Hole diameter", attrib, True)
                tab.AppendChild(oElement)
                attrib = sect.HlPtch
                oElement = BuildDataElement("Hole pitch", attrib, True)
                tab.AppendChild(oElement)
                attrib = sect.HlActAr
                oElement = BuildDataElement("Sieve hole area to active area fraction", attrib, False)
                tab.AppendChild(oElement)
            ' These three valve trays share the valve type row. Koch Flexitray gets neither the
            ' thickness and material rows nor the lift row that follow.
            Case "Glitsch Ballast", "Koch Flexitray", "Nutter Float Valve"
                attrib = sect.VlvType
                ' Valve option lists are kept per tray type, so each code is decoded against the
                ' list at index iTrayType.
                sWorkString = GetTextFromCode(cTray.ValveTypes(iTrayType), attrib.value)
                oElement = BuildDataElement("Valve type", sWorkString, "")
                tab.AppendChild(oElement)
                If sTrayTypeText = "Glitsch Ballast" Then
                    attrib = sect.VlvThck
                    sWorkString = GetTextFromCode(cTray.ValveThicknesses(iTrayType), attrib.value)
                    oElement = BuildDataElement("Valve Thickness", sWorkString, "")
                    tab.AppendChild(oElement)
                    attrib = sect.VlvMat
                    sWorkString = GetTextFromCode(cTray.ValveMaterials(iTrayType), attrib.value)
                    oElement = BuildDataElement("Valve material", sWorkString, "")
                    tab.AppendChild(oElement)
                End If
                If sTrayTypeText = "Nutter Float Valve" Then
                    attrib = sect.VlvLift
                    sWorkString = GetTextFromCode(cTray.ValveLifts(iTrayType), attrib.value)
                    oElement = BuildDataElement("Valve lift", sWorkString, "")
                    tab.AppendChild(oElement)
                End If
                ' ValveAct and ValvePan are checked separately. Both can be set, in which case
                ' both the per-area count and the per-panel counts are written; if neither is set,
                ' no valve counts appear.
                If CBool(sect.ValveAct.value) Then
                    attrib = sect.VlvsArea
                    oElement = BuildDataElement("Number of valves to active area", attrib, True)
                    tab.AppendChild(oElement)
                End If
                If CBool(sect.ValvePan.value) Then
                    ' Per-panel valve counts use the same A–D limit set by the number of passes,
                    ' but they are built with False where the cap and row counts use True.
                    attrib = sect.VlvsPanel(1)
                    oElement = BuildDataElement("Number of valves Panel A", attrib, False)
                    tab.AppendChild(oElement)
                    If iPasses > 1 Then
                        attrib = sect.VlvsPanel(2)
                        oElement = BuildDataElement("Number of valves Panel B", attrib, False)
                        tab.AppendChild(oElement)
                    End If
                    If iPasses > 2 Then
                        attrib = sect.VlvsPanel(3)
                        oElement = BuildDataElement("Number of valves Panel C", attrib, False)
                        tab.AppendChild(oElement)
                    End If
                    If iPasses > 3 Then
                        attrib = sect.VlvsPanel(4)
                        oElement = BuildDataElement("Number of valves Panel D", attrib, False)
                        tab.AppendChild(oElement)
                    End If
                End If
        End Select
    End Sub
#End Region
#End Region

End Class
