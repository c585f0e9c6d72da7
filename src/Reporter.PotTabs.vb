' Builds the pot report tabs by reading results from ControlContext.Pot and from path lookups
' through ControlContext.resolve, then appending XML elements to the tab node the caller passes
' in. The main results tab appends scalar elements first. It then gathers totals, per-component
' holdups and per-component compositions into lists of string cells, and writes them as one table
' in this order: header, totals row, a "Holdups" label row, holdup rows, a "Composition" label row
' and composition rows. The holdup and heating tabs append only scalar elements, and some of them
' depend on the phase setting, the configuration or the heating method. Option Strict Off lets the
' untyped Object results be read through late binding at run time.
Option Strict Off
Option Explicit On

Imports System.Xml

Partial Friend Class Reporter
		
	Private Sub PopulatePotResultsMainTab(ByRef tab As Xml.XmlNode)
		
		Dim phases As String
		Dim d As Object = ControlContext.Pot
		Dim r As Object

		Dim obj As XmlNode
		
		' The phase setting string decides whether vapor-related results and columns appear
		' anywhere in this method.
		phases = CStr(ControlContext.validphases.value)
		
		'----- populate duty
		r = d.QNet
		obj = BuildDataElement("Duty", r, True)
		tab.AppendChild(obj)
		
		'------ populate temperature
		r = d.T
		obj = BuildDataElement("Temperature", r, True)
		tab.AppendChild(obj)
		
		'------ populate pressure
		r = d.P
		obj = BuildDataElement("Pressure", r, True)
		tab.AppendChild(obj)
		
		'------ populate vapor fraction
		If phases <> "Liquid-Only" And phases <> "Vapor-Only" And phases <> "Solid-Liquid" Then
			' Vapor fraction is skipped for Liquid-Only, Vapor-Only and Solid-Liquid.
			r = d.vf
			obj = BuildDataElement("Vapor fraction", r, True)
			tab.AppendChild(obj)
		End If
		
		'------ populate Molar holdup
		r = d.M
		obj = BuildDataElement("Total molar holdup", r, True)
		tab.AppendChild(obj)
		
		'------ populate Mass holdup
		r = d.Mm
		obj = BuildDataElement("Total mass holdup", r, True)
		tab.AppendChild(obj)
		
		'------ populate Volume
		r = d.Vl
		obj = BuildDataElement("Liquid volume", r, True)
		tab.AppendChild(obj)
		
		'------ populate the species holdups table and the liquid and vapor compositions table
		Dim names As Object = ControlContext.ComponentList.components
		
		Dim compname, str As String
		Dim rowele As XmlNode
		Dim k As Integer
		Dim colname As String
		
		Dim columnNames As New ArrayList
		Dim totalRow As New ArrayList
		Dim holdupRows As New ArrayList
		Dim components As ArrayList
		Dim compositionRows As New ArrayList
		Dim suffixext As String
		Dim paths As New ArrayList
		Dim path, compPath As String
		' The results basis picks the path suffix. For Mole the holdup paths become Pot.M, Pot.Ml
		' and Pot.Mv. For any other basis they become Pot.Mm, Pot.Mml and Pot.Mmv.
		Dim basis As String = CStr(ControlContext.ResultsBasis.value)
		
		If basis = "Mole" Then
			suffixext = "M"
		Else
			suffixext = "Mm"
		End If

		'------ first do the holdups table
		
		paths.Add("Pot." & suffixext)
		columnNames.Add("Total")
		
		paths.Add("Pot." & suffixext & "l")
		columnNames.Add("Pot Liquid")
		' The vapor column is dropped for Liquid-Only and Solid-Liquid, but not for Vapor-Only.
		' The component path lists further down use this same test, so every row has the same
		' number of value cells as there are column names.
		If phases <> "Liquid-Only" And phases <> "Solid-Liquid" Then
			paths.Add("Pot." & suffixext & "v")
			columnNames.Add("Pot Vapor")
		End If
		
		' Only the first path supplies the units cell, so each row is laid out as label, units,
		' then one value per path. For example, Liquid-Only on a mole basis gives Total, units of
		' Pot.M, value of Pot.M, value of Pot.Ml. The units of the other columns are not shown.
		k = 1
		totalRow.Add("Total")
		For Each path In paths
			r = ControlContext.resolve(path)
			If k = 1 Then
				totalRow.Add(r.units("CurrentUnits"))
			End If
			totalRow.Add(FormatValue(r.value("CurrentUnits")))
			k = k + 1
		Next path
		' The list is emptied so it can be reused for the component paths. columnNames keeps the
		' phase column names, which also serve the component rows.
		paths.Clear()
		
		'------ populate concentrations
		
		paths.Add("Pot." & suffixext & "c")
		paths.Add("Pot." & suffixext & "lc")
		If phases <> "Liquid-Only" And phases <> "Solid-Liquid" Then
			paths.Add("Pot." & suffixext & "vc")
		End If
		
		For Each compname In names
			components = New ArrayList
			holdupRows.Add(components)
			components.Add(compname)
			k = 1
			For Each path In paths
				' The component name is quoted inside parentheses, so a component A turns the path
				' Pot.Mc into Pot.Mc("A").
				compPath = path & "(""" & compname & """)"
				r = ControlContext.resolve(compPath)
				If k = 1 Then
					components.Add(r.units("CurrentUnits"))
				End If
				components.Add(FormatValue(r.value("CurrentUnits")))
				k = k + 1
			Next path
		Next compname
		
		'------ populate compositions
		
		If basis = "Mole" Then
			' Compositions use their own suffix: none for Mole (Pot.z, Pot.x, Pot.y) and "m"
			' otherwise (Pot.zm, Pot.xm, Pot.ym). They still sit under the Total, Pot Liquid and
			' Pot Vapor headings.
			suffixext = ""
		Else
			suffixext = "m"
		End If
		
		paths.Clear()
		
		paths.Add("Pot.z" & suffixext)
		paths.Add("Pot.x" & suffixext)
		If phases <> "Liquid-Only" And phases <> "Solid-Liquid" Then
			paths.Add("Pot.y" & suffixext)
		End If
		
		For Each compname In names
			components = New ArrayList
			compositionRows.Add(components)
			components.Add(compname)
			k = 1
			For Each path In paths
				compPath = path & "(""" & compname & """)"
				r = ControlContext.resolve(compPath)
				If k = 1 Then
					components.Add(r.units("CurrentUnits"))
				End If
				components.Add(FormatValue(r.value("CurrentUnits")))
				k = k + 1
			Next path
		Next compname
		
		Dim table As XmlNode
		
		'------ put up the table
		
		table = BuildTable("Column")
		tab.AppendChild(table)

		'------ populate the header
		rowele = BuildTableHeaderRow()
		table.AppendChild(rowele)
		
		' The header follows the row layout: a blank label cell in column 1, Units in column 2,
		' then the column names from column 3 on.
		obj = BuildRowDataElement(1, "", "HeaderCol")
		rowele.AppendChild(obj)
		obj = BuildRowDataElement(2, "Units", "Units")
		rowele.AppendChild(obj)
		
		k = 3
		For Each colname In columnNames
			obj = BuildRowDataElement(k, colname, "")
			rowele.AppendChild(obj)
			k = k + 1
		Next colname

		'------ populate total row
		rowele = xDoc.CreateElement("Row")
		table.AppendChild(rowele)
		k = 1
		For Each str In totalRow
			obj = BuildRowDataElement(k, str, "")
			rowele.AppendChild(obj)
			k = k + 1
		Next str
		
		'------ add a header
		rowele = xDoc.CreateElement("Row")
		table.AppendChild(rowele)
		' Label rows are padded with empty cells up to the header width, so the table stays
		' rectangular.
		obj = BuildRowDataElement(1, "Holdups", "")
		rowele.AppendChild(obj)
		obj = BuildRowDataElement(2, "", "")
		rowele.AppendChild(obj)
		k = 3
		For Each str In columnNames
			obj = BuildRowDataElement(k, "", "")
			rowele.AppendChild(obj)
			k = k + 1
		Next str
		
		'------ populate holdups
		For Each components In holdupRows
			rowele = xDoc.CreateElement("Row")
			table.AppendChild(rowele)
			k = 1
			For Each str In components
				obj = BuildRowDataElement(k, str, "")
				rowele.AppendChild(obj)
				k = k + 1
			Next str
		Next components
		
		'----- add a composition header
		rowele = xDoc.CreateElement("Row")
		table.AppendChild(rowele)
		obj = BuildRowDataElement(1, "Composition", "")
		rowele.AppendChild(obj)
		obj = BuildRowDataElement(2, "", "")
		rowele.AppendChild(obj)
		k = 3
		For Each str In columnNames
			obj = BuildRowDataElement(k, "", "")
			rowele.AppendChild(obj)
			k = k + 1
		Next str
		
		'------ populate compositions
		For Each components In compositionRows
			rowele = xDoc.CreateElement("Row")
			table.AppendChild(rowele)
			k = 1
			For Each str In components
				obj = BuildRowDataElement(k, str, "")
				rowele.AppendChild(obj)
				k = k + 1
			Next str
		Next components
		
		' Width is set only after every row has been appended.
		SetWidth(table)

	End Sub
	
	''' <summary>
	''' Appends level, holdup and volume results, plus extra liquid-phase results for two-liquid
	''' phase settings and boilup rates for configurations other than Pot.
	''' </summary>
	Private Sub PopulateHoldupTab(ByRef tab As Xml.XmlNode)
		Dim phases As String
        Dim results As Object
        Dim obj As XmlNode
        Dim pot As Object
		
		pot = ControlContext.Pot

		phases = CStr(ControlContext.ValidPhases.value)

		'----- populate liquid level
		results = pot.Level
		obj = BuildDataElement("Liquid level", results, True)
		tab.AppendChild(obj)
		' The phase check matches substrings, so any phase setting that contains Liquid-Liquid or
		' Liquid-FreeWater qualifies.
		If phases.Contains("Liquid-Liquid") Or phases.Contains("Liquid-FreeWater") Then
			results = pot.Level_L2
			' A second-liquid level at or below 1.0E-05 is written as the plain value 0.0 with an
			' empty third argument instead of the result object. For example, 3.0E-06 appears as
			' 0.
			If results.value <= 1.0E-05 Then
				obj = BuildDataElement("Liquid level 2", 0.0, "")
			Else
				obj = BuildDataElement("Liquid level 2", results, True)
			End If
			tab.AppendChild(obj)
		End If

        '------------------ Populating Table --------------------------------
        results = pot.M
		obj = BuildDataElement("Total molar holdup", results, True)
		tab.AppendChild(obj)

		results = pot.Mm
		obj = BuildDataElement("Total mass holdup", results, True)
		tab.AppendChild(obj)

		results = pot.Vl
		obj = BuildDataElement("Liquid volume", results, True)
		tab.AppendChild(obj)
		
		'----------- populate the split factor for the first heavy liquid phase
        If phases.Contains("Liquid-Liquid") Or phases.Contains("Liquid-FreeWater") Then
			' The split fraction is the only element on this tab that passes False as the third
			' argument.
			results = pot.beta
			obj = BuildDataElement("Liquid split fraction", results, False)
			tab.AppendChild(obj)
		End If

		'----- populate vapor flows if necessary
		If ControlContext.Configuration.value <> "Pot" Then
            ' Boilup rates appear only when the configuration value is something other than "Pot".
            results = pot.Fv_out
			obj = BuildDataElement("Molar boilup rate", results, True)
			tab.AppendChild(obj)

            results = pot.Fmv_out
			obj = BuildDataElement("Mass boilup rate", results, True)
			tab.AppendChild(obj)

		End If
		
	End Sub

    ''' <summary>
    ''' Appends temperature, duty, medium temperature and area results, then the liquid contact
    ''' areas that match the pot's heating method.
    ''' </summary>
    Private Sub PopulateHeatingTab(ByRef tab As XmlNode)
        Dim obj As XmlNode
        Dim pot As Object = ControlContext.Pot
        Dim results As Object

        '------ populate temperature
        results = pot.T
        obj = BuildDataElement("Temperature", results, True)
        tab.AppendChild(obj)

        '------ populate heating duty
        results = pot.Q
        obj = BuildDataElement("Heating duty", results, True)
        tab.AppendChild(obj)

        '----- populate duty for heat transfer with environment
        results = pot.QEnv
        obj = BuildDataElement("Duty for heat transfer with environment", results, True)
        tab.AppendChild(obj)

        '------ populate Medium temperature
        results = pot.TMed
        obj = BuildDataElement("Heating medium temperature", results, True)
        tab.AppendChild(obj)

        '------ populate heat transfer area
        results = pot.A
        obj = BuildDataElement("Heat transfer area", results, True)
        tab.AppendChild(obj)

        '----- populate significant results according to the Heating method
        Select Case ControlContext.Pot.HeatingMethod.value.ToString
            Case "Jacket"
                results = pot.AJacketAct
                obj = BuildDataElement("Jacket liquid contact area", results, True)
                tab.AppendChild(obj)

            Case "Coils"
                results = pot.ACoilAct
                obj = BuildDataElement("Coil liquid contact area", results, True)
                tab.AppendChild(obj)

            Case "Jacket & Coils"
                results = pot.AJacketAct
                obj = BuildDataElement("Jacket liquid contact area", results, True)
                tab.AppendChild(obj)
                results = pot.ACoilAct
                obj = BuildDataElement("Coil liquid contact area", results, True)
                tab.AppendChild(obj)
        End Select
    End Sub
End Class
