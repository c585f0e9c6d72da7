' Builds the report's XML sections for charge streams and operating steps by resolving tag paths
' through ControlContext and appending the results to tab nodes. PopulateChargeStreamMainTab fills
' one charge stream's main tab, and which rows appear depends on the configuration value, the
' charge type and which specs are fixed. BuildOpSteps creates one node per operating step and
' gives each a Changed Parameters tab, filled by PopulateChangedParms, and an End Condition tab.
' Option Strict Off allows late-bound member access on the Object results, such as datum.T or
' datum.spec.
Option Strict Off
Option Explicit On

Imports System.Xml


Partial Class Reporter


    Private Sub PopulateChargeStreamMainTab(ByRef tab As XmlNode, ByVal csName As String)
        Dim tagPath As String, datum As Object, ch As XmlNode, chType As String, compBasis As String

        'Stage
        If CStr(ControlContext.Configuration.value) <> "Pot" Then
            ' Stage and feed convention rows are added only when the configuration value is not
            ' "Pot".
            tagPath = "ChargeStage(""" & csName & """)"
            datum = ControlContext.resolve(tagPath)
            ch = BuildDataElement("Charge Stage", datum, False)
            tab.AppendChild(ch)

            'Feed convention
            tagPath = "ChargeConv(""" & csName & """)"
            datum = ControlContext.resolve(tagPath)
            ch = BuildDataElement("Feed convention", datum, False)
            tab.AppendChild(ch)
        End If

        'Valid phases
        tagPath = "ChargeValidPhases(""" & csName & """)"
        datum = ControlContext.resolve(tagPath)
        ch = BuildDataElement("Valid phases", datum, False)
        tab.AppendChild(ch)

        'Type
        tagPath = "ChargeType(""" & csName & """)"
        datum = ControlContext.resolve(tagPath)
        ' The type is kept in chType because it later chooses which composition or recycle rows
        ' follow.
        chType = datum.value
        ch = BuildDataElement("Type", datum, False)
        tab.AppendChild(ch)

        'Temperature
        tagPath = "Charge(""" & csName & """)"
        datum = ControlContext.resolve(tagPath)
        datum = datum.T
        ' Temperature, pressure and vapor fraction get rows only when their spec is "Fixed". The
        ' flow rate basis row below is added unconditionally.
        If datum.spec = "Fixed" Then
            ch = BuildDataElement("Temperature", datum, True)
            tab.AppendChild(ch)
        End If

        'Pressure
        datum = ControlContext.resolve(tagPath)
        ' The charge is resolved again because datum was replaced by its T member above. The same
        ' holds before each later member.
        datum = datum.P
        If datum.spec = "Fixed" Then
            ch = BuildDataElement("Pressure", datum, True)
            tab.AppendChild(ch)
        End If

        'Vapor fraction
        datum = ControlContext.resolve(tagPath)
        datum = datum.Vf
        If datum.spec = "Fixed" Then
            ch = BuildDataElement("Vapor fraction", datum, True)
            tab.AppendChild(ch)
        End If

        'Flow Rate Basis
        datum = ControlContext.resolve(tagPath)
        datum = datum.FlowBasis
        ch = BuildDataElement("Flow rate basis", datum, False)
        tab.AppendChild(ch)

        'Composition Basis
        Select Case chType
            Case "Fresh feed"
                tagPath = "Charge(""" & csName & """)"
                datum = ControlContext.resolve(tagPath)
                datum = datum.CompBasis
                compBasis = datum.value
                ch = BuildDataElement("Composition basis", datum, False)
                tab.AppendChild(ch)

                ' The basis picks the member path. For example, "Mass-Frac" turns Charge("F1")
                ' into Charge("F1").ZmR with a fraction table, while the concentration bases pass
                ' True as the last argument. Any other basis adds no table.
                Select Case compBasis
                    Case "Mass-Frac"
                        tagPath = tagPath & ".ZmR"
                        BuildComponentsTable(tab, tagPath, "Fraction", False)
                    Case "Mole-Frac"
                        tagPath = tagPath & ".ZR"
                        BuildComponentsTable(tab, tagPath, "Fraction", False)
                    Case "Mass-Conc"
                        tagPath = tagPath & ".Cm"
                        BuildComponentsTable(tab, tagPath, "Concentration", True)
                    Case "Mole-Conc"
                        tagPath = tagPath & ".C"
                        BuildComponentsTable(tab, tagPath, "Concentration", True)
                End Select

            ' For recycle types, the receiver row is written instead of composition. Any other
            ' charge type adds nothing after the flow rate basis.
            Case "Distillate receiver recycle"
                tagPath = "DistRecRecycle(""" & csName & """)"
                datum = ControlContext.resolve(tagPath)
                ch = BuildDataElement("Distillate receiver", datum, False)
                tab.AppendChild(ch)

            Case "Side draw receiver recycle"
                tagPath = "SDRecRecycle(""" & csName & """)"
                datum = ControlContext.resolve(tagPath)
                ch = BuildDataElement("Side draw receiver", datum, False)
                tab.AppendChild(ch)
        End Select
    End Sub

    Private Sub BuildOpSteps(ByRef head As XmlNode)
        Dim tab As XmlNode, newhead As XmlNode, RList As Object, RName As String, tagPath As String, i As Integer, useModels As Boolean
        RList = ControlContext.OpSteps.value
        ' When this flag is "Yes", each step is read from OpStepModel rather than OpStep, and the
        ' same flag is passed on to PopulateEndCondition.
        useModels = (ControlContext.resolve("SUPPORTMULTIPLETRIGGERS").value = "Yes")

        ' The step nodes must exist under head before the loop, because FindNode looks each one up
        ' by name.
        BuildNodes(head, "OpSteps", "Operating Step", "OpStepsValid", True)
        ' The step list is indexed from 1 to count.
        For i = 1 To RList.count
            RName = RList(i)
            newhead = FindNode(RName, "Operating Step", head)
            If useModels Then
                tagPath = "OpStepModel(""" & RName & """)"
            Else
                tagPath = "OpStep(""" & RName & """)"
            End If

            ' Changed Parameters is appended before End Condition, which sets the tab order under
            ' each step node.
            tab = BuildTab("Changed Parameters")
            newhead.AppendChild(tab)
            PopulateChangedParms(tab, tagPath)

            tab = BuildTab("End Condition")
            newhead.AppendChild(tab)
            PopulateEndCondition(tab, tagPath, useModels)
        Next
    End Sub

    ''' <summary>
    ''' Lists the parameters that the step at route changes, one row each with its value and units.
    ''' </summary>
    Private Sub PopulateChangedParms(ByRef tab As XmlNode, ByVal route As String)
        Dim parms As Object, parm As String, datum As Object, ch As XmlNode, table As XmlNode, row As XmlNode

        ' An empty list leaves a table with only its header row.
        parms = ControlContext.resolve(route).ChangedParms.value

        table = BuildTable("Changed Parameters")
        tab.AppendChild(table)
        row = BuildTableHeaderRow()
        table.AppendChild(row)
        ch = BuildRowDataElement(1, "Parameter", "Parameter")
        row.AppendChild(ch)
        ch = BuildRowDataElement(2, "Value", "Value")
        row.AppendChild(ch)
        ch = BuildRowDataElement(3, "Units", "Units")
        row.AppendChild(ch)

        For Each parm In parms
            ' The doubled quotes yield a path such as OpStep("S1").ParmValue("Reflux ratio").
            datum = ControlContext.resolve(route & ".ParmValue(""" & parm & """)")
            ' Data rows are plain "Row" elements, whereas the header comes from
            ' BuildTableHeaderRow. Cells are placed by the column numbers 1 to 3.
            row = xDoc.CreateElement("Row")
            table.AppendChild(row)
            ch = BuildRowDataElement(1, parm, "")
            row.AppendChild(ch)
            ' Each parameter has its own units, so value and units are both read in current units.
            ch = BuildRowDataElement(2, FormatValue(datum.value("CurrentUnits")), "")
            row.AppendChild(ch)
            ch = BuildRowDataElement(3, datum.units("CurrentUnits"), "")
            row.AppendChild(ch)
        Next

        ' Widths are set only after every row exists, so all rows are in the table when SetWidth
        ' runs.
        SetWidth(table)
    End Sub

End Class
