Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports System.Xml

Partial Friend Class Reporter

#Region " Reporter Methods "

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	'METHODS
	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

	Private Sub PopulateCompositionTab(ByRef tab As XmlNode)

		'' get result display basis ("Mole", "Mass" or "Volume")

		Dim strBasis As String = ControlContext.ResultsBasis.value

		'' get KVAL Mode

		Dim strKValMode As String = ControlContext.ValidPhases.value

		'' add basis to report: line #1  ("Basis" "*")

		Dim nodeData As XmlNode = BuildDataElement("Basis", ControlContext.ResultsBasis, False)
		tab.AppendChild(nodeData)

		'' pressure holdups requested?

		Dim bPHS As String = ControlContext.PressureHoldups.value
		Dim bPHFlag As Boolean = False
		If bPHS = "Calculated" Then
			bPHFlag = True
		End If

		' Any basis other than "Mole", including "Volume", uses the xm/ym routes.
		If strBasis = "Mole" Then

			'' result display basis: mole 

			If strKValMode = "Vapor-Liquid" Then

				BuildCompositionTable(tab, "Liquid Composition", "x", "lf", bPHFlag)

			Else

				' Any mode other than "Vapor-Liquid" writes total, liquid 1 and liquid 2 tables.
				BuildCompositionTable(tab, "Total Liquid Composition", "x", "lf", bPHFlag)
				BuildCompositionTable(tab, "Liquid 1 Composition", "x1", "lf1", bPHFlag)
				BuildCompositionTable(tab, "Liquid 2 Composition", "x2", "lf2", bPHFlag)

			End If

			' The vapor table always follows the liquid tables.
			BuildCompositionTable(tab, "Vapor Composition", "y", "vf", bPHFlag)

		Else

			'' result display basis: weight or volume

			If strKValMode = "Vapor-Liquid" Then

				BuildCompositionTable(tab, "Liquid Composition", "xm", "lf", bPHFlag)

			Else

				BuildCompositionTable(tab, "Total Liquid Composition", "xm", "lf", bPHFlag)
				BuildCompositionTable(tab, "Liquid 1 Composition", "xm1", "lf1", bPHFlag)
				BuildCompositionTable(tab, "Liquid 2 Composition", "xm2", "lf2", bPHFlag)

			End If

			BuildCompositionTable(tab, "Vapor Composition", "ym", "vf", bPHFlag)

		End If

	End Sub
	Private Sub BuildCompositionTable_old(ByRef tab As XmlNode, ByVal title As String, ByVal route As String, ByVal frac As String, ByVal bPHFlag As Boolean, Optional ByVal bUnits As Boolean = False)

		Dim nRow As XmlNode
		Dim nHdr As XmlNode

		Dim nComps As Integer
		Dim comp As String

		Dim nStage As Integer = 1
		Dim nStages As Integer
		Dim sValue As String

		Dim route0 As String
		Dim route1 As String

		Dim basis As String
		Dim units As String

		Dim bRefluxDrum As Boolean = Regex.IsMatch(ControlContext.RefluxDrum.value, "Yes")

		nStages = ControlContext.NStageAct.value

		basis = ControlContext.ResultsBasis.value

		''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
		' COMPONENTS: number and list
		''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

		Dim compnts = ControlContext.ComponentList.components

		'' condenser 1 and 2 types

		Dim strCondenserType1 As String = ControlContext.Condenser.condensertype.value
		' The second condenser type defaults to the first one's type and is replaced only in the
		' sequence case.
		Dim strCondenserType2 As String = ControlContext.Condenser.condensertype.value

		''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
		' for the sequence option, are there 1 or 2 condensers?
		' default case is that there is a 1st and and 2nd condensers

		Dim bSequence As Boolean = False

		' Regex.IsMatch tests for a substring, so any type text containing "2nd condenser" turns
		' on the sequence rows.
		If Regex.IsMatch(strCondenserType1, "2nd condenser") Then

			'' with sequence option, are there 1 (only) or 2 condensers?

			strCondenserType2 = ControlContext.Condenser2(1).condensertype.value
			bSequence = True

		End If

		''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
		' Generate Table
		''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

		' build the table, needs only its title

		Dim nTable = BuildTable(title)

		' build header row

		Dim nComponent As String

		' add it the row to the table

		tab.AppendChild(nTable)

		' row assembled for the stage column and each component column

		nRow = BuildTableHeaderRow()
		nTable.AppendChild(nRow)

		' place the 'Stage' label into the first column of the heading row

		nHdr = BuildRowDataElement(1, "Stage", "HeaderCol")
		nRow.AppendChild(nHdr)

		' Column 1 holds the stage label, so component columns start at 2.
		nComps = 2
		For Each nComponent In compnts

			' place the component label into the next column of the heading row

			nHdr = BuildRowDataElement(nComps, nComponent, nComponent)
			nRow.AppendChild(nHdr)

			nComps = nComps + 1
		Next

		'' if bUnits = true, then we add another row for the units

		If bUnits = True Then

			nRow = xDoc.CreateElement("Row")
			nTable.AppendChild(nRow)

			' place an empty cell in the first column

			nHdr = BuildRowDataElement(1, "", "")
			nRow.AppendChild(nHdr)

			nComps = 2
			For Each nComponent In compnts

				comp = nComponent

				' Units for each component column come from its stage 1 entry.
				route0 = route & "(" & 1 & "," & """" & comp & """" & ")"
				units = CStr(ControlContext.resolve(route0).units("CurrentUnits"))

				nHdr = BuildRowDataElement(nComps, units, "")
				nRow.AppendChild(nHdr)

				nComps = nComps + 1
			Next

		End If

		''''''''''''''''''''''''''''''''''''''''''''''''''
		' STAGES: 
		''''''''''''''''''''''''''''''''''''''''''''''''''

		' if there is a reflux drum, start the rows with it

		If bRefluxDrum Then
			nStage = nStage - 1
		End If

		If bSequence = True Then
			nStage = nStage - 1
		End If

		Dim nStageCount As Integer
		Dim nstagerow As Integer
		' Rows start at stage 1, one stage earlier with a reflux drum, and one more earlier in the
		' sequence case. With both, rows run from -1 to nStages.
		For nStageCount = nStage To nStages

			' add a row for each stage

			nRow = xDoc.CreateElement("Row")
			nTable.AppendChild(nRow)

			' determine the row label: either stage number or condenser1 or condenser2

			nstagerow = nStageCount

			Select Case nStageCount

				Case Is = -1
					nHdr = BuildRowDataElement(1, "Drum", "")
					nRow.AppendChild(nHdr)
					' The drum row label sits at -1, but its values are read from index 0. This
					' frees index -1 for the second condenser.
					nstagerow = 0

				Case Is = 0

					If bSequence = True Then

						nHdr = BuildRowDataElement(1, "Condenser 2", "")
						nRow.AppendChild(nHdr)
						' In the sequence case, index -1 holds the second condenser's data.
						nstagerow = -1

					Else

						nHdr = BuildRowDataElement(1, "Drum", "")
						nRow.AppendChild(nHdr)

					End If

				' Select Case takes the first matching case, so if nStages is 1 the row is labeled
				' "Condenser", not "Pot".
				Case Is = 1

					nHdr = BuildRowDataElement(1, "Condenser", "")
					nRow.AppendChild(nHdr)

				Case Is = nStages

					nHdr = BuildRowDataElement(1, "Pot", "")
					nRow.AppendChild(nHdr)

				Case Else

					nHdr = BuildRowDataElement(1, nStageCount.ToString, "")
					nRow.AppendChild(nHdr)

			End Select

			'' for each of the stages, fill in the value in that row

			nComps = 2
			For Each nComponent In compnts

				comp = nComponent

				' we have a compositions table

				If Regex.IsMatch(title, "Vapor") Then

					'' are we on the drum or a condenser or a hold up?

					route1 = frac & "(" & nstagerow.ToString & ")"
					' Vapor cells are blank for a condenser row when that condenser is subcooled
					' or its vapor fraction is below 1e-9. And/Or do not short-circuit here, so
					' route1 is resolved on every vapor row.
					If (nstagerow = -1) And ((strCondenserType2 = "Subcooled") Or (ControlContext.resolve(route1).value < 0.000000001)) Then
						sValue = ""
					ElseIf (nstagerow = 1) And (strCondenserType1 = "Subcooled" Or ControlContext.resolve(route1).value < 0.000000001) Then
						sValue = ""
					Else
						' A route such as x with stage 3 and component A resolves as x(3,"A").
						route0 = route & "(" & nstagerow.ToString & "," & """" & comp & """" & ")"
						If bUnits = True Then
							sValue = FormatValue(ControlContext.resolve(route0).value("CurrentUnits"))
						Else
							sValue = FormatValue(ControlContext.resolve(route0).value)
						End If
					End If

				Else

					route0 = route & "(" & nstagerow.ToString & "," & """" & comp & """" & ")"
					route1 = frac & "(" & nstagerow.ToString & ")"

					Dim noVapor As Boolean
					'' in case there are multi holups, display what vapor concentration is
					If bUnits = False Then
						' A liquid cell is blank when its phase fraction at that stage is below
						' 1e-9. With units requested, the cell is never blanked.
						noVapor = ControlContext.resolve(route1).value < 0.000000001
					Else
						noVapor = False
					End If
					If (noVapor = True) Then
						sValue = ""
					Else
						' get the liquid phase concentrations
						If bUnits = True Then
							sValue = FormatValue(ControlContext.resolve(route0).value("CurrentUnits"))
						Else
							sValue = FormatValue(ControlContext.resolve(route0).value)
						End If
					End If
				End If

				' deposit the value in the table

				nHdr = BuildRowDataElement(nComps, sValue, "")
				nRow.AppendChild(nHdr)

				' increment the column count to the row where we will deposit the next value

				nComps = nComps + 1

			Next

		Next

		' set the width of each table column

		SetWidth(nTable)

	End Sub
	Private Sub BuildCompositionTable(ByRef tab As XmlNode, ByVal title As String, ByVal route As String, ByVal frac As String, ByVal bPHFlag As Boolean, Optional ByVal bUnits As Boolean = False)

		'' Support compostion tables with a lot of components in segments

		Dim nComps As Integer = ControlContext.ComponentList.components.count
		Dim nCol As Integer
		Dim nSegment As Integer = 7

		' Column segments of seven components each start at zero-based index nCol. For example, 16
		' components give tables starting at 0, 7 and 14, with 7, 7 and 2 component columns. With
		' no components, no table is written.
		For nCol = 0 To nComps - 1 Step nSegment

			'' build a column segment

			BuildCompositionTableShort(tab, title, route, frac, bPHFlag, nSegment, nCol, bUnits)

		Next


	End Sub

#End Region

End Class
