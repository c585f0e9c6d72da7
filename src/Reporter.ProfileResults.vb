' Builds the "Profile Results" XML form for a column report: a results form gets five tabs
' appended in a fixed order, and each tab is filled by its own populate method. The TPFQ tab is a
' table with a header row, a units row and one row per stage. Its flow columns depend on the
' valid-phase setting and on a mole or mass basis. Extra rows below stage 1 appear when a reflux
' drum or second condenser is present. The Reactions tab is filled by the shared composition-table
' builder.
Imports System.Text.RegularExpressions
Imports System.Xml

Partial Friend Class Reporter

	''' <summary>
	''' Returns the assembled form node; the caller is responsible for attaching it to the document.
	''' </summary>
	Private Function BuildProfileResults() As XmlNode
		Dim resultsForm As XmlNode = BuildResultsForm("Profile Results")
		Dim tab As XmlNode

		'TPFQ
		tab = BuildTab("TPFQ")
		' Each tab is appended before it is populated, so the tabs sit under the form in TPFQ,
		' Reactions, Composition, Holdup, Properties order.
		resultsForm.AppendChild(tab)
		PopulateTPFQTab(tab)

		'Reactions
		tab = BuildTab("Reactions")
		resultsForm.AppendChild(tab)
		PopulateReactionTab(tab)

		'Composition
		tab = BuildTab("Composition")
		resultsForm.AppendChild(tab)
		PopulateCompositionTab(tab)

		'Holdup
		tab = BuildTab("Holdup")
		resultsForm.AppendChild(tab)
		PopulateHoldupResultsTab(tab)

		'Properties
		tab = BuildTab("Properties")
		resultsForm.AppendChild(tab)
		PopulatePropertiesTab(tab)

		Return resultsForm
	End Function

	''' <summary>
	''' Appends a basis cell and the TPFQ table to the tab; the tab node itself is never reassigned
	''' despite being passed ByRef.
	''' </summary>
	Private Sub PopulateTPFQTab(ByRef tab As XmlNode)
		Dim table As XmlNode
		Dim cell As XmlNode
		Dim dataobj As Object

		' Get output flag
		Dim basis As String = ControlContext.ResultsBasis.value
		Dim validPhases As String = ControlContext.ValidPhases.value
		' IsMatch succeeds when "Yes" appears anywhere in the value, not only when the value
		' equals it.
		Dim hasDrum As Boolean = Regex.IsMatch(ControlContext.RefluxDrum.value, "Yes")
		Dim hasCondenser2 As Boolean = Regex.IsMatch(ControlContext.Condenser.condensertype.value, "2nd condenser")
		' Last stage number; the row with this number is labelled "Pot".
		Dim colend As Integer = ControlContext.NStageAct.value

		Dim stg As Integer = 1

		'Add basis comment
		cell = BuildDataElement("Basis", ControlContext.ResultsBasis, False)
		tab.AppendChild(cell)

		' TPFQ TABLE
		table = BuildTable("TPFQ")

		tab.AppendChild(table)

		' TPFQ Header Row
		Dim headerRow As XmlNode = BuildTableHeaderRow()

		table.AppendChild(headerRow)

		cell = BuildRowDataElement(1, "Stage", "HeaderCol")
		headerRow.AppendChild(cell)
		cell = BuildRowDataElement(2, "Temperature", "Temperature")
		headerRow.AppendChild(cell)
		cell = BuildRowDataElement(3, "Pressure", "Pressure")
		headerRow.AppendChild(cell)
		cell = BuildRowDataElement(4, "Duty", "Duty")
		headerRow.AppendChild(cell)

		' Any value other than exactly "Vapor-Liquid" takes the three-flow layout (two liquids
		' plus vapor), which is the only case that fills column 7.
		If validPhases = "Vapor-Liquid" Then
			cell = BuildRowDataElement(5, "Liquid flow", "LiquidFlow")
			headerRow.AppendChild(cell)
			cell = BuildRowDataElement(6, "Vapor flow", "VaporFlow")
			headerRow.AppendChild(cell)
		Else
			cell = BuildRowDataElement(5, "Liquid 1 flow", "Liquid1Flow")
			headerRow.AppendChild(cell)
			cell = BuildRowDataElement(6, "Liquid 2 flow", "Liquid2Flow")
			headerRow.AppendChild(cell)
			cell = BuildRowDataElement(7, "Vapor flow", "VaporFlow")
			headerRow.AppendChild(cell)
		End If

		' Units
		headerRow = xDoc.CreateElement("UnitsRow")
		table.AppendChild(headerRow)
		cell = BuildRowDataElement(1, "", "HeaderCol")
		headerRow.AppendChild(cell)

		' Temperature
		dataobj = ControlContext.T(1)
		cell = BuildRowDataElement(2, dataobj.units, "Temperature")
		headerRow.AppendChild(cell)

		' Pressure
		dataobj = ControlContext.P(1)
		cell = BuildRowDataElement(3, dataobj.units, "Pressure")
		headerRow.AppendChild(cell)

		' Duty
		dataobj = ControlContext.QNet(1)
		cell = BuildRowDataElement(4, dataobj.units, "Duty")
		headerRow.AppendChild(cell)

		If validPhases = "Vapor-Liquid" Then
			' Any basis other than exactly "Mole" reads the mass-flow arrays.
			If basis = "Mole" Then
				' Molar mode units of liquid and vapor
				dataobj = ControlContext.Flout(1)
				cell = BuildRowDataElement(5, dataobj.units, "LiquidFlow")
				headerRow.AppendChild(cell)
				dataobj = ControlContext.Fvout(1)
				cell = BuildRowDataElement(6, dataobj.units, "VaporFlow")
				headerRow.AppendChild(cell)
			Else
				' Mass mode units of liquid and vapor
				dataobj = ControlContext.Fmlout(1)
				cell = BuildRowDataElement(5, dataobj.units, "LiquidFlow")
				headerRow.AppendChild(cell)
				dataobj = ControlContext.Fmvout(1)
				cell = BuildRowDataElement(6, dataobj.units, "VaporFlow")
				headerRow.AppendChild(cell)
			End If
		Else
			' Liquid/Liquid case
			If basis = "Mole" Then
				dataobj = ControlContext.Fl1out(1)
				cell = BuildRowDataElement(5, dataobj.units, "LiquidFlow")
				headerRow.AppendChild(cell)
				dataobj = ControlContext.Fl2out(1)
				cell = BuildRowDataElement(6, dataobj.units, "LiquidFlow")
				headerRow.AppendChild(cell)
				dataobj = ControlContext.Fvout(1)
				cell = BuildRowDataElement(7, dataobj.units, "VaporFlow")
				headerRow.AppendChild(cell)
			Else
				' Mass mode units of liquid and vapor
				dataobj = ControlContext.Fml1out(1)
				cell = BuildRowDataElement(5, dataobj.units, "LiquidFlow")
				headerRow.AppendChild(cell)
				dataobj = ControlContext.Fml2out(1)
				cell = BuildRowDataElement(6, dataobj.units, "LiquidFlow")
				headerRow.AppendChild(cell)
				dataobj = ControlContext.Fmvout(1)
				cell = BuildRowDataElement(7, dataobj.units, "VaporFlow")
				headerRow.AppendChild(cell)
			End If
		End If

		' The first row starts at stage 1 and moves down one for each extra vessel above the
		' condenser. With both a drum and a second condenser, stg becomes -1, and the rows run -1,
		' 0, 1, …, colend.
		If hasDrum Then
			stg -= 1
		End If
		If hasCondenser2 = True Then
			stg -= 1
		End If

		Dim stageLabel As String
		Dim k As Integer = stg
		Dim m As Integer
		For m = k To colend
			headerRow = xDoc.CreateElement("Row")
			table.AppendChild(headerRow)

			Dim stageindex As Integer = m

			' Maps row numbers to labels and storage indexes. With both vessels, row -1 is "Drum"
			' but reads index 0, and row 0 is "Condenser 2" but reads index -1. With only a drum,
			' row 0 is "Drum" and reads index 0. Other rows read their own number.
			Select Case m
				Case Is = -1
					stageLabel = "Drum"
					stageindex = 0
				Case Is = 0
					If hasCondenser2 = True Then
						stageLabel = "Condenser 2"
						stageindex = -1
					Else
						stageLabel = "Drum"
					End If
				Case Is = 1
					stageLabel = "Condenser"
				' Cases are tested in order, so if colend is 1 that row is labelled "Condenser",
				' not "Pot".
				Case Is = colend
					stageLabel = "Pot"
				Case Else
					stageLabel = m.ToString
			End Select

			cell = BuildRowDataElement(1, stageLabel, "")
			headerRow.AppendChild(cell)

			' Every data cell reads the value in "CurrentUnits" through FormatValue, matching the
			' units shown in the units row. The empty class string leaves styling to the header
			' columns.
			cell = BuildRowDataElement(2, FormatValue(ControlContext.T(stageindex).value("CurrentUnits")), "")
			headerRow.AppendChild(cell)

			cell = BuildRowDataElement(3, FormatValue(ControlContext.P(stageindex).value("CurrentUnits")), "")
			headerRow.AppendChild(cell)

			cell = BuildRowDataElement(4, FormatValue(ControlContext.QNet(stageindex).value("CurrentUnits")), "")
			headerRow.AppendChild(cell)

			' The branch choice mirrors the header and units rows, so each row has the same column
			' count and numbering as the headers.
			If validPhases = "Vapor-Liquid" Then
				If basis = "Mole" Then
					' Molar mode units of liquid and vapor
					cell = BuildRowDataElement(5, FormatValue(ControlContext.Flout(stageindex).value("CurrentUnits")), "")
					headerRow.AppendChild(cell)
					cell = BuildRowDataElement(6, FormatValue(ControlContext.Fvout(stageindex).value("CurrentUnits")), "")
					headerRow.AppendChild(cell)
				Else
					' Mass mode units of liquid and vapor
					cell = BuildRowDataElement(5, FormatValue(ControlContext.Fmlout(stageindex).value("CurrentUnits")), "")
					headerRow.AppendChild(cell)
					cell = BuildRowDataElement(6, FormatValue(ControlContext.Fmvout(stageindex).value("CurrentUnits")), "")
					headerRow.AppendChild(cell)
				End If
			Else
				' Liquid/Liquid case
				If basis = "Mole" Then
					cell = BuildRowDataElement(5, FormatValue(ControlContext.Fl1out(stageindex).value("CurrentUnits")), "")
					headerRow.AppendChild(cell)
					cell = BuildRowDataElement(6, FormatValue(ControlContext.Fl2out(stageindex).value("CurrentUnits")), "")
					headerRow.AppendChild(cell)
					cell = BuildRowDataElement(7, FormatValue(ControlContext.Fvout(stageindex).value("CurrentUnits")), "")
					headerRow.AppendChild(cell)
				Else
					' Mass mode units of liquid and vapor
					cell = BuildRowDataElement(5, FormatValue(ControlContext.Fml1out(stageindex).value("CurrentUnits")), "")
					headerRow.AppendChild(cell)
					cell = BuildRowDataElement(6, FormatValue(ControlContext.Fml2out(stageindex).value("CurrentUnits")), "")
					headerRow.AppendChild(cell)
					cell = BuildRowDataElement(7, FormatValue(ControlContext.Fmvout(stageindex).value("CurrentUnits")), "")
					headerRow.AppendChild(cell)
				End If
			End If
		Next

		'Reset Col Widths
		SetWidth(table)
	End Sub

	''' <summary>
	''' Fills the Reactions tab with the composition-table builder, using the "rate" and "lf" keys
	''' with the given flags.
	''' </summary>
	Private Sub PopulateReactionTab(ByRef tab As XmlNode)
		BuildCompositionTable(tab, "Reaction Composition", "rate", "lf", False, True)
	End Sub

End Class
