' Builds parts of an XML report from the values held in ControlContext: the distillate receivers,
' a table of side draws, and a set of tabs for each experiment. Each Populate method is given a
' tab node by its caller. It reads live values from ControlContext, wraps them with
' BuildDataElement or BuildRowDataElement, and appends them to that tab. BuildExperiments drives
' the experiment pages: it calls BuildNodes for the experiments set, then locates each Experiment
' node with FindNode and fills its tabs in a fixed order. With Option Strict Off, most of the
' values here are late-bound Object members that are looked up at run time.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.windows.forms
Imports System.Text.RegularExpressions


Partial Friend Class Reporter


#Region "Distillate tab"

    Private Sub PopulateDistillateTab(ByRef tab As XmlNode)

        Dim node As XmlNode
        Dim var As Object

        Dim phase As String = ControlContext.ValidPhases.value
        ' The Regex is a plain substring test, so any condenser type text that contains "2nd
        ' condenser" anywhere counts as a two-condenser setup.
        Dim C2 As Boolean = Regex.IsMatch(ControlContext.Condenser.condensertype.value, "2nd condenser") 'True if there are two condensers

        var = ControlContext.NDistRecv
        node = BuildDataElement("Number of distillate receivers", var, False)
        tab.AppendChild(node)

        ' Only the exact text "Vapor-Liquid" takes the single-liquid branch. Any other phase
        ' value, including an unexpected one, gets the liquid 1 and liquid 2 rows.
        If phase = "Vapor-Liquid" Then
            var = ControlContext.LiquidRecv
            node = BuildDataElement("Receiver taking liquid distillate", var, False)
            tab.AppendChild(node)
            If C2 Then
                var = ControlContext.C2LiquidRecv
                node = BuildDataElement("Receiver taking liquid distillate condenser 2", var, False)
                tab.AppendChild(node)
            End If
        Else
            var = ControlContext.Liquid1Recv
            node = BuildDataElement("Receiver taking liquid 1 distillate", var, False)
            tab.AppendChild(node)
            var = ControlContext.Liquid2Recv
            node = BuildDataElement("Receiver taking liquid 2 distillate", var, False)
            tab.AppendChild(node)
            If C2 Then
                var = ControlContext.C2Liquid1Recv
                node = BuildDataElement("Receiver taking liquid 1 distillate condenser 2", var, False)
                tab.AppendChild(node)
                var = ControlContext.C2Liquid2Recv
                node = BuildDataElement("Receiver taking liquid 2 distillate condenser 2", var, False)
                tab.AppendChild(node)
            End If
        End If

        ' With two condensers, only the condenser 2 vapor receiver is reported. The plain
        ' VaporRecv row is written only when there is a single condenser.
        If C2 Then
            var = ControlContext.C2VaporRecv
            node = BuildDataElement("Receiver taking vapor distillate condenser 2", var, False)
            tab.AppendChild(node)
        Else
            var = ControlContext.VaporRecv
            node = BuildDataElement("Receiver taking vapor distillate", var, False)
            tab.AppendChild(node)
        End If


    End Sub

#End Region


