' Builds XML result forms for a report: a table of charge stream properties, and a pot results
' form whose tabs depend on the configuration. The charge stream method makes one pass over the
' streams. It resolves each stream's variables through ControlContext by string keys and collects
' formatted values into parallel lists. It then writes one table row per property, with one column
' per stream. The pot method picks either a single main tab or five detail tabs, and each detail
' tab is filled by its own Populate routine from the pot's heat transfer objects.
Imports System.Xml

Partial Friend Class Reporter

    ''' <summary>
    ''' Lays out a table with column 1 for the property label, column 2 for its unit and columns 3
    ''' onward for one charge stream each. It returns Nothing when no charge stream exists, so no
    ''' empty form is produced.
    ''' </summary>
    Private Function BuildChargeStreamResults() As XmlNode

        Dim Chargestreams = Me.ControlContext.ChargeStreams.value
        If Chargestreams.count = 0 Then
            Return Nothing
        End If

        'Build the results form
        Dim xResForm As XmlNode
        xResForm = Me.BuildResultsForm("Charge Stream Results")

        'Create the Main tab
        Dim xMainTab As XmlNode
        xMainTab = Me.BuildTab("Main")
        xResForm.AppendChild(xMainTab)

        Dim xTable As XmlNode
        xTable = Me.BuildTable("Charge Stream Results")
        xMainTab.AppendChild(xTable)

        Dim xRow As XmlNode
        ' The header row is appended now, but its stream-name cells are added inside the loop
        ' below, one per stream, after the two fixed header cells.
        xRow = BuildTableHeaderRow()
        xTable.AppendChild(xRow)

        Dim xData As XmlNode
        xData = Me.BuildRowDataElement(1, "", "HeaderCol")
        xRow.AppendChild(xData)
        xData = Me.BuildRowDataElement(2, "Units", "Units")
        xRow.AppendChild(xData)

        Dim Chargestream As String
        ' d is the column number of the current stream, starting at 3 after the label and unit
        ' columns; d = 3 also marks the first stream.
        Dim d As Integer = 3

        Dim cName As String

        ' Each name gets its own new ArrayList. The value lists are parallel: entry i of each
        ' belongs to the stream shown in column i + 3.
        Dim Names, Molar, Mass, Volume, Temp, Pres, Vfrac, TotMol, TotMass, TotVol, Units As New ArrayList
        Dim Phases As String

        Dim charge As Object
        Dim cumCharge As Object

        For Each Chargestream In Chargestreams

            'Creat the column for field strings
            xData = Me.BuildRowDataElement(d, Chargestream, Chargestream)
            xRow.AppendChild(xData)

            'Store the charge stream names to a t-array
            Names.Add(Chargestream)

            'Passivate the object
            cName = "Charge(""" & Chargestream & """)"
            ' The stream object is looked up by a key of the form Charge("name") and held as
            ' Object, so members such as F, Fm and T are resolved late, at run time.
            charge = Me.ControlContext.resolve(cName)

            'molar flow
            If d = 3 Then Units.Add(charge.F.units("CurrentUnits"))
            ' Units gets an entry only while d = 3, so it holds the first stream's units in this
            ' order: molar 0, mass 1, volume 2, temperature 3, pressure 4, total moles 5, total
            ' mass 6, total volume 7. Each row's unit cell shows that first stream's unit.
            Molar.Add(FormatValue(charge.F.value("CurrentUnits")))

            'Mass flow
            If d = 3 Then Units.Add(charge.Fm.units("CurrentUnits"))
            Mass.Add(FormatValue(charge.Fm.value("CurrentUnits")))

            'Volume flow
            If d = 3 Then Units.Add(charge.Fv.units("CurrentUnits"))
            Volume.Add(FormatValue(charge.Fv.value("CurrentUnits")))

            'Temperature
            If d = 3 Then Units.Add(charge.T.units("CurrentUnits"))
            Temp.Add(FormatValue(charge.T.value("CurrentUnits")))

            'Pressure
            If d = 3 Then Units.Add(charge.P.units("CurrentUnits"))
            Pres.Add(FormatValue(charge.P.value("CurrentUnits")))


            'vapor fraction
            Phases = charge.ValidPhases.value
            ' A vapor fraction is read only when the valid phases text contains "Vapor-Liquid".
            ' Otherwise the Double 0.0 is stored without FormatValue. Vapor fraction adds no unit,
            ' so the Units indices stay as listed above.
            If Phases.Contains("Vapor-Liquid") Then
                Vfrac.Add(FormatValue(charge.Vf.value))
            Else
                Vfrac.Add(0.0)
            End If

            'total moles
            cumCharge = Me.ControlContext.resolve("MCumCharge(""" & Chargestream & """)")
            If d = 3 Then Units.Add(cumCharge.units("CurrentUnits"))
            TotMol.Add(FormatValue(cumCharge.value("CurrentUnits")))

            'Mass
            cumCharge = Me.ControlContext.resolve("MmCumCharge(""" & Chargestream & """)")
            If d = 3 Then Units.Add(cumCharge.units("CurrentUnits"))
            TotMass.Add(FormatValue(cumCharge.value("CurrentUnits")))

            'Volume
            cumCharge = Me.ControlContext.resolve("VCumCharge(""" & Chargestream & """)")
            If d = 3 Then Units.Add(cumCharge.units("CurrentUnits"))
            TotVol.Add(FormatValue(cumCharge.value("CurrentUnits")))

            ' Moves to the next stream's column. This also makes d differ from 3, so later streams
            ' add no units.
            d = d + 1

        Next Chargestream

        Dim txt As String

        'Now loop through charge streams
        xRow = xDoc.CreateElement("Row")
        ' Data rows are created straight from the shared xDoc as Row elements, while the header
        ' came from BuildTableHeaderRow. Rows appear in the order they are appended.
        xTable.AppendChild(xRow)

        xData = BuildRowDataElement(1, "Molar flow", "")
        xRow.AppendChild(xData)

        ' Units(0) is the molar flow unit captured from the first stream, per the order recorded
        ' in the loop.
        xData = BuildRowDataElement(2, Units(0), "")
        xRow.AppendChild(xData)

        d = 3

        ' Columns restart at 3 so each value sits under its stream's header cell. For example,
        ' with two streams the values go to columns 3 and 4.
        For Each txt In Molar
            xData = BuildRowDataElement(d, txt.ToString, "")
            xRow.AppendChild(xData)
            d = d + 1
        Next

        'Now loop through charge streams
        xRow = xDoc.CreateElement("Row")
        xTable.AppendChild(xRow)

        xData = BuildRowDataElement(1, "Mass flow", "")
        xRow.AppendChild(xData)

        xData = BuildRowDataElement(2, Units(1), "")
        xRow.AppendChild(xData)

        d = 3
        For Each txt In Mass
            xData = BuildRowDataElement(d, txt.ToString, "")
            xRow.AppendChild(xData)
            d = d + 1
        Next

        'Now loop through charge streams
        xRow = xDoc.CreateElement("Row")
        xTable.AppendChild(xRow)

        xData = BuildRowDataElement(1, "Volume flow", "")
        xRow.AppendChild(xData)

        xData = BuildRowDataElement(2, Units(2), "")
        xRow.AppendChild(xData)

        d = 3
        For Each txt In Volume
            xData = BuildRowDataElement(d, txt.ToString, "")
            xRow.AppendChild(xData)
            d = d + 1
        Next

        'Now loop through charge streams
        xRow = xDoc.CreateElement("Row")
        xTable.AppendChild(xRow)

        xData = BuildRowDataElement(1, "Temperature", "")
        xRow.AppendChild(xData)

        xData = BuildRowDataElement(2, Units(3), "")
        xRow.AppendChild(xData)

        d = 3
        For Each txt In Temp
            xData = BuildRowDataElement(d, txt.ToString, "")
            xRow.AppendChild(xData)
            d = d + 1
        Next

        'Now loop through charge streams
        xRow = xDoc.CreateElement("Row")
        xTable.AppendChild(xRow)

        xData = BuildRowDataElement(1, "Pressure", "")
        xRow.AppendChild(xData)

        xData = BuildRowDataElement(2, Units(4), "")
        xRow.AppendChild(xData)

        d = 3
        For Each txt In Pres
            xData = BuildRowDataElement(d, txt.ToString, "")
            xRow.AppendChild(xData)
            d = d + 1
        Next

        'Now loop through charge streams
        xRow = xDoc.CreateElement("Row")
        xTable.AppendChild(xRow)

        xData = BuildRowDataElement(1, "Vapor fraction", "")
        xRow.AppendChild(xData)

        ' Vapor fraction has no unit, so its unit cell is blank. Because no unit was stored for
        ' it, the next row uses Units(5) for total moles.
        xData = BuildRowDataElement(2, "", "")
        xRow.AppendChild(xData)

        d = 3
        For Each txt In Vfrac
            ' Each entry is turned into a string with ToString; stored 0.0 entries are Doubles
            ' rather than formatted text.
            xData = BuildRowDataElement(d, txt.ToString, "")
            xRow.AppendChild(xData)
            d = d + 1
        Next

        'Now loop through charge streams
        xRow = xDoc.CreateElement("Row")
        xTable.AppendChild(xRow)

        xData = BuildRowDataElement(1, "Total moles", "")
        xRow.AppendChild(xData)

        xData = BuildRowDataElement(2, Units(5), "")
        xRow.AppendChild(xData)

        d = 3
        For Each txt In TotMol
            xData = BuildRowDataElement(d, txt.ToString, "")
            xRow.AppendChild(xData)
            d = d + 1
        Next

        'Now loop through charge streams
        xRow = xDoc.CreateElement("Row")
        xTable.AppendChild(xRow)

        xData = BuildRowDataElement(1, "Total mass", "")
        xRow.AppendChild(xData)

        xData = BuildRowDataElement(2, Units(6), "")
        xRow.AppendChild(xData)

        d = 3
        For Each txt In TotMass
            xData = BuildRowDataElement(d, txt.ToString, "")
            xRow.AppendChild(xData)
            d = d + 1
        Next

        'Now loop through charge streams
        xRow = xDoc.CreateElement("Row")
        xTable.AppendChild(xRow)

        xData = BuildRowDataElement(1, "Total volume", "")
        xRow.AppendChild(xData)

        xData = BuildRowDataElement(2, Units(7), "")
        xRow.AppendChild(xData)

        d = 3
        For Each txt In TotVol
            xData = BuildRowDataElement(d, txt.ToString, "")
            xRow.AppendChild(xData)
            d = d + 1
        Next

        ' Widths are set only after every row is in place, so SetWidth sees the whole table.
        Me.SetWidth(xTable)

        Return xResForm

    End Function

    ''' <summary>
    ''' Reads the configuration and the pot model detail as strings and builds a results form whose
    ''' tab layout depends on both.
    ''' </summary>
    Private Function BuildPotResults() As XmlNode

        Dim configuration As String
        configuration = Me.ControlContext.configuration.value
        Dim PotDetail As String
        PotDetail = Me.ControlContext.Pot.ModelDetail.value


        'Build the result form
        Dim xResForm As XmlNode
        xResForm = Me.BuildResultsForm("Pot Results")

        'Populate tabs
        Dim xTab As XmlNode

        ' Only the exact pair "Pot" and "Shortcut" gives the single Main tab. Any other
        ' configuration, or a pot with another detail level, gets five tabs in fixed order:
        ' holdup, summary, jacket, coils, exchanger.
        If configuration = "Pot" And PotDetail = "Shortcut" Then


            'Populate main tab
            xTab = Me.BuildTab("Main")
            xResForm.AppendChild(xTab)
            ' The main tab is attached to the form before it is filled, so its content goes
            ' straight into the form's tree.
            PopulatePotResultsMainTab(xTab)

        Else

            'Populate tabs
            'balance 
            xTab = Me.BuildTab("Holdup")
            xResForm.AppendChild(xTab)
            ' Each detail tab is appended to the form first and then passed to its filler. The
            ' tabs therefore appear in the order built here.
            PopulateHoldupTab(xTab)

            ' heat transfer
            xTab = Me.BuildTab("Heat transfer summary")
            xResForm.AppendChild(xTab)
            PopulateHeatTransferSummaryTab(xTab)

            'Jacket
            xTab = Me.BuildTab("Jacket")
            xResForm.AppendChild(xTab)
            PopulateJacketTab(xTab)

            'coils
            xTab = Me.BuildTab("Coils")
            xResForm.AppendChild(xTab)
            PopulateCoilsTab(xTab)

            'Exchanger
            xTab = Me.BuildTab("Heat exchanger")
            xResForm.AppendChild(xTab)
            PopulateExtHXTab(xTab)

        End If

        Return xResForm

    End Function

    ''' <summary>
    ''' Fills the heat transfer summary tab: the pot temperature, the total duty, the duty of each
    ''' heat transfer device and the duty exchanged with the environment.
    ''' </summary>
    Private Sub PopulateHeatTransferSummaryTab(ByRef tab As XmlNode)

        Dim pot As Object = Me.ControlContext.Pot
        Dim ht As Object = Me.ControlContext.Pot.HeatTransfer
        Dim results As Object
        Dim xData As XmlNode

        ' Each entry passes the whole variable object, not its value, to BuildDataElement with the
        ' same True flag, and is appended in display order.
        results = pot.T
        xData = Me.BuildDataElement("Temperature", results, True)
        tab.AppendChild(xData)

        results = pot.Q
        xData = Me.BuildDataElement("Total heat transfer duty", results, True)
        tab.AppendChild(xData)

        ' Device duties come from the HeatTransfer sub-objects, while total and environment duties
        ' are read from the pot itself.
        results = ht.Jacket.Q
        xData = Me.BuildDataElement("Jacket duty", results, True)
        tab.AppendChild(xData)

        results = ht.Coils.Q
        xData = Me.BuildDataElement("Coils duty", results, True)
        tab.AppendChild(xData)

        results = ht.ExtHX.Q
        xData = Me.BuildDataElement("Heat exchanger duty", results, True)
        tab.AppendChild(xData)

        results = pot.QEnv
        xData = Me.BuildDataElement("Duty for heat transfer with environment", results, True)
        tab.AppendChild(xData)

    End Sub

    ''' <summary>
    ''' Fills the jacket tab with its duty, its medium temperature and the contact area, in that
    ''' order.
    ''' </summary>
    Private Sub PopulateJacketTab(ByRef tab As XmlNode)

        Dim jacket As Object = Me.ControlContext.Pot.HeatTransfer.Jacket
        Dim results As Object
        Dim xData As XmlNode

        results = jacket.Q
        xData = Me.BuildDataElement("Duty", results, True)
        tab.AppendChild(xData)

        results = jacket.TMed
        xData = Me.BuildDataElement("Medium temperature", results, True)
        tab.AppendChild(xData)

        ' The wetted area is a pot variable, the same one the heating tab reports.
        results = Me.ControlContext.Pot.AJacketAct
        ' The area is read from the pot rather than from the jacket object, unlike the two values
        ' above it.
        xData = Me.BuildDataElement("Jacket liquid contact area", results, True)
        tab.AppendChild(xData)

    End Sub

    ''' <summary>
    ''' Mirrors the jacket tab for the coils: duty and medium temperature come from the coils
    ''' object, and the contact area comes from the pot's ACoilAct.
    ''' </summary>
    Private Sub PopulateCoilsTab(ByRef tab As XmlNode)

        Dim coils As Object = Me.ControlContext.Pot.HeatTransfer.Coils
        Dim results As Object
        Dim xData As XmlNode

        results = coils.Q
        xData = Me.BuildDataElement("Duty", results, True)
        tab.AppendChild(xData)

        results = coils.TMed
        xData = Me.BuildDataElement("Medium temperature", results, True)
        tab.AppendChild(xData)

        results = Me.ControlContext.Pot.ACoilAct
        xData = Me.BuildDataElement("Coil liquid contact area", results, True)
        tab.AppendChild(xData)

    End Sub

    ''' <summary>
    ''' Fills the exchanger tab with duty and medium temperature, like the jacket and coils tabs.
    ''' Its third entry is a return temperature from the exchanger object instead of a contact area.
    ''' </summary>
    Private Sub PopulateExtHXTab(ByRef tab As XmlNode)

        Dim hx As Object = Me.ControlContext.Pot.HeatTransfer.ExtHX
        Dim results As Object
        Dim xData As XmlNode

        results = hx.Q
        xData = Me.BuildDataElement("Duty", results, True)
        tab.AppendChild(xData)

        results = hx.TMed
        xData = Me.BuildDataElement("Medium temperature", results, True)
        tab.AppendChild(xData)

        ' Temperature of the pot liquid coming back from the exchanger.
        results = hx.TOut
        xData = Me.BuildDataElement("Return temperature", results, True)
        tab.AppendChild(xData)

    End Sub

End Class
