Option Strict Off
Option Explicit On

Imports System.Xml

Partial Friend Class Reporter
		
	''' <summary>
	''' Fills the pot main results tab with scalar results, then one table of holdups and
	''' compositions per component. Every row of that table has a label, a units cell and one value
	''' per phase column.
	''' </summary>
	Private Sub PopulatePotResultsMainTab(ByRef tab As Xml.XmlNode)
		
		Dim vapfraction As String
		Dim d As Object = ControlContext.Pot
		Dim r As Object

		Dim obj As XmlNode
		
		' Despite its name, this holds the valid-phases setting text, not a numeric vapor
		' fraction.
		vapfraction = CStr(ControlContext.validphases.value)
		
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
		If vapfraction <> "Liquid-Only" And vapfraction <> "Vapor-Only" And vapfraction <> "Solid-Liquid" Then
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
		
		Dim tottakens As New ArrayList
		Dim validphases As New ArrayList
		Dim parambs As New ArrayList
		Dim contents As New ArrayList
		Dim components As ArrayList
		Dim cpphases As New ArrayList
		Dim suffixext As String
		Dim suffixes As New ArrayList
		Dim suffixss, fullnamess As String
		Dim basis As String = CStr(ControlContext.ResultsBasis.value)
		
		' Any basis other than "Mole" is treated as mass.
		If basis = "Mole" Then
			suffixext = "M"
		Else
			suffixext = "Mm"
		End If

		'------ first do the holdups table
		
		suffixes.Add("Pot." & suffixext)
		tottakens.Add("Total")
		
		suffixes.Add("Pot." & suffixext & "l")
		tottakens.Add("Pot Liquid")
		' Vapor-Only still gets a vapor column, because only Liquid-Only and Solid-Liquid are
		' excluded here.
		If vapfraction <> "Liquid-Only" And vapfraction <> "Solid-Liquid" Then
			suffixes.Add("Pot." & suffixext & "v")
			tottakens.Add("Pot Vapor")
		End If
		
		' Units come only from the first path, so all phase columns share one units cell. With
		' vapor present, the row is "Total", units and three values: five cells, matching the
		' header's two fixed cells plus three phase names.
		k = 1
		parambs.Add("Total")
		For Each suffixss In suffixes
			r = ControlContext.resolve(suffixss)
			If k = 1 Then
				parambs.Add(r.units("CurrentUnits"))
			End If
			parambs.Add(FormatValue(r.value("CurrentUnits")))
			k = k + 1
		Next suffixss
		' The list is emptied so it can be reused for the component paths. tottakens keeps the
		' phase column names, which also serve the component rows.
		suffixes.Clear()
		
		'------ populate concentrations
		
		suffixes.Add("Pot." & suffixext & "c")
		suffixes.Add("Pot." & suffixext & "lc")
		If vapfraction <> "Liquid-Only" And vapfraction <> "Solid-Liquid" Then
			suffixes.Add("Pot." & suffixext & "vc")
		End If
		
		For Each compname In names
			components = New ArrayList
			contents.Add(components)
			components.Add(compname)
			k = 1
			For Each suffixss In suffixes
				' Builds an indexed path such as Pot.Mc("<component>"), with the component name in
				' literal double quotes.
				fullnamess = suffixss & "(""" & compname & """)"
				r = ControlContext.resolve(fullnamess)
				If k = 1 Then
					components.Add(r.units("CurrentUnits"))
				End If
				components.Add(FormatValue(r.value("CurrentUnits")))
				k = k + 1
			Next suffixss
		Next compname
		
		'------ populate compositions
		
		If basis = "Mole" Then
			' Composition paths are z, x, y for the mole basis and zm, xm, ym for the mass basis.
			suffixext = ""
		Else
			suffixext = "m"
		End If
		
		suffixes.Clear()
		
		suffixes.Add("Pot.z" & suffixext)
		suffixes.Add("Pot.x" & suffixext)
		If vapfraction <> "Liquid-Only" And vapfraction <> "Solid-Liquid" Then
			suffixes.Add("Pot.y" & suffixext)
		End If
		
		For Each compname In names
			components = New ArrayList
			cpphases.Add(components)
			components.Add(compname)
			k = 1
			For Each suffixss In suffixes
				fullnamess = suffixss & "(""" & compname & """)"
				r = ControlContext.resolve(fullnamess)
				If k = 1 Then
					components.Add(r.units("CurrentUnits"))
				End If
				components.Add(FormatValue(r.value("CurrentUnits")))
				k = k + 1
			Next suffixss
		Next compname
		
		Dim tabb As XmlNode
		
		'------ put up the table
		
		tabb = BuildTable("Column")
		tab.AppendChild(tabb)

		'------ populate the header
		rowele = BuildTableHeaderRow()
		tabb.AppendChild(rowele)
		
		obj = BuildRowDataElement(1, "", "HeaderCol")
		rowele.AppendChild(obj)
		obj = BuildRowDataElement(2, "Units", "Units")
		rowele.AppendChild(obj)
		
		' Phase columns start at 3, after the label and units columns.
		k = 3
		For Each colname In tottakens
			obj = BuildRowDataElement(k, colname, "")
			rowele.AppendChild(obj)
			k = k + 1
		Next colname

		'------ populate total row
		rowele = xDoc.CreateElement("Row")
		tabb.AppendChild(rowele)
		k = 1
		For Each str In parambs
			obj = BuildRowDataElement(k, str, "")
			rowele.AppendChild(obj)
			k = k + 1
		Next str
		
		'------ add a header
		rowele = xDoc.CreateElement("Row")
		tabb.AppendChild(rowele)
		obj = BuildRowDataElement(1, "Holdups", "")
		rowele.AppendChild(obj)
		obj = BuildRowDataElement(2, "", "")
		rowele.AppendChild(obj)
		k = 3
		' Section header rows are padded with one blank cell per phase column so every row has the
		' same cell count.
		For Each str In tottakens
			obj = BuildRowDataElement(k, "", "")
			rowele.AppendChild(obj)
			k = k + 1
		Next str
		
		'------ populate holdups
		For Each components In contents
			rowele = xDoc.CreateElement("Row")
			tabb.AppendChild(rowele)
			k = 1
			For Each str In components
				obj = BuildRowDataElement(k, str, "")
				rowele.AppendChild(obj)
				k = k + 1
			Next str
		Next components
		
		'----- add a composition header
		rowele = xDoc.CreateElement("Row")
		tabb.AppendChild(rowele)
		obj = BuildRowDataElement(1, "Composition", "")
		rowele.AppendChild(obj)
		obj = BuildRowDataElement(2, "", "")
		rowele.AppendChild(obj)
		k = 3
		For Each str In tottakens
			obj = BuildRowDataElement(k, "", "")
			rowele.AppendChild(obj)
			k = k + 1
		Next str
		
		'------ populate compositions
		For Each components In cpphases
			rowele = xDoc.CreateElement("Row")
			tabb.AppendChild(rowele)
			k = 1
			For Each str In components
				obj = BuildRowDataElement(k, str, "")
				rowele.AppendChild(obj)
				k = k + 1
			Next str
		Next components
		
		' Widths are set only after every row has been appended.
		SetWidth(tabb)

	End Sub
	
	''' <summary>
	''' Fills the holdup tab. The second-liquid rows appear only for phase settings containing
	''' Liquid-Liquid or Liquid-FreeWater.
	''' </summary>
	Private Sub PopulateHoldupTab(ByRef tab_Renamed As Xml.XmlNode)
		Dim vapfraction As String
        Dim results As Object
        Dim obj As XmlNode
        Dim pot As Object
		
		pot = ControlContext.Pot

		vapfraction = CStr(ControlContext.ValidPhases.value)

		'----- populate liquid level
		results = pot.Level
		obj = BuildDataElement("Liquid level", results, True)
		tab_Renamed.AppendChild(obj)
		If vapfraction.Contains("Liquid-Liquid") Or vapfraction.Contains("Liquid-FreeWater") Then
			results = pot.Level_L2
			' A second liquid level at or below 1e-5 is reported as a plain zero instead of the
			' resolved value.
			If results.value <= CDbl(1.0E-05) Then
				obj = BuildDataElement("Liquid level 2", CDbl(0), "")
			Else
				obj = BuildDataElement("Liquid level 2", results, True)
			End If
			tab_Renamed.AppendChild(obj)
		End If

        '------------------ Populating Table --------------------------------
        results = pot.M
		obj = BuildDataElement("Total molar holdup", results, True)
		tab_Renamed.AppendChild(obj)

		results = pot.Mm
		obj = BuildDataElement("Total mass holdup", results, True)
		tab_Renamed.AppendChild(obj)

		results = pot.Vl
		obj = BuildDataElement("Liquid volume", results, True)
		tab_Renamed.AppendChild(obj)
		
		'----------- populate the split factor for the first heavy liquid phase
        If vapfraction.Contains("Liquid-Liquid") Or vapfraction.Contains("Liquid-FreeWater") Then
			results = pot.beta
			obj = BuildDataElement("Liquid split fraction", results, False)
			tab_Renamed.AppendChild(obj)
		End If

		'----- populate vapor flows if necessary
		If ControlContext.Configuration.value <> "Pot" Then
            results = pot.Fv_out
			obj = BuildDataElement("Molar boilup rate", results, True)
			tab_Renamed.AppendChild(obj)

            results = pot.Fmv_out
			obj = BuildDataElement("Mass boilup rate", results, True)
			tab_Renamed.AppendChild(obj)

		End If
		
	End Sub

    ''' <summary>
    ''' Fills the heating tab with common heat-transfer results, then contact areas for the chosen
    ''' heating method.
    ''' </summary>
    Private Sub PopulateHeatingTab(ByRef tab_Renamed As XmlNode)
        Dim obj As XmlNode
        Dim pot As Object = ControlContext.Pot
        Dim results As Object

        '------ populate temperature
        results = pot.T
        obj = BuildDataElement("Temperature", results, True)
        tab_Renamed.AppendChild(obj)

        '------ populate heating duty
        results = pot.Q
        obj = BuildDataElement("Heating duty", results, True)
        tab_Renamed.AppendChild(obj)

        '----- populate duty for heat transfer with environment
        results = pot.QEnv
        obj = BuildDataElement("Duty for heat transfer with environment", results, True)
        tab_Renamed.AppendChild(obj)

        '------ populate Medium temperature
        results = pot.TMed
        obj = BuildDataElement("Heating medium temperature", results, True)
        tab_Renamed.AppendChild(obj)

        '------ populate heat transfer area
        results = pot.A
        obj = BuildDataElement("Heat transfer area", results, True)
        tab_Renamed.AppendChild(obj)

        '----- populate significant results according to the Heating method
        Select Case ControlContext.Pot.HeatingMethod.value.ToString
            Case "Jacket"
                results = pot.AJacketAct
                obj = BuildDataElement("Jacket liquid contact area", results, True)
                tab_Renamed.AppendChild(obj)

            Case "Coils"
                results = pot.ACoilAct
                obj = BuildDataElement("Coil liquid contact area", results, True)
                tab_Renamed.AppendChild(obj)

            Case "Jacket & Coils"
                results = pot.AJacketAct
                obj = BuildDataElement("Jacket liquid contact area", results, True)
                tab_Renamed.AppendChild(obj)
                results = pot.ACoilAct
                obj = BuildDataElement("Coil liquid contact area", results, True)
                tab_Renamed.AppendChild(obj)
        End Select
    End Sub
End Class
