Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Xml

Partial Friend Class Reporter

    ''' <summary>
    ''' Adds one InputForm per member of the integer set setName, each with a Complete or Incomplete
    ''' Status from validName(member).
    ''' </summary>
    Private Sub BuildIntSetNodes(ByRef head As XmlNode, ByVal setName As String, ByVal nodeType As String, ByVal validName As String)
        Dim statusName As String
        Dim node As XmlNode
        Dim itemNode As XmlNode
        Dim status As String
        Dim items As Object
        Dim item As Integer
        Dim setItems As Object

        setItems = ControlContext.resolve(setName).value
        For Each item In setItems
            node = BuildInputForm(CStr(item), nodeType)
            head.AppendChild(node)

            ' Integer set members are indexed unquoted, e.g. validName "Valid" and item 2 give
            ' "Valid(2)".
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

    ''' <summary>
    ''' Returns the child InputForm matching both Name and NodeType, or Nothing when none matches.
    ''' </summary>
    Private Function FindNode(ByVal name As String, ByVal nodeType As String, ByRef head As XmlNode) As XmlNode

        Dim specifier As String
        Dim node As XmlNode

        specifier = "InputForm[@Name=""" & name & """and @NodeType=""" & nodeType & """]"

        node = head.SelectSingleNode(specifier)

        Return node
    End Function


    ''' <summary>
    ''' Builds a Composition table with one row per component, adding a Units column when units is
    ''' True.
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
            ' String components are quoted, e.g. route "Feed.x" and comp "WATER" give
            ' Feed.x("WATER").
            compName = route & "(""" & comp & """)"
            compObject = Me.ControlContext.resolve(compName)

            ' With units, the value and its units are both read in "CurrentUnits" so they match.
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

        SetWidth(table)

    End Sub

    Private Function BuildHeader() As XmlNode
        Dim head As XmlNode
        Dim element As XmlNode
        Dim reportTime As DateTime

        ' One timestamp feeds both Date and Time, so both come from the same instant.
        reportTime = DateTime.Now

        Try
            head = xDoc.CreateElement("Header")
            element = xDoc.CreateElement("Title")
            ' Without the ACM application object, the block ID stands in for both the title and
            ' the file name.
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

            ' Set only after every element is appended; on an exception the flag keeps its earlier
            ' value and Nothing is returned.
            bHeaderAdded = True

            BuildHeader = head
        Catch ex As Exception
            Me.ControlContext.Application.Msg("Error in Reporting (BuildHeader): " & ex.Message)
            Me.ControlContext.Application.Msg("                             " & ex.StackTrace)
            BuildHeader = Nothing
        End Try
    End Function

    Private Function BuildInputs() As XmlNode
        Dim inputs As XmlNode
        Dim input As XmlNode
        Dim config As String
        Dim pot As String
        Dim absMode As String

        ' These are read before the bReportInputs check and outside the Try, so a failure
        ' resolving them reaches the caller instead of being logged.
        config = Me.ControlContext.configuration.value
        pot = Me.ControlContext.Pot.ModelDetail.value
        absMode = ControlContext.ABSRunMode.value

        If Not bReportInputs Then
            BuildInputs = Nothing
            Exit Function
        End If
        Try
            inputs = xDoc.CreateElement("Inputs")
            ' Exported models report neither species nor reaction models.
            If Not ControlContext.IsExportedModel.value Then
                input = BuildSpecies()
                inputs.AppendChild(input)
                BuildReactionModels(inputs)
            End If

            input = BuildConfiguration()
            inputs.AppendChild(input)

            ' A Shortcut pot model has no pot geometry or heat-transfer section, so both are left
            ' out only for that pot-plus-Shortcut pair; a Shortcut model in a column configuration
            ' still reports them.
            If Not (config = "Pot" And pot = "Shortcut") Then
                input = BuildPotGeometry()
                inputs.AppendChild(input)
            End If

            ' A pot-only configuration has no column, so overhead, pressure and holdup, internals
            ' and efficiencies are reported only for other configurations.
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

            ' Experiments appear only for a pot, and fitting cases only when the ABS run mode is
            ' also "Fitting".
            If config = "Pot" Then
                BuildExperiments(inputs)

                If absMode = "Fitting" Then
                    BuildFittingCases(inputs)
                End If
            End If

            input = BuildFinalConditions()
            inputs.AppendChild(input)

            input = BuildReporting()
            inputs.AppendChild(input)

            input = BuildSolverOptions()
            inputs.AppendChild(input)

            input = BuildAdvanced()
            inputs.AppendChild(input)

            ' Set only after every section is built, so a failure part way leaves the flag
            ' unchanged.
            bInputsAdded = True

            BuildInputs = inputs
        Catch ex As Exception
            Me.ControlContext.Application.Msg("Error in Reporting (BuildInputs): " & ex.Message)
            Me.ControlContext.Application.Msg("                             " & ex.StackTrace)
            BuildInputs = Nothing
        End Try
    End Function

    Private Function BuildSpecies() As XmlNode

        Dim species As XmlNode
        Dim tab As XmlNode
        Dim ht As Object

        ht = Me.ControlContext.pot.HeatTransfer

        species = BuildInputForm("Species", "")
        tab = BuildTab("Main")

        species.AppendChild(tab)
        PopulateSpeciesMainTab(tab)

        BuildSpecies = species

    End Function

End Class
