' Turns values read from ControlContext into XML report content: two per-stage tables (holdups and
' physical properties) added to a caller's tab node, and a condenser results form with Main,
' Cooling and Composition tabs. Each table method makes two passes over the stage range. The first
' pass reads every stage's values into lists and takes the units from the first stage only. The
' second writes a header row, a units row and one Row per stage, reading the lists back by
' zero-based position, so both passes must use the same range. Nodes come from the shared xDoc and
' the Build* helpers.
Partial Friend Class Reporter

    ''' <summary>
    ''' Appends a Basis element and a Holdup table to tab. Values come from Ml, Ml1, Ml2 and Mv when
    ''' the results basis is "Mole", and from Mml, Mml1, Mml2 and Mmv otherwise. Liquid 1 and liquid
    ''' 2 columns appear only when the valid phases are not "Vapor-Liquid", and the vapor column
    ''' only when pressure holdups are "Calculated".
    ''' </summary>
    Private Sub PopulateHoldupResultsTab(ByRef tab As Xml.XmlNode)

        Dim basis As String = Me.ControlContext.ResultsBasis.value
        Dim validPhases As String = Me.ControlContext.ValidPhases.value
        Dim pressure As String = Me.ControlContext.PressureHoldups.value

        ' Regex.IsMatch does a substring search here, so any value containing "Yes" (or "2nd
        ' condenser" below) counts as a match, not only an exact one.
        Dim refluxDrum As Boolean = Text.RegularExpressions.Regex.IsMatch(Me.ControlContext.RefluxDrum.value, "Yes")
        Dim secondCondenser As Boolean = Text.RegularExpressions.Regex.IsMatch(Me.ControlContext.Condenser.condensertype.value, "2nd condenser")

        Dim nStage As Integer = Me.ControlContext.NStageAct.value

        Dim i As Integer
        Dim startStage As Integer = 1

        Dim stage As Xml.XmlNode

        Dim stageNumber, j, k As Integer

        Dim kj As Object
        Dim unitsName As String

        ' Despite its name, this list collects the units of every column in column order: liquid,
        ' then liquid 1 and liquid 2, then vapor.
        Dim LiquidUnitsList As New ArrayList
        Dim LiquidValueList As New ArrayList
        Dim Liquid1ValueList As New ArrayList
        Dim Liquid2ValueList As New ArrayList
        Dim VaporValueList As New ArrayList

        Dim tableNode As Xml.XmlNode

        Dim element As Xml.XmlNode
        element = BuildDataElement("Basis", Me.ControlContext.ResultsBasis, False)
        tab.AppendChild(element)

        ' Each optional vessel adds one row before stage 1: with both present the range starts at
        ' -1, with one of them at 0, and with neither at 1.
        If refluxDrum Then startStage = startStage - 1
        If secondCondenser Then startStage = startStage - 1

        For i = startStage To nStage

            ' The drum's values sit at index 0 and the second condenser's at -1, but the rows show
            ' the drum first. So i = -1 reads index 0, and i = 0 reads index -1 when a second
            ' condenser exists. With only a drum, i = 0 reads index 0 unchanged.
            j = i

            Select Case i

                Case -1

                    j = 0

                Case 0

                    If secondCondenser Then
                        j = -1
                    End If

            End Select

            If basis = "Mole" Then

                kj = Me.ControlContext.Ml(j)

                ' Units are recorded only on the first pass, so the units list holds one entry per
                ' column, in the same order the header columns are written below.
                If i = startStage Then LiquidUnitsList.Add(kj.units("CurrentUnits"))
                LiquidValueList.Add(FormatValue(kj.value("CurrentUnits")))

            Else

                kj = Me.ControlContext.Mml(j)

                If i = startStage Then LiquidUnitsList.Add(kj.units("CurrentUnits"))
                LiquidValueList.Add(FormatValue(kj.value("CurrentUnits")))

            End If

            If Not validPhases = "Vapor-Liquid" Then

                If basis = "Mole" Then

                    kj = Me.ControlContext.Ml1(j)

                    If i = startStage Then LiquidUnitsList.Add(kj.units("CurrentUnits"))
                    Liquid1ValueList.Add(FormatValue(kj.value("CurrentUnits")))

                    kj = Me.ControlContext.Ml2(j)

                    If i = startStage Then LiquidUnitsList.Add(kj.units("CurrentUnits"))
                    Liquid2ValueList.Add(FormatValue(kj.value("CurrentUnits")))

                Else

                    kj = Me.ControlContext.Mml1(j)

                    If i = startStage Then LiquidUnitsList.Add(kj.units("CurrentUnits"))
                    Liquid1ValueList.Add(FormatValue(kj.value("CurrentUnits")))

                    kj = Me.ControlContext.Mml2(j)

                    If i = startStage Then LiquidUnitsList.Add(kj.units("CurrentUnits"))
                    Liquid2ValueList.Add(FormatValue(kj.value("CurrentUnits")))

                End If

            End If

            If pressure = "Calculated" Then

                If basis = "Mole" Then

                    kj = Me.ControlContext.Mv(j)

                    If i = startStage Then LiquidUnitsList.Add(kj.units("CurrentUnits"))
                    VaporValueList.Add(FormatValue(kj.value("CurrentUnits")))

                Else

                    kj = Me.ControlContext.Mmv(j)

                    If i = startStage Then LiquidUnitsList.Add(kj.units("CurrentUnits"))
                    VaporValueList.Add(FormatValue(kj.value("CurrentUnits")))

                End If

            End If

        Next

        tableNode = BuildTable("Holdup")
        tab.AppendChild(tableNode)

        stage = BuildTableHeaderRow()
        tableNode.AppendChild(stage)

        element = BuildRowDataElement(1, "Stage", "HeaderCol")
        stage.AppendChild(element)

        element = BuildRowDataElement(2, "Liquid", "Liquid")
        stage.AppendChild(element)

        ' k tracks the next free column, so the vapor column lands at 3 for vapor-liquid systems
        ' and at 5 when two liquid columns precede it.
        k = 3

        If Not validPhases = "Vapor-Liquid" Then

            element = BuildRowDataElement(3, "Liquid 1", "Liquid1")
            stage.AppendChild(element)

            element = BuildRowDataElement(4, "Liquid 2", "Liquid2")
            stage.AppendChild(element)

            k = 5

        End If

        ' VaporValueList is filled only when pressure holdups are "Calculated", so its count
        ' decides whether the vapor header is written.
        If VaporValueList.Count > 0 Then

            element = BuildRowDataElement(k, "Vapor", "Vapour")
            stage.AppendChild(element)

        End If

        ' The units row starts with an empty cell under the Stage column, then writes one cell per
        ' collected unit from column 2 onward.
        stage = xDoc.CreateElement("UnitsRow")
        tableNode.AppendChild(stage)

        element = BuildRowDataElement(1, "", "HeaderCol")
        stage.AppendChild(element)

        k = 2

        For Each unitsName In LiquidUnitsList

            element = BuildRowDataElement(k, unitsName, "")
            stage.AppendChild(element)
            k += 1

        Next

        For i = startStage To nStage

            stage = xDoc.CreateElement("Row")
            tableNode.AppendChild(stage)

            j = i

            ' Row labels follow stage position: -1 is the drum, and 0 is the second condenser if
            ' one exists and the drum otherwise. Stage 1 is the condenser, nStage is the pot, and
            ' other stages show their number. Case 1 is tested before Case nStage, so with nStage
            ' = 1 that row reads Condenser.
            Select Case i

                Case -1

                    element = BuildRowDataElement(1, "Drum", "")
                    j = 0

                Case 0
                    If secondCondenser Then

                        element = BuildRowDataElement(1, "Condenser 2", "")
                        j = -1

                    Else
                        element = BuildRowDataElement(1, "Drum", "")
                    End If

                Case 1

                    element = BuildRowDataElement(1, "Condenser", "")

                Case nStage

                    element = BuildRowDataElement(1, "Pot", "")

                Case Else

                    element = BuildRowDataElement(1, i.ToString, "")

            End Select

            stage.AppendChild(element)

            ' The list length shows where the range began: nStage entries means it started at 1,
            ' nStage + 1 means 0, and anything else means -1. Subtracting that start turns i into
            ' a zero-based position. For example, with a drum, a second condenser and nStage = 10,
            ' the list has 12 entries, so i = -1 reads position 0 and the pot at i = 10 reads
            ' position 11.
            stageNumber = i

            Select Case LiquidValueList.Count

                Case nStage
                    stageNumber = i - 1

                Case nStage + 1
                    stageNumber = i

                Case Else
                    stageNumber = i + 1

            End Select

            element = BuildRowDataElement(2, LiquidValueList(stageNumber), "")
            stage.AppendChild(element)

            ' Liquid 1 and liquid 2 lists are filled together, so checking one covers both; in
            ' that case the vapor cell moves from column 3 to column 5.
            If Liquid1ValueList.Count > 0 Then

                element = BuildRowDataElement(3, Liquid1ValueList(stageNumber), "")
                stage.AppendChild(element)

                element = BuildRowDataElement(4, Liquid2ValueList(stageNumber), "")
                stage.AppendChild(element)

                If VaporValueList.Count > 0 Then

                    element = BuildRowDataElement(5, VaporValueList(stageNumber), "")
                    stage.AppendChild(element)

                End If

            Else

                If VaporValueList.Count > 0 Then

                    element = BuildRowDataElement(3, VaporValueList(stageNumber), "")
                    stage.AppendChild(element)

                End If

            End If

        Next

        ' SetWidth runs only after every row is appended, so it sees the finished table.
        SetWidth(tableNode)

    End Sub

    ''' <summary>
    ''' Appends a Properties table with liquid and vapor density, liquid and vapor viscosity and
    ''' surface tension for every stage. It uses the same stage range, row labels and position
    ''' mapping as the holdup table, but writes no Basis element and always has all five value
    ''' columns.
    ''' </summary>
    Private Sub PopulatePropertiesTab(ByRef tab As Xml.XmlNode)

        Dim refluxDrum As Boolean = Text.RegularExpressions.Regex.IsMatch(Me.ControlContext.RefluxDrum.value, "Yes")
        Dim secondCondenser As Boolean = Text.RegularExpressions.Regex.IsMatch(Me.ControlContext.Condenser.condensertype.value, "2nd condenser")

        Dim nStage As Integer = Me.ControlContext.NStageAct.value

        Dim i As Integer
        Dim startStage As Integer = 1

        Dim stage As Xml.XmlNode

        Dim stageNumber, j, k As Integer

        Dim kj As Object
        Dim unitsName As String

        ' Filled on the first stage only, in the order rhoml, rhomv, viscl, viscv, surfl, which
        ' matches header columns 2 to 6.
        Dim propertiesUnitsList As New ArrayList
        Dim rhoLValueList As New ArrayList
        Dim rhoVValueList As New ArrayList
        Dim viscLValueList As New ArrayList
        Dim viscVValueList As New ArrayList
        Dim surfTValueList As New ArrayList

        Dim tableNode As Xml.XmlNode

        Dim element As Xml.XmlNode

        ' Same start as the holdup table: one row earlier for each of the reflux drum and the
        ' second condenser.
        If refluxDrum Then startStage = startStage - 1
        If secondCondenser Then startStage = startStage - 1

        For i = startStage To nStage

            ' The drum and the second condenser are read from the same swapped indexes as in the
            ' holdup table.
            j = i
            If i = -1 Then j = 0
            If i = 0 And secondCondenser Then j = -1

            kj = Me.ControlContext.rhoml(j)

            If i = startStage Then propertiesUnitsList.Add(kj.units("CurrentUnits"))
            rhoLValueList.Add(FormatValue(kj.value("CurrentUnits")))

            kj = Me.ControlContext.rhomv(j)

            If i = startStage Then propertiesUnitsList.Add(kj.units("CurrentUnits"))
            rhoVValueList.Add(FormatValue(kj.value("CurrentUnits")))

            kj = Me.ControlContext.viscl(j)

            If i = startStage Then propertiesUnitsList.Add(kj.units("CurrentUnits"))
            viscLValueList.Add(FormatValue(kj.value("CurrentUnits")))

            kj = Me.ControlContext.viscv(j)

            If i = startStage Then propertiesUnitsList.Add(kj.units("CurrentUnits"))
            viscVValueList.Add(FormatValue(kj.value("CurrentUnits")))

            kj = Me.ControlContext.surfl(j)

            If i = startStage Then propertiesUnitsList.Add(kj.units("CurrentUnits"))
            surfTValueList.Add(FormatValue(kj.value("CurrentUnits")))

        Next

        tableNode = BuildTable("Properties")
        tab.AppendChild(tableNode)

        stage = BuildTableHeaderRow()
        tableNode.AppendChild(stage)

        element = BuildRowDataElement(1, "Stage", "HeaderCol")
        stage.AppendChild(element)

        element = BuildRowDataElement(2, "Liquid Density", "RhoL")
        stage.AppendChild(element)

        element = BuildRowDataElement(3, "Vapor Density", "RhoV")
        stage.AppendChild(element)

        element = BuildRowDataElement(4, "Liquid Viscosity", "ViscL")
        stage.AppendChild(element)

        element = BuildRowDataElement(5, "Vapor Viscosity", "ViscV")
        stage.AppendChild(element)

        element = BuildRowDataElement(6, "Surface Tension", "SurfT")
        stage.AppendChild(element)

        stage = xDoc.CreateElement("UnitsRow")
        tableNode.AppendChild(stage)

        element = BuildRowDataElement(1, "", "HeaderCol")
        stage.AppendChild(element)

        k = 2

        For Each unitsName In propertiesUnitsList

            element = BuildRowDataElement(k, unitsName, "")
            stage.AppendChild(element)
            k += 1

        Next

        ' No index swap is needed here, because the first pass already stored the drum and
        ' second-condenser values in display order.
        For i = startStage To nStage

            stage = xDoc.CreateElement("Row")
            tableNode.AppendChild(stage)


            Select Case i

                Case -1

                    element = BuildRowDataElement(1, "Drum", "")

                Case 0
                    If secondCondenser Then

                        element = BuildRowDataElement(1, "Condenser 2", "")

                    Else
                        element = BuildRowDataElement(1, "Drum", "")
                    End If

                Case 1

                    element = BuildRowDataElement(1, "Condenser", "")

                Case nStage

                    element = BuildRowDataElement(1, "Pot", "")

                Case Else

                    element = BuildRowDataElement(1, i.ToString, "")

            End Select

            stage.AppendChild(element)

            stageNumber = i

            ' Same mapping as the holdup table. For example, with only a drum and nStage = 8 the
            ' list has 9 entries, so position equals i and i = 0 reads position 0.
            Select Case rhoLValueList.Count

                Case nStage
                    stageNumber = i - 1

                Case nStage + 1
                    stageNumber = i

                Case Else
                    stageNumber = i + 1

            End Select

            element = BuildRowDataElement(2, rhoLValueList(stageNumber), "")
            stage.AppendChild(element)

            element = BuildRowDataElement(3, rhoVValueList(stageNumber), "")
            stage.AppendChild(element)

            element = BuildRowDataElement(4, viscLValueList(stageNumber), "")
            stage.AppendChild(element)

            element = BuildRowDataElement(5, viscVValueList(stageNumber), "")
            stage.AppendChild(element)

            element = BuildRowDataElement(6, surfTValueList(stageNumber), "")
            stage.AppendChild(element)

        Next

        SetWidth(tableNode)

    End Sub

    ''' <summary>
    ''' Builds the Condenser Results form. Each tab is appended to the form before it is filled, and
    ''' the append order fixes the tab order: Main, Cooling, Composition.
    ''' </summary>
    Private Function BuildCondenserResults() As Xml.XmlNode

        Dim results As Xml.XmlNode
        Dim formNode As Xml.XmlNode

        results = BuildResultsForm("Condenser Results")

        formNode = BuildTab("Main")
        results.AppendChild(formNode)
        PopulateCondenserMainTab(formNode)

        formNode = BuildTab("Cooling")
        results.AppendChild(formNode)
        PopulateCoolingTab(formNode)

        formNode = BuildTab("Composition")
        results.AppendChild(formNode)
        PopulateCondenserCompositionTab(formNode)

        Return results

    End Function

    ''' <summary>
    ''' Fills the condenser main tab from the first condenser, with the same rows and labels as
    ''' the second condenser's main tab.
    ''' </summary>
    Private Sub PopulateCondenserMainTab(ByRef tab As Xml.XmlNode)

        Dim node As Xml.XmlNode

        Dim Condenser As Object = Me.ControlContext.Condenser

        Dim ValidPhases As String = Me.ControlContext.ValidPhases.value
        Dim v As Object
        ' CondenserType and SubCSpec are compared below as exact strings, so only "Partial" and
        ' "None" select the special temperature rows.
        Dim CondenserType As String = Condenser.CondenserType.value
        Dim SubCSpec As String = Condenser.SubCSpec.value

        ' inlet temperature
        v = Condenser.Tin
        node = BuildDataElement("Inlet temperature", v, True)
        tab.AppendChild(node)

        ' vapor outlet temperature for partial condensers
        If CondenserType = "Partial" And SubCSpec <> "None" Then
            ' Only a partial condenser with a subcooling spec reports two outlet temperatures: T
            ' as the vapor outlet here, and T_calc as the liquid outlet below.
            v = Condenser.T
            node = BuildDataElement("Outlet vapor temperature", v, True)
            tab.AppendChild(node)
        End If

        ' outlet temperature
        v = Condenser.T_calc
        If CondenserType = "Partial" And SubCSpec <> "None" Then
            ' special label for subcooled partial condensers
            node = BuildDataElement("Outlet liquid temperature", v, True)
        Else
            node = BuildDataElement("Outlet temperature", v, True)
        End If
        tab.AppendChild(node)

        ' outlet pressure
        v = Condenser.P
        node = BuildDataElement("Outlet pressure", v, True)
        tab.AppendChild(node)

        ' outlet vapor fraction
        v = Condenser.Vf
        node = BuildDataElement("Outlet vapor fraction", v, False)
        tab.AppendChild(node)

        ' outlet liquid fraction (or fractions)
        If ValidPhases = "Vapor-Liquid" Then
            v = Condenser.Lf
            node = BuildDataElement("Outlet liquid fraction", v, False)
            tab.AppendChild(node)
        Else
            ' Systems other than Vapor-Liquid report one fraction per liquid phase instead of a
            ' single liquid fraction.
            v = Condenser.Lf1
            node = BuildDataElement("Outlet liquid 1 fraction", v, False)
            tab.AppendChild(node)

            v = Condenser.Lf2
            node = BuildDataElement("Outlet liquid 2 fraction", v, False)
            tab.AppendChild(node)
        End If

    End Sub

    ''' <summary>
    ''' Fills the condenser cooling tab from the first condenser: duties, coolant temperatures for
    ''' a partial condenser specified by coolant temperature, then the outlet flow rates in the
    ''' results basis.
    ''' </summary>
    Private Sub PopulateCoolingTab(ByRef tab As Xml.XmlNode)

        Dim node As Xml.XmlNode

        Dim conddata As Object = Me.ControlContext.Condenser
        ' Brackets are needed because CType is a Visual Basic keyword.
        Dim [ctype] As String = conddata.condensertype.value
        Dim cspec As String = conddata.SubCSpec.value
        Dim basis As String = Me.ControlContext.ResultsBasis.value
        Dim Cond3Spec As String = conddata.PartialSpec.value
        Dim SystemPhases As String = Me.ControlContext.ValidPhases.value

        node = BuildDataElement("Basis", basis, "")
        tab.AppendChild(node)

        ' Total duty is always the first value after Basis, whatever the condenser type or spec.
        Dim val = conddata.Q
        node = BuildDataElement("Duty", val, True)
        tab.AppendChild(node)

        Select Case [ctype]
            Case "Total"
                ' With a subcooling spec the condensing duty is written below.
                If cspec = "None" Then
                    val = conddata.QCond
                    node = BuildDataElement("Condensing duty", val, True)
                    tab.AppendChild(node)
                End If
            Case "Partial"
                ' Coolant temperatures appear only for a partial condenser specified by coolant
                ' temperature; any other partial spec adds nothing in this block.
                If Cond3Spec = "Coolant temperature" Then
                    val = conddata.TCoolIn
                    node = BuildDataElement("Coolant inlet temperature", val, True)
                    tab.AppendChild(node)

                    val = conddata.TCoolOut
                    node = BuildDataElement("Coolant outlet temperature", val, True)
                    tab.AppendChild(node)
                End If
        End Select

        ' Any subcooling spec, on either condenser type, adds condensing and subcooling duty here.
        ' Combined with the Total branch above, a total condenser always shows condensing duty
        ' exactly once, while a partial one shows it only when subcooled.
        If cspec <> "None" Then
            val = conddata.QCond
            node = BuildDataElement("Condensing duty", val, True)
            tab.AppendChild(node)

            val = conddata.QSub
            node = BuildDataElement("Subcooling duty", val, True)
            tab.AppendChild(node)
        End If

        ' Mole basis reads the Flout, Fl1out, Fl2out and Fvout flows, and any other basis reads
        ' the Fm-prefixed ones; the labels are identical in both branches.
        If basis = "Mole" Then
            val = conddata.Flout
            node = BuildDataElement("Liquid flow rate", val, True)
            tab.AppendChild(node)

            If SystemPhases <> "Vapor-Liquid" Then
                val = conddata.Fl1out
                node = BuildDataElement("Liquid 1 flow rate", val, True)
                tab.AppendChild(node)
                val = conddata.Fl2out
                node = BuildDataElement("Liquid 2 flow rate", val, True)
                tab.AppendChild(node)
            End If

            ' Only a partial condenser writes a vapor flow; a total condenser lists liquid flows
            ' alone.
            If [ctype] = "Partial" Then
                val = conddata.Fvout
                node = BuildDataElement("Vapor flow rate", val, True)
                tab.AppendChild(node)
            End If
        Else
            val = conddata.Fmlout
            node = BuildDataElement("Liquid flow rate", val, True)
            tab.AppendChild(node)

            If SystemPhases <> "Vapor-Liquid" Then
                val = conddata.Fml1out
                node = BuildDataElement("Liquid 1 flow rate", val, True)
                tab.AppendChild(node)
                val = conddata.Fml2out
                node = BuildDataElement("Liquid 2 flow rate", val, True)
                tab.AppendChild(node)
            End If

            If [ctype] = "Partial" Then
                val = conddata.Fmvout
                node = BuildDataElement("Vapor flow rate", val, True)
                tab.AppendChild(node)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes the Basis element, then one composition table of the first condenser per block of
    ''' six components.
    ''' </summary>
    Private Sub PopulateCondenserCompositionTab(ByRef tab As Xml.XmlNode)

        Dim ComponentCount As Integer = Me.ControlContext.ComponentList.components.count
        Dim basis As String = Me.ControlContext.ResultsBasis.value

        'Tables can only be 6 wide so split up the table into 6 columns each.
        Dim StartCol As Integer = 0
        Dim NCols As Integer = 6

        Dim node As Xml.XmlNode

        node = BuildDataElement("Basis", basis, "")
        tab.AppendChild(node)
        ' Each call handles the block of up to NCols components starting at StartCol. With 14
        ' components the calls start at 0, 6 and 12; with no components, only the Basis element is
        ' written.
        Do While StartCol < ComponentCount
            PopulateCondenserCompositionTab_(tab, node, basis, NCols, StartCol)
            StartCol += NCols
        Loop

    End Sub

End Class
