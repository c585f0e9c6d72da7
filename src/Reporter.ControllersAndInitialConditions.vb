' Builds the controller and initial-conditions sections of an XML report from values held in
' ControlContext. BuildControllers first lays out one Controller node per user controller, then
' finds each node by name and fills it with a Connections tab and a Parameters tab.
' BuildInitialConditions returns a new input form whose set of tabs depends on the chosen initial
' condition and on whether any side-draw receivers exist. Each populate routine reads a context
' value, wraps it with BuildDataElement and appends it to its tab, so the order of the calls fixes
' the order of the rows. Option Strict Off lets controllers, parameters and values be held as
' Object, with their members resolved at run time.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.XPath

Partial Friend Class Reporter
    ''' <summary>
    ''' BuildNodes runs before the loop, and the loop then looks up each controller's node by name
    ''' with FindNode to attach its tabs.
    ''' </summary>
    Private Sub BuildControllers(ByRef head As XmlNode)
        Dim cnode, t As XmlNode
        Dim userControllers As Object = ControlContext.UserControllers.value
        BuildNodes(head, "UserControllers", "Controller", "ControllersValid", False)
        Dim cont As String
        ' The collection is indexed from 1 to count. When there are no user controllers the loop
        ' body never runs and no tabs are added.
        For ci As Integer = 1 To userControllers.count
            cont = userControllers(ci)
            cnode = FindNode(cont, "Controller", head)
            t = BuildTab("Connections")
            cnode.AppendChild(t)
            PopulateConnections(t, cont)
            t = BuildTab("Parameters")
            cnode.AppendChild(t)
            PopulateParameters(t, cont)
        Next
    End Sub
    ''' <summary>
    ''' Rows are emitted in a fixed order, but which rows appear depends on the PV type and the
    ''' output location. Regex.IsMatch with a literal pattern works as a case-sensitive substring
    ''' test. For example, a PV type containing "fraction" adds both a phase row and a component
    ''' row. A PV type containing "Stage" adds the stage row.
    ''' </summary>
    Private Sub PopulateConnections(ByRef tab As XmlNode, ByVal cName As String)
        Dim cPar, cController, pvTypeVal As Object
        Dim element As XmlNode
        Dim PVType, validphases As String
        cPar = ControlContext.ContParam(cName)
        cController = ControlContext.cont(cName)
        validphases = ControlContext.ValidPhases.value
        pvTypeVal = cPar.PVType
        PVType = pvTypeVal.value

        element = BuildDataElement("Process variable type", pvTypeVal, False)
        tab.AppendChild(element)
        element = BuildDataElement("Process variable set point", cController.SP(), True)
        tab.AppendChild(element)
        If Regex.IsMatch(PVType, "Stage") Then
            element = BuildDataElement("Process variable stage", cPar.PVStage, False)
            tab.AppendChild(element)
        End If
        ' The phase row appears for any fraction type. For "Reflux ratio" it appears only when
        ' ValidPhases is anything other than "Vapor-Liquid". Both operands are plain comparisons,
        ' so Or evaluating both sides has no side effects.
        If Regex.IsMatch(PVType, "fraction") Or (PVType = "Reflux ratio" And validphases <> "Vapor-Liquid") Then
            element = BuildDataElement("Process variable phase", cPar.PVPhase, False)
            tab.AppendChild(element)
        End If
        If Regex.IsMatch(PVType, "fraction") Then
            element = BuildDataElement("Process variable component", cPar.PVComp, False)
            tab.AppendChild(element)
        End If

        ' The location is read once as a string and reused for the Select Case and for the reflux
        ' test further down.
        Dim OPLoc As Object = cPar.OPLoc
        Dim opLocation As String = OPLoc.value
        element = BuildDataElement("Output variable location", OPLoc, False)
        tab.AppendChild(element)
        ' Condenser, 2nd condenser and Reflux splitter add no extra row, and neither does a
        ' location that matches none of the cases. The other locations add exactly one
        ' location-specific row.
        Select Case opLocation
            Case "Condenser", "2nd condenser"
            Case "Reflux splitter"
            Case "Charge stream"
                element = BuildDataElement("Output variable charge stream", cPar.OPCharge, False)
                tab.AppendChild(element)
            Case "Side draw"
                element = BuildDataElement("Output variable side draw", cPar.OPSDraw, False)
                tab.AppendChild(element)
            Case "Jacket", "Coils", "External exchanger"
                element = BuildDataElement("Output variable heating/cooling", cPar.OPHTMode, False)
                tab.AppendChild(element)
        End Select

        element = BuildDataElement("Output variable type", cPar.OPType, False)
        tab.AppendChild(element)
        ' The substring test matches "Reflux splitter". That location gets an output phase row
        ' unless ValidPhases is "Vapor-Liquid".
        If Regex.IsMatch(opLocation, "Reflux") And validphases <> "Vapor-Liquid" Then
            element = BuildDataElement("Output variable phase", cPar.OPPhase, False)
            tab.AppendChild(element)
        End If
    End Sub
    ''' <summary>
    ''' Every row here is unconditional. The third argument to BuildDataElement is True for the
    ''' range limits, the times and the measurement lag, and False for gain, action and PV tracking.
    ''' </summary>
    Private Sub PopulateParameters(ByRef tab As XmlNode, ByVal cName As String)
        Dim cPar, cController As Object
        Dim element As XmlNode
        cPar = ControlContext.ContParam(cName)
        cController = ControlContext.cont(cName)
        element = BuildDataElement("Process variable range minimum", cController.PVMin, True)
        tab.AppendChild(element)
        element = BuildDataElement("Process variable range maximum", cController.PVMax, True)
        tab.AppendChild(element)
        element = BuildDataElement("Output variable range minimum", cController.OPMin, True)
        tab.AppendChild(element)
        element = BuildDataElement("Output variable range maximum", cController.OPMax, True)
        tab.AppendChild(element)
        element = BuildDataElement("Gain", cController.Gain, False)
        tab.AppendChild(element)
        element = BuildDataElement("Integral time", cController.IntegralTime, True)
        tab.AppendChild(element)
        element = BuildDataElement("Derivative time", cController.DerivTime, True)
        tab.AppendChild(element)
        element = BuildDataElement("Measurement lag", cController.PVFilter, True)
        tab.AppendChild(element)
        element = BuildDataElement("Action", cController.Action, False)
        tab.AppendChild(element)
        element = BuildDataElement("Set Point tracks PV when controller is in manual mode", cController.PVtrack, False)
        tab.AppendChild(element)

    End Sub
    ''' <summary>
    ''' The Main and Distillate Receivers tabs are always added. The Initial Charge and Receiver
    ''' Recycle tabs sit between them only for the two charge-based conditions. The Side Draw
    ''' Receivers tab comes last and only when it is needed.
    ''' </summary>
    Private Function BuildInitialConditions() As XmlNode
        Dim node1, tab As XmlNode
        Dim initialCond As String = ControlContext.InitialCond.value
        node1 = BuildInputForm("Initial Conditions", "")
        tab = BuildTab("Main")
        node1.AppendChild(tab)
        PopulateInitialConditionsMainTab(tab)
        ' When the condition is "Empty", or any value other than these two, the charge and recycle
        ' tabs are skipped entirely.
        If initialCond = "Total reflux" Or initialCond = "Initial charge" Then
            tab = BuildTab("Initial Charge")
            node1.AppendChild(tab)
            PopulateInitialChargeTab(tab)
            tab = BuildTab("Receiver Recycle")
            node1.AppendChild(tab)
            PopulateReceiverRecycleTab(tab)
        End If
        tab = BuildTab("Distillate Receivers")
        node1.AppendChild(tab)
        PopulateDistillateReceiversTab(tab)
        Dim sdrec As Object = ControlContext.SDRec.value
        ' SDRec is late-bound and is assumed to expose count. With zero side-draw receivers the
        ' tab is omitted.
        If sdrec.count > 0 Then
            tab = BuildTab("Side Draw Receivers")
            node1.AppendChild(tab)
            PopulateSideDrawReceiversTab(tab)
        End If
        Return node1
    End Function
    Private Sub PopulateInitialConditionsMainTab(ByRef tab As XmlNode)
        Dim initialCond As String
        Dim element As XmlNode
        Dim initval As Object
        initval = ControlContext.InitialCond
        initialCond = initval.value
        element = BuildDataElement("Initial condition", initval, False)
        tab.AppendChild(element)
        ' The drum volume fraction row needs all three conditions: a reflux drum, calculated
        ' pressure holdups and total reflux. AndAlso stops at the first one that fails.
        If ControlContext.RefluxDrum.value = "Yes" AndAlso ControlContext.PressureHoldups.value = "Calculated" AndAlso initialCond = "Total reflux" Then
            initval = ControlContext.DrumVolFracInitial
            element = BuildDataElement("Initial drum liquid volume fraction", initval, False)
            tab.AppendChild(element)
        End If
        ' Only the "Empty" condition adds the inert component and the initial temperature and
        ' pressure rows.
        If initialCond = "Empty" Then
            initval = ControlContext.Inert
            element = BuildDataElement("Inert component", initval, False)
            tab.AppendChild(element)
            initval = ControlContext.TInitial1
            element = BuildDataElement("Initial temperature", initval, True)
            tab.AppendChild(element)
            initval = ControlContext.PInitial1
            element = BuildDataElement("Initial pressure", initval, True)
            tab.AppendChild(element)
        End If
    End Sub
    ''' <summary>
    ''' The composition basis picks the source values. Mass-frac uses the Mm and Zm values, while
    ''' Mole-frac uses the M and Z values. A fractional basis adds a total row plus a component
    ''' table. A holdup basis adds only a component table, built with True as its last argument.
    ''' </summary>
    Private Sub PopulateInitialChargeTab(ByRef tab As XmlNode)
        Dim compBasis As String
        Dim initVal As Object
        Dim initialChargeType As Object
        Dim element As XmlNode
        initVal = ControlContext.Pot.CompBasis
        compBasis = initVal.value
        element = BuildDataElement("Composition basis", initVal, False)
        tab.AppendChild(element)
        Select Case compBasis
            Case "Mass-frac"
                ' The charge type decides between the initial and fresh variants. Any other charge
                ' type leaves the tab with just the basis row.
                initialChargeType = ControlContext.InitialChargeType.value
                If initialChargeType = "Total initial charge" Then
                    initVal = ControlContext.Pot.MmInitial
                    element = BuildDataElement("Total initial charge", initVal, True)
                    tab.AppendChild(element)
                    BuildComponentsTable(tab, "Pot.ZmInitial", "Fresh Charge Composition", False)
                End If
                If initialChargeType = "Total fresh charge" Then
                    initVal = ControlContext.Pot.MmFresh
                    element = BuildDataElement("Total fresh charge", initVal, True)
                    tab.AppendChild(element)
                    BuildComponentsTable(tab, "Pot.ZmFresh", "Fresh Charge Composition", False)
                End If
            Case "Mole-frac"
                initialChargeType = ControlContext.InitialChargeType.value
                If initialChargeType = "Total initial charge" Then
                    initVal = ControlContext.Pot.MInitial
                    element = BuildDataElement("Total initial charge", initVal, True)
                    tab.AppendChild(element)
                    BuildComponentsTable(tab, "Pot.ZInitial", "Fresh Charge Composition", False)
                End If
                If initialChargeType = "Total fresh charge" Then
                    initVal = ControlContext.Pot.MFresh
                    element = BuildDataElement("Total fresh charge", initVal, True)
                    tab.AppendChild(element)
                    BuildComponentsTable(tab, "Pot.ZFresh", "Fresh Charge Composition", False)
                End If
            ' Holdup bases add no total row, because only the per-component fresh holdups are
            ' tabulated.
            Case "Mass-holdup"
                BuildComponentsTable(tab, "Pot.MmcFresh", "Fresh Charge Composition", True)
            Case "Mole-holdup"
                BuildComponentsTable(tab, "Pot.McFresh", "Fresh Charge Composition", True)
        End Select
    End Sub
End Class
