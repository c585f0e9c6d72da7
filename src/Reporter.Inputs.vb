' Builds the input section of an XML report, in which each area of the block's setup becomes an
' InputForm element holding Tab elements and data rows, all created from the shared xDoc.
' BuildInputs is the entry point: it decides from the configuration, pot model, export state and
' run mode which forms to include, and in what order. Some builders return a form for BuildInputs
' to append, and others are handed the Inputs node and append their own forms. BuildHeader and
' BuildInputs set the bHeaderAdded and bInputsAdded flags only after success; on an exception they
' report it through the application's Msg and return Nothing. Values are read late-bound from
' ControlContext objects, which is why Option Strict is off.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Xml

Partial Friend Class Reporter

    ''' <summary>
    ''' Adds one InputForm per member of the set named by setName, with a Status child derived from
    ''' the matching valid flag. The form's name is the member itself and its NodeType is nodeType.
    ''' For example, with validName "Valid" and member 3, the flag read is "Valid(3)", and a true
    ''' value yields "Complete". An empty set adds nothing. head is only appended to, never
    ''' reassigned.
    ''' </summary>
    Private Sub BuildIntSetNodes(ByRef head As XmlNode, ByVal setName As String, ByVal nodeType As String, ByVal validName As String)
        Dim statusName As String
        Dim node As XmlNode
        Dim itemNode As XmlNode
        Dim item As Integer
        Dim setItems As Object

        setItems = ControlContext.resolve(setName).value
        ' Each element of the late-bound set is converted to Integer as it is read into item, and
        ' CStr turns it back into text for the form name.
        For Each item In setItems
            node = BuildInputForm(CStr(item), nodeType)
            head.AppendChild(node)

            statusName = validName & "(" & item & ")"

            itemNode = xDoc.CreateElement("Status")
            If Me.ControlContext.resolve(statusName).value Then
                itemNode.InnerText = "Complete"
            Else
                itemNode.InnerText = "Incomplete"
            End If

            node.AppendChild(itemNode)

        Next
    End Sub

    Private Function FindNode(ByVal name As String, ByVal nodeType As String, ByRef head As XmlNode) As XmlNode

        Dim specifier As String
        Dim node As XmlNode

        specifier = "InputForm[@Name=""" & name & """and @NodeType=""" & nodeType & """]"

        node = head.SelectSingleNode(specifier)

        Return node
    End Function


    ''' <summary>
    ''' Appends a "Composition" table to tab, with one row per component in the component list. Each
    ''' row's value is resolved as route("comp"). For example, route "Charge.X" and component
    ''' "WATER" resolve "Charge.X(""WATER"")". When units is True, a third Units column is added.
    ''' </summary>
    Private Sub BuildComponentsTable(ByRef tab As XmlNode, ByVal route As String, ByVal col2Title As String, ByVal units As Boolean)

        Dim table As XmlNode
        Dim dataNode As XmlNode
        Dim rowNode As XmlNode
        Dim compList As Object
        Dim comp As String
        Dim compName As String
        Dim compObject As Object

        compList = ControlContext.ComponentList.components
        table = BuildTable("Composition")
        tab.AppendChild(table)

        rowNode = BuildTableHeaderRow()
        table.AppendChild(rowNode)

        ' The header row's cells carry the names Name and Col2, and Units when present. Data cells
        ' pass an empty name instead.
        dataNode = BuildRowDataElement(1, "Component", "Name")
        rowNode.AppendChild(dataNode)

        dataNode = BuildRowDataElement(2, col2Title, "Col2")
        rowNode.AppendChild(dataNode)

        If units Then
            dataNode = BuildRowDataElement(3, "Units", "Units")
            rowNode.AppendChild(dataNode)
        End If

        For Each comp In compList
            rowNode = xDoc.CreateElement("Row")
            table.AppendChild(rowNode)

            dataNode = BuildRowDataElement(1, comp, "")
            rowNode.AppendChild(dataNode)
            ' The component name is wrapped in double quotes inside the parentheses, so the
            ' resolved path indexes by a string key rather than by a number.
            compName = route & "(""" & comp & """)"
            compObject = Me.ControlContext.resolve(compName)

            ' With units, the value and its unit are both read for the "CurrentUnits" key. Without
            ' units, the property's plain value is used, so the same route must suit the chosen
            ' mode.
            If units Then
                dataNode = BuildRowDataElement(2, compObject.value("CurrentUnits"), "")
            Else
                dataNode = BuildRowDataElement(2, compObject.value, "")
            End If

            rowNode.AppendChild(dataNode)

            If units Then
                dataNode = BuildRowDataElement(3, compObject.units("CurrentUnits"), "")

                rowNode.AppendChild(dataNode)
            End If
        Next

        ' SetWidth is called once, after every row has been added.
        SetWidth(table)

    End Sub

    ''' <summary>
    ''' Builds the report Header: a title, the input file name, the date, the time and the product
    ''' version. When ACMObject is set, the title and file name come from its active document.
    ''' Otherwise both use the block ID.
    ''' </summary>
    Private Function BuildHeader() As XmlNode
        Dim head As XmlNode
        Dim element As XmlNode
        Dim reportTime As DateTime

        ' The clock is read once, so the Date and Time elements describe the same moment.
        reportTime = DateTime.Now

        Try
            head = xDoc.CreateElement("Header")
            element = xDoc.CreateElement("Title")
            If ACMObject IsNot Nothing Then
                element.InnerText = "Report for " & ACMObject.ActiveDocument.Name
            Else
                element.InnerText = "Report for " & ControlContext.BlockID.value
            End If
            head.AppendChild(element)
            element = xDoc.CreateElement("InputFilename")
            If ACMObject IsNot Nothing Then
                element.InnerText = ACMObject.ActiveDocument.FullName
            Else
                element.InnerText = ControlContext.BlockID.value
            End If
            head.AppendChild(element)
            element = xDoc.CreateElement("Date")
            element.InnerText = reportTime.ToLongDateString
            head.AppendChild(element)
            element = xDoc.CreateElement("Time")
            element.InnerText = reportTime.ToLongTimeString
            head.AppendChild(element)
            element = xDoc.CreateElement("Version")
            element.InnerText = Me.sATProductVersion
            head.AppendChild(element)

            ' The flag is set only after every header element has been appended. If any step
            ' throws, it stays unset and Nothing is returned.
            bHeaderAdded = True

            BuildHeader = head
        Catch ex As Exception
            Me.ControlContext.Application.Msg("Error in Reporting (BuildHeader): " & ex.Message)
            Me.ControlContext.Application.Msg("                             " & ex.StackTrace)
            BuildHeader = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Assembles the Inputs element in a fixed order, leaving out forms that do not apply to the
    ''' current setup. Builders that take inputs as an argument, such as BuildReactionModels,
    ''' BuildInternals, BuildControllers, BuildChargeStreams, BuildOpSteps, BuildExperiments and
    ''' BuildFittingCases, append their own nodes. The rest return a node that is appended here.
    ''' </summary>
    Private Function BuildInputs() As XmlNode
        Dim inputs As XmlNode
        Dim input As XmlNode
        Dim config As String
        Dim pot As String
        Dim absMode As String

        ' These three values are read before the reporting check and outside the Try block. They
        ' are therefore resolved even when inputs are not reported, and an exception here reaches
        ' the caller rather than Msg.
        config = Me.ControlContext.configuration.value
        pot = Me.ControlContext.Pot.ModelDetail.value
        absMode = ControlContext.ABSRunMode.value

        If Not bReportInputs Then
            BuildInputs = Nothing
            Exit Function
        End If
        Try
            inputs = xDoc.CreateElement("Inputs")
            ' Species and reaction models are listed only for models that are not exported.
            If Not ControlContext.IsExportedModel.value Then
                input = BuildSpecies()
                inputs.AppendChild(input)
                BuildReactionModels(inputs)
            End If

            input = BuildConfiguration()
            inputs.AppendChild(input)

            ' Pot geometry, and heat transfer below, are skipped only for the Pot configuration
            ' with the Shortcut pot model. Overhead, pressure holdups, internals and efficiencies
            ' are skipped for any Pot configuration. For example, Pot with Shortcut keeps
            ' configuration, receivers, controllers, initial conditions, charges, steps and
            ' experiments, but none of those six forms.
            If Not (config = "Pot" And pot = "Shortcut") Then
                input = BuildPotGeometry()
                inputs.AppendChild(input)
            End If

            If Not (config = "Pot") Then
                input = BuildOverHead()
                inputs.AppendChild(input)

            End If

            If Not (config = "Pot" And pot = "Shortcut") Then
                input = BuildHeatTransfer()
                inputs.AppendChild(input)
            End If

            If Not (config = "Pot") Then


                input = BuildPressureHoldups()
                inputs.AppendChild(input)

                BuildInternals(inputs)

                input = BuildEfficiencies()
                inputs.AppendChild(input)

            End If

            input = BuildReceivers()
            inputs.AppendChild(input)

            BuildControllers(inputs)

            input = BuildInitialConditions()
            inputs.AppendChild(input)

            BuildChargeStreams(inputs)

            BuildOpSteps(inputs)

            ' Experiments are reported only for a Pot. Fitting cases are added as well only when
            ' the run mode is also "Fitting".
            If config = "Pot" Then
                BuildExperiments(inputs)

                If absMode = "Fitting" Then
                    BuildFittingCases(inputs)
                End If
            End If

            ' Final conditions, reporting, solver options and advanced are always included, in
            ' this order, after the configuration-dependent forms.
            input = BuildFinalConditions()
            inputs.AppendChild(input)

            input = BuildReporting()
            inputs.AppendChild(input)

            input = BuildSolverOptions()
            inputs.AppendChild(input)

            input = BuildAdvanced()
            inputs.AppendChild(input)

            ' Like bHeaderAdded, this flag is set only when the whole Inputs element was built
            ' without an exception.
            bInputsAdded = True

            BuildInputs = inputs
        Catch ex As Exception
            Me.ControlContext.Application.Msg("Error in Reporting (BuildInputs): " & ex.Message)
            Me.ControlContext.Application.Msg("                             " & ex.StackTrace)
            BuildInputs = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The Main tab is attached to the form before PopulateSpeciesMainTab fills it, so rows land
    ''' inside the form.
    ''' </summary>
    Private Function BuildSpecies() As XmlNode

        Dim species As XmlNode
        Dim tab As XmlNode
        species = BuildInputForm("Species", "")
        tab = BuildTab("Main")

        species.AppendChild(tab)
        PopulateSpeciesMainTab(tab)

        BuildSpecies = species

    End Function

    ''' <summary>
    ''' Builds the Configuration form: the block layout on one tab and, when a reaction model is
    ''' chosen, its reactions on a second tab.
    ''' </summary>
    Private Function BuildConfiguration() As XmlNode

        ' The single var variable is reassigned for each row. Each BuildDataElement call receives
        ' the property object itself rather than its value.
        Dim config As XmlNode
        Dim tab As XmlNode
        Dim element As XmlNode
        Dim var As Object

        config = BuildInputForm("Configuration", "")
        tab = BuildTab("Configuration")
        config.AppendChild(tab)

        var = ControlContext.Configuration
        element = BuildDataElement("Configuration", var, False)
        tab.AppendChild(element)

        ' A pot has no column, so the number of stages is reported only for other configurations.
        If var.value <> "Pot" Then
            var = ControlContext.NStage
            element = BuildDataElement("Number of stages", var, False)
            tab.AppendChild(element)
        End If

        var = ControlContext.ValidPhases
        element = BuildDataElement("Valid phases", var, False)
        tab.AppendChild(element)

        var = ControlContext.Pot.ModelDetail
        element = BuildDataElement("Pot model", var, False)
        tab.AppendChild(element)

        var = ControlContext.ReactionModel
        element = BuildDataElement("Reaction model", var, False)
        tab.AppendChild(element)

        ' The model is looked up under "Reactions." the same way BuildReactionModels does.
        If var.value <> "None" Then
            tab = BuildTab("Reactions")
            config.AppendChild(tab)
            PopulateReactionConfiguration(tab, "Reactions." & var.value)
        End If

        BuildConfiguration = config

    End Function

    ''' <summary>
    ''' Builds the Pot Geometry form from the pot object, read once. The third argument is True for
    ''' the diameter, length and volume rows, and False for the orientation and head type choices.
    ''' </summary>
    Private Function BuildPotGeometry() As XmlNode

        Dim geometry As XmlNode
        Dim tab As XmlNode
        Dim element As XmlNode
        Dim var As Object
        Dim pot As Object

        pot = ControlContext.Pot

        geometry = BuildInputForm("Pot Geometry", "")
        tab = BuildTab("Geometry")
        geometry.AppendChild(tab)

        var = pot.Orientation
        element = BuildDataElement("Pot orientation", var, False)
        tab.AppendChild(element)

        var = pot.HeadType
        element = BuildDataElement("Pot head type", var, False)
        tab.AppendChild(element)

        var = pot.Diameter
        element = BuildDataElement("Pot diameter", var, True)
        tab.AppendChild(element)

        var = pot.Length
        element = BuildDataElement("Pot length", var, True)
        tab.AppendChild(element)

        var = pot.V
        element = BuildDataElement("Pot volume", var, True)
        tab.AppendChild(element)

        BuildPotGeometry = geometry

    End Function

    ''' <summary>
    ''' Builds the Overhead form: condenser, then second condenser, reflux and reflux level tabs.
    ''' The condenser tab reads the first Condenser the way PopulateCondenser2Tab reads Condenser2(1).
    ''' </summary>
    Private Function BuildOverHead() As XmlNode

        Dim overhead As XmlNode
        Dim tab As XmlNode
        Dim el As XmlNode
        ' The condenser type is converted to text once. That text drives both the nested choice
        ' below and the second-condenser test further down.
        Dim condenser As Object = ControlContext.Condenser
        Dim ItemProperty As Object = condenser.CondenserType
        Dim condType As String = ItemProperty.value.ToString

        overhead = BuildInputForm("Overhead", "")
        tab = BuildTab("Condenser")
        overhead.AppendChild(tab)

        el = BuildDataElement("Condenser type", ItemProperty, False)
        tab.AppendChild(el)
        ' As for the second condenser, only a partial condenser adds rows after its type.
        Select Case condType
            Case "Total"
            Case "Partial"
                ItemProperty = condenser.PartialSpec
                el = BuildDataElement("Partial condenser specification", ItemProperty, False)
                tab.AppendChild(el)
                Select Case ItemProperty.value.ToString
                    Case "Temperature"
                        ItemProperty = condenser.T
                        el = BuildDataElement("Temperature", ItemProperty, True)
                        tab.AppendChild(el)
                    Case "Vapor fraction"
                        ItemProperty = condenser.Vfr
                        el = BuildDataElement("Vapor fraction", ItemProperty, False)
                        tab.AppendChild(el)
                    Case "Coolant temperature"
                        ItemProperty = condenser.UCond
                        el = BuildDataElement("Condensing coefficient", ItemProperty, True)
                        tab.AppendChild(el)
                        ItemProperty = condenser.USub
                        el = BuildDataElement("Subcooling coefficient", ItemProperty, True)
                        tab.AppendChild(el)
                        ItemProperty = condenser.A
                        el = BuildDataElement("Area", ItemProperty, True)
                        tab.AppendChild(el)
                        ItemProperty = condenser.TCoolIn
                        el = BuildDataElement("Coolant inlet temperature", ItemProperty, True)
                        tab.AppendChild(el)
                        ItemProperty = condenser.FCool
                        el = BuildDataElement("Coolant mass flow", ItemProperty, True)
                        tab.AppendChild(el)
                        ItemProperty = condenser.CpCool
                        el = BuildDataElement("Coolant heat capacity", ItemProperty, True)
                        tab.AppendChild(el)
                End Select
        End Select

        ' The subcooling specification is checked for every condenser type, not only the partial
        ' one. "None" adds no row, and only Temperature or Degree of subcooling add a value row
        ' after it.
        ItemProperty = condenser.SubCSpec
        If ItemProperty.value <> "None" Then
            el = BuildDataElement("Subcooled specification", ItemProperty, False)
            tab.AppendChild(el)
            Select Case ItemProperty.value.ToString
                Case "Temperature"
                    ItemProperty = condenser.T
                    el = BuildDataElement("Temperature", ItemProperty, True)
                    tab.AppendChild(el)
                Case "Degree of subcooling"
                    ItemProperty = condenser.SubCooling
                    el = BuildDataElement("Degree of subcooling", ItemProperty, True)
                    tab.AppendChild(el)
            End Select
        End If

        ' The same substring test as the pressure tab and the results decides on a second
        ' condenser.
        If Text.RegularExpressions.Regex.IsMatch(condType, "2nd condenser") Then
            tab = BuildTab("Second Condenser")
            overhead.AppendChild(tab)
            PopulateCondenser2Tab(tab)
        End If

        ' The Reflux tab is always added, whatever the condenser type.
        tab = BuildTab("Reflux")
        overhead.AppendChild(tab)
        PopulateRefluxTab(tab)

        ' This test must agree with the one in PopulateRefluxLevelTab, so the tab is added only
        ' when it gets rows.
        If ControlContext.RefluxDrum.value = "Yes" And ControlContext.PressureHoldups.value = "Calculated" Then
            tab = BuildTab("Reflux Level")
            overhead.AppendChild(tab)
            PopulateRefluxLevelTab(tab)
        End If

        BuildOverHead = overhead

    End Function

    ''' <summary>
    ''' Builds the Heat Transfer form with a single Heating tab: the heating method row first, then
    ''' the rows that PopulateHeatingTab adds.
    ''' </summary>
    Private Function BuildHeatTransfer() As XmlNode

        Dim heat As XmlNode
        Dim tab As XmlNode
        Dim element As XmlNode

        heat = BuildInputForm("Heat Transfer", "")
        tab = BuildTab("Heating")
        heat.AppendChild(tab)

        ' PopulateHeatingTab chooses its contact areas by this method but does not list it.
        element = BuildDataElement("Heating method", ControlContext.Pot.HeatingMethod, False)
        tab.AppendChild(element)
        PopulateHeatingTab(tab)

        BuildHeatTransfer = heat

    End Function

    ''' <summary>
    ''' Builds the Receivers form. The form is still returned when neither tab applies, as it does
    ''' for a Pot with no side draw receivers; it then has no tabs.
    ''' </summary>
    Private Function BuildReceivers() As XmlNode

        Dim receivers As XmlNode
        Dim tab As XmlNode

        receivers = BuildInputForm("Receivers", "")

        ' A "Pot" configuration has no distillate, as in PopulateReceiverRecycleTab.
        If ControlContext.Configuration.value <> "Pot" Then
            tab = BuildTab("Distillate")
            receivers.AppendChild(tab)
            PopulateDistillateTab(tab)
        End If

        ' The side draws tab is left out when no side draw receivers exist.
        If ControlContext.SDRec.value.count > 0 Then
            tab = BuildTab("Side Draws")
            receivers.AppendChild(tab)
            PopulateSideDrawsTab(tab)
        End If

        BuildReceivers = receivers

    End Function

    ''' <summary>
    ''' Builds the Final Conditions form: the condition that ends the run of batches, with the
    ''' number of batches it uses.
    ''' </summary>
    Private Function BuildFinalConditions() As XmlNode

        Dim final As XmlNode
        Dim tab As XmlNode
        Dim element As XmlNode
        Dim var As Object

        final = BuildInputForm("Final Conditions", "")
        tab = BuildTab("Main")
        final.AppendChild(tab)

        ' var is reused: it first holds the end condition, then whichever batch count that
        ' condition selects.
        var = ControlContext.EndCondition
        element = BuildDataElement("End condition", var, False)
        tab.AppendChild(element)

        ' The same choice as PopulateBatchResultsMainTab: any other condition uses the maximum.
        If var.value = "Fixed number of batches" Then
            var = ControlContext.NumberOfBatches
            element = BuildDataElement("Number of batches", var, False)
        Else
            var = ControlContext.MaxNumberOfBatches
            element = BuildDataElement("Maximum number of batches", var, False)
        End If
        tab.AppendChild(element)

        BuildFinalConditions = final

    End Function

    ''' <summary>
    ''' Builds the Reporting form from the block's Report* settings, the same ones
    ''' InitialiseSettings reads.
    ''' </summary>
    Private Function BuildReporting() As XmlNode

        Dim reporting As XmlNode
        Dim tab As XmlNode
        Dim element As XmlNode

        reporting = BuildInputForm("Reporting", "")
        tab = BuildTab("Main")
        reporting.AppendChild(tab)

        ' Every reporting row passes False, and the rows always appear in this fixed order,
        ' whatever the settings' values.
        element = BuildDataElement("Reporting enabled", ControlContext.ReportEnabled, False)
        tab.AppendChild(element)
        element = BuildDataElement("Report inputs", ControlContext.ReportInputs, False)
        tab.AppendChild(element)
        element = BuildDataElement("Report results", ControlContext.ReportResults, False)
        tab.AppendChild(element)
        element = BuildDataElement("Report file", ControlContext.ReportFile, False)
        tab.AppendChild(element)
        element = BuildDataElement("Report file path", ControlContext.ReportFilePath, False)
        tab.AppendChild(element)
        element = BuildDataElement("Report format", ControlContext.ReportFormat, False)
        tab.AppendChild(element)
        element = BuildDataElement("Report at start of run", ControlContext.ReportStartofRun, False)
        tab.AppendChild(element)
        element = BuildDataElement("Report at end of run", ControlContext.ReportEndofRun, False)
        tab.AppendChild(element)
        element = BuildDataElement("Report at end of each batch", ControlContext.ReportBatchEnd, False)
        tab.AppendChild(element)
        element = BuildDataElement("Report at end of each operating step", ControlContext.ReportStepEnd, False)
        tab.AppendChild(element)

        BuildReporting = reporting

    End Function

    ''' <summary>
    ''' Builds the Solver Options form with three rows: initialization mode, flash tolerance and
    ''' maximum flash iterations. All are passed with False.
    ''' </summary>
    Private Function BuildSolverOptions() As XmlNode

        Dim solver As XmlNode
        Dim tab As XmlNode
        Dim element As XmlNode

        solver = BuildInputForm("Solver Options", "")
        tab = BuildTab("Main")
        solver.AppendChild(tab)

        element = BuildDataElement("Initialization mode", ControlContext.InitMode, False)
        tab.AppendChild(element)
        element = BuildDataElement("Flash tolerance", ControlContext.FlashTol, False)
        tab.AppendChild(element)
        element = BuildDataElement("Maximum flash iterations", ControlContext.FlashMaxIter, False)
        tab.AppendChild(element)

        BuildSolverOptions = solver

    End Function

    ''' <summary>
    ''' Builds the Advanced form, which has a single Main tab and one row.
    ''' </summary>
    Private Function BuildAdvanced() As XmlNode

        Dim advanced As XmlNode
        Dim tab As XmlNode
        Dim element As XmlNode

        advanced = BuildInputForm("Advanced", "")
        tab = BuildTab("Main")
        advanced.AppendChild(tab)

        ' Read by the same path as BuildNodes and BuildOpSteps; "Yes" selects the OpStepModel paths.
        element = BuildDataElement("Support multiple triggers", ControlContext.resolve("SUPPORTMULTIPLETRIGGERS"), False)
        tab.AppendChild(element)

        BuildAdvanced = advanced

    End Function

End Class