#Region "Side draws tab"

    ''' <summary>
    ''' Writes one table row per side draw: name, stage (batch column only), phase and flow basis.
    ''' With no side draws, nothing at all is added to the tab, not even an empty table.
    ''' </summary>
    Private Sub PopulateSideDrawsTab(ByRef tab As XmlNode)


        Dim node As XmlNode

        Dim SDcollection As Object
        Dim SDstream As Object
        Dim SDnumber As Integer
        Dim SDname As String

        SDcollection = ControlContext.SDRec.value

        If SDcollection.count = 0 Then Return


        Dim Table As XmlNode = BuildTable("SideDraws")
        tab.AppendChild(Table)
        Dim Row As XmlNode = BuildTableHeaderRow()
        Table.AppendChild(Row)
        node = BuildRowDataElement(1, "Name", "Name")
        Row.AppendChild(node)
        ' The header and every data row use the same configuration test, so the Stage column is
        ' present in both or in neither. Phase and Basis keep column indices 3 and 4 even when
        ' index 2 is skipped.
        If ControlContext.Configuration.value = "Batch distillation column" Then
            node = BuildRowDataElement(2, "Stage", "Stage")
            Row.AppendChild(node)
        End If
        node = BuildRowDataElement(3, "Phase", "Phase")
        Row.AppendChild(node)

        node = BuildRowDataElement(4, "Basis", "Basis")
        Row.AppendChild(node)

        Dim SDcode As String

        ' The side draw collection is indexed from 1 up to its count.
        For SDnumber = 1 To SDcollection.count
            SDname = SDcollection.item(SDnumber)
            Row = xDoc.CreateElement("Row")
            Table.AppendChild(Row)
            node = BuildRowDataElement(1, SDname, "")
            Row.AppendChild(node)
            ' The draw is looked up through a path expression built from its name. For example, a
            ' draw named Top gives the text SDRecv("Top"), which resolve then evaluates to the
            ' stream object.
            SDcode = "SDRecv(""" & SDname & """)"
            SDstream = ControlContext.resolve(SDcode)

            If ControlContext.Configuration.value = "Batch distillation column" Then
                node = BuildRowDataElement(2, SDstream.Stage.value, "")
                Row.AppendChild(node)
            End If
            node = BuildRowDataElement(3, SDstream.Phase.value, "")
            Row.AppendChild(node)
            node = BuildRowDataElement(4, SDstream.FlowBasis.value, "")
            Row.AppendChild(node)
        Next

        ' SetWidth runs only after the header and all data rows have been appended to the table.
        If SDcollection.count > 0 Then SetWidth(Table)


    End Sub

#End Region

#Region "Experiments Set page"

    Private Sub BuildExperiments(ByRef head As XmlNode)

        'Add a Experiment class node for each of the experiment in the experiments collection
        'These get a tab for each of the other pages
        Dim exp As XmlNode
        Dim tab As XmlNode

        Dim exps As Object = ControlContext.ExperimentsSet.value
        BuildNodes(head, "ExperimentsSet", "Experiment", "ExperimentsValid", False)


        'Iterate over the experiments in the system
        Dim ExpName As String
        Dim ex As Integer

        For ex = 1 To exps.count 'collection object returns one based index
            ExpName = exps(ex) 'Get the name of the current experiment
            exp = FindNode(ExpName, "Experiment", head)
            ' Every experiment gets four tabs in this order: Description, Reactor Conditions,
            ' Doses, Measurements. Each tab is attached to the experiment node before it is
            ' populated.
            tab = BuildTab("Description")
            exp.AppendChild(tab)
            PopulateDescriptionTab(tab, ExpName)

            tab = BuildTab("Reactor Conditions")
            exp.AppendChild(tab)
            PopulateReactorConditionsTab(tab, ExpName)

            tab = BuildTab("Doses")
            exp.AppendChild(tab)
            PopulateDosesTab(tab, ExpName)

            tab = BuildTab("Measurements")
            exp.AppendChild(tab)
            PopulateMeasurementTab(tab, ExpName)
        Next

    End Sub

    Private Sub PopulateDescriptionTab(ByRef tab As XmlNode, ExpName As String)
        Dim node As XmlNode
        Dim var As Object
        Dim Exp As Object

        ' Each Populate method fetches the experiment again by name, so the name passed in must
        ' exist in ControlContext.Experiments.
        Exp = ControlContext.Experiments(ExpName)

        'Description
        var = Exp.ExperimentDesc
        node = BuildDataElement("Description", var, False)
        tab.AppendChild(node)

    End Sub


    Private Sub PopulateReactorConditionsTab(ByRef tab As XmlNode, ExpName As String)
        Dim node As XmlNode
        Dim var As Object
        Dim Exp As Object
        Dim Rex As Object
        Dim basis As String
        Dim RexPath As String

        Exp = ControlContext.Experiments(ExpName)
        Rex = Exp.Reactor

        'Reactor temperature 
        basis = Rex.CompChargeBasis.value
        var = Rex.T
        node = BuildDataElement("Initial temperature", var, True)
        tab.AppendChild(node)

        var = Rex.P
        node = BuildDataElement("Initial pressure", var, True)
        tab.AppendChild(node)

        var = Rex.ChargeBasis
        node = BuildDataElement("Charge basis", var, False)
        tab.AppendChild(node)

        'amount
        If var.value = "Mass" Then
            var = Rex.Mm
            node = BuildDataElement("Initial mass", var, True)
            tab.AppendChild(node)
        Else
            var = Rex.M
            node = BuildDataElement("Initial moles", var, True)
            tab.AppendChild(node)
        End If

        ' The composition table is given a path string rather than an object. For an experiment
        ' named Run1, the mole-fraction case passes Experiments("Run1").Reactor.Z.
        RexPath = "Experiments(""" & ExpName & """).Reactor"

        ' The two concentration bases pass True as the last argument and the two fraction bases
        ' pass False. A basis that matches none of the four cases adds no composition table.
        Select Case basis
            Case "Mass fraction"
                BuildComponentsTable(tab, RexPath & ".Zm", "Mass fraction", False)
            Case "Mole fraction"
                BuildComponentsTable(tab, RexPath & ".Z", "Mole fraction", False)
            Case "Mass concentration"
                BuildComponentsTable(tab, RexPath & ".Cm", "Mass concentration", True)
            Case "Mole concentration"
                BuildComponentsTable(tab, RexPath & ".C", "Mole concentration", True)
        End Select

    End Sub

    Private Sub PopulateDosesTab(ByRef tab As XmlNode, ExpName As String)
        Dim node As XmlNode
        Dim var As Object
        Dim Exp As Object

        Exp = ControlContext.Experiments(ExpName)

        'Doses
        Dim nDoses As Integer = Exp.NDoses.value
        ' A dose count of zero or less leaves the tab empty. This early return also ensures
        ' DosesBS(1) exists when the units row reads it below.
        If nDoses <= 0 Then
            Return
        End If

        Dim Table As XmlNode = BuildTable("Dosing profile")
        tab.AppendChild(Table)
        Dim Row As XmlNode = BuildTableHeaderRow()
        Table.AppendChild(Row)
        node = BuildRowDataElement(1, "Material", "Material")
        Row.AppendChild(node)
        node = BuildRowDataElement(2, "Start time", "Start time")
        Row.AppendChild(node)
        node = BuildRowDataElement(3, "Amount", "Amount")
        Row.AppendChild(node)
        node = BuildRowDataElement(4, "", "Amount unit")
        Row.AppendChild(node)
        node = BuildRowDataElement(5, "Duration", "")
        Row.AppendChild(node)
        ' The units row takes the start time and duration units from the first dose only. Every
        ' later row is therefore shown under the units of dose 1.
        Row = xDoc.CreateElement("UnitsRow")
        Table.AppendChild(Row)
        node = BuildRowDataElement(1, "", "Material")
        Row.AppendChild(node)
        var = Exp.DosesBS(1).DosageTime
        node = BuildRowDataElement(2, var.units, "Start time")
        Row.AppendChild(node)
        node = BuildRowDataElement(3, "", "Amount")
        Row.AppendChild(node)
        node = BuildRowDataElement(4, "", "Amount unit")
        Row.AppendChild(node)
        var = Exp.DosesBS(1).DosageInterval
        node = BuildRowDataElement(5, var.units, "Duration")
        Row.AppendChild(node)

        Dim D As Integer
        For D = 1 To nDoses
            Dim Dose As Object = Exp.DosesBS(D)
            Row = xDoc.CreateElement("Row")

            node = BuildRowDataElement(1, Dose.Material.value, "Material")
            Row.AppendChild(node)
            var = Dose.DosageTime
            ' Start time and duration are read with the "CurrentUnits" argument, which ties them
            ' to the single units row. The amount is read without it because each row carries its
            ' own unit in column 4.
            node = BuildRowDataElement(2, FormatValue(var.value("CurrentUnits")), "Start time")
            Row.AppendChild(node)
            var = Dose.DosageAmount
            node = BuildRowDataElement(3, FormatValue(var.value), "Amount")
            Row.AppendChild(node)
            var = Dose.DosageUnits
            node = BuildRowDataElement(4, var.value, "Amount unit")
            Row.AppendChild(node)
            var = Dose.DosageInterval
            node = BuildRowDataElement(5, FormatValue(var.value("CurrentUnits")), "Duration")
            Row.AppendChild(node)
            ' Each dose row is appended only after all five of its cells are filled, so the rows
            ' appear in dose order 1 to nDoses.
            Table.AppendChild(Row)
        Next


    End Sub

#End Region

End Class
