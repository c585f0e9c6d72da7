
' Builds the end-condition rows of a report by reading a step's settings from ControlContext
' through a route path and appending one XML data element per setting to tab. In single-trigger
' mode it reads the chosen end condition and then follows it to either a duration or one trigger's
' location, variable, component, condition and threshold. In multi-trigger mode it writes a
' duration and then repeats the same trigger rows for each numbered trigger, addressing every
' setting by an indexed path. Rows are appended in the order they are read, so report order
' follows the branching, and the selected strings decide which later settings are read at all.
Partial Class Reporter

    ''' <summary>
    ''' tab receives every appended element, and route is the path of the step whose settings are
    ''' read. multiTrigger selects the indexed-path mode instead of the single end-condition mode.
    ''' </summary>
    Private Sub PopulateEndCondition(ByRef tab As Xml.XmlNode, route As String, multiTrigger As Boolean)

        Dim node As Xml.XmlNode
        ' Declared as Object, so the .value reads below are late-bound and resolve whatever the
        ' returned settings object exposes at run time.
        Dim scarg As Object
        Dim tempstr As String

        If Not multiTrigger Then

            ' Single-trigger mode: the end-condition selection decides which of the branches below
            ' run.
            scarg = ControlContext.resolve(route).EndCondition
            ' The selected text is saved before scarg is reused, because every later branch test
            ' reads tempstr, not scarg.
            tempstr = scarg.value
            node = BuildDataElement("Step end condition", scarg, False)
            tab.AppendChild(node)
            ' Any end condition other than "Elapsed time" or "Trigger value" leaves the
            ' end-condition row as the only row written.
            If tempstr = "Elapsed time" Then                'Time
                scarg = ControlContext.resolve(route).Duration
                ' Numeric settings such as this duration and the thresholds pass True to
                ' BuildDataElement, while selection settings pass False.
                node = BuildDataElement("Duration", scarg, True)
                tab.AppendChild(node)
            ElseIf tempstr = "Trigger value" Then           'Trigger value
                scarg = ControlContext.resolve(route).TriggerLoc
                tempstr = scarg.value
                node = BuildDataElement("Variable location", scarg, False)
                tab.AppendChild(node)
                ' Condenser, Pot and 2nd condenser need no extra qualifier, so nothing is appended
                ' for them; any location not listed here also adds no row.
                If tempstr = "Condenser" OrElse tempstr = "Pot" OrElse tempstr = "2nd condenser" Then
                ElseIf tempstr = "Distillate receiver" Then
                    scarg = ControlContext.resolve(route).TriggerDistReceiver
                    node = BuildDataElement("Distillate receiver", scarg, False)
                    tab.AppendChild(node)
                ElseIf tempstr = "Side draw receiver" Then
                    scarg = ControlContext.resolve(route).TriggerSDReceiver
                    node = BuildDataElement("Side draw receiver", scarg, False)
                    tab.AppendChild(node)
                ElseIf tempstr = "Stage" Then
                    scarg = ControlContext.resolve(route).TriggerStage
                    node = BuildDataElement("Stage", scarg, False)
                    tab.AppendChild(node)
                End If
                ' tempstr is overwritten with the trigger variable here, so the component test and
                ' the Select below depend on the variable, not on the location.
                scarg = ControlContext.resolve(route).Trigger
                tempstr = scarg.value
                node = BuildDataElement("Variable", scarg, False)
                tab.AppendChild(node)
                ' A Component row is written only for the six composition variables, since only a
                ' fraction needs to say which component it refers to.
                If tempstr = "Inlet mass fraction" OrElse tempstr = "Inlet mole fraction" OrElse
                        tempstr = "Liquid mass fraction" OrElse tempstr = "Liquid mole fraction" OrElse
                        tempstr = "Overall mass fraction" OrElse tempstr = "Overall mole fraction" Then
                    scarg = ControlContext.resolve(route).TriggerComp
                    node = BuildDataElement("Component", scarg, False)
                    tab.AppendChild(node)
                End If
                ' The Condition row is written for every trigger variable, whether or not a
                ' threshold row follows.
                scarg = ControlContext.resolve(route).TriggerCond
                node = BuildDataElement("Condition", scarg, False)
                tab.AppendChild(node)

                ' Maps the variable to its threshold setting; for example, "Liquid molar holdup"
                ' reads TriggerMoleHold and labels it "Molar holdup". A variable matching no Case
                ' gets no threshold row.
                Select Case tempstr
                    Case "Inlet mass fraction", "Liquid mass fraction", "Overall mass fraction"
                        scarg = ControlContext.resolve(route).TriggerMassFrac
                        node = BuildDataElement("Mass fraction", scarg, True)
                        tab.AppendChild(node)
                    Case "Inlet mole fraction", "Liquid mole fraction", "Overall mole fraction"
                        scarg = ControlContext.resolve(route).TriggerMoleFrac
                        node = BuildDataElement("Mole fraction", scarg, True)
                        tab.AppendChild(node)
                    Case "Total mass holdup", "Liquid mass holdup"
                        scarg = ControlContext.resolve(route).TriggerMassHold
                        node = BuildDataElement("Mass holdup", scarg, True)
                        tab.AppendChild(node)
                    Case "Total molar holdup", "Liquid molar holdup"
                        scarg = ControlContext.resolve(route).TriggerMoleHold
                        node = BuildDataElement("Molar holdup", scarg, True)
                        tab.AppendChild(node)
                    Case "Volume"
                        scarg = ControlContext.resolve(route).TriggerVolume
                        node = BuildDataElement("Volume", scarg, True)
                        tab.AppendChild(node)
                    Case "Temperature", "Inlet temperature"
                        scarg = ControlContext.resolve(route).TriggerTemp
                        node = BuildDataElement("Temperature", scarg, True)
                        tab.AppendChild(node)
                    Case "Pressure"
                        scarg = ControlContext.resolve(route).TriggerPressure
                        node = BuildDataElement("Pressure", scarg, True)
                        tab.AppendChild(node)
                End Select
            End If
        Else
            ' Multi-trigger mode writes no end-condition row, and the duration always comes first,
            ' ahead of all triggers.
            scarg = ControlContext.resolve(route).Duration
            node = BuildDataElement("Duration", scarg, True)
            tab.AppendChild(node)
            ' NTrigger gives the trigger count; with zero or a negative count the loop body never
            ' runs and only the duration row appears.
            Dim tot As Integer = ControlContext.resolve(route).NTrigger.value
            Dim index As Integer
            ' Indices start at 1, matching the indexed paths that ControlContext resolves.
            For index = 1 To tot
                ' Each setting is addressed by a built path; for route "S" and index 2 this
                ' resolves "S.TriggerLoc(2)".
                scarg = ControlContext.resolve(route & ".TriggerLoc(" & index & ")")
                tempstr = scarg.value
                node = BuildDataElement("Variable location", scarg, False)
                tab.AppendChild(node)
                ' Same rule as the empty branch in single mode, written as a negation: the three
                ' listed locations add no qualifier row.
                If Not (tempstr = "Condenser" OrElse tempstr = "Pot" OrElse tempstr = "2nd condenser") Then
                    If tempstr = "Distillate receiver" Then
                        scarg = ControlContext.resolve(route & ".TriggerDistReceiver(" & index & ")")
                        node = BuildDataElement("Distillate receiver", scarg, False)
                        tab.AppendChild(node)
                    ElseIf tempstr = "Side draw receiver" Then
                        scarg = ControlContext.resolve(route & ".TriggerSDReceiver(" & index & ")")
                        node = BuildDataElement("Side draw receiver", scarg, False)
                        tab.AppendChild(node)
                    ElseIf tempstr = "Stage" Then
                        scarg = ControlContext.resolve(route & ".TriggerStage(" & index & ")")
                        node = BuildDataElement("Stage", scarg, False)
                        tab.AppendChild(node)
                    End If
                End If
                ' As in single mode, tempstr now holds the variable, which drives the component
                ' test and the threshold choice.
                scarg = ControlContext.resolve(route & ".Trigger(" & index & ")")
                tempstr = scarg.value
                node = BuildDataElement("Variable", scarg, False)
                tab.AppendChild(node)
                If tempstr = "Inlet mass fraction" OrElse tempstr = "Inlet mole fraction" OrElse
                tempstr = "Liquid mass fraction" OrElse tempstr = "Liquid mole fraction" OrElse
                tempstr = "Overall mass fraction" OrElse tempstr = "Overall mole fraction" Then
                    scarg = ControlContext.resolve(route & ".TriggerComp(" & index & ")")
                    node = BuildDataElement("Component", scarg, False)
                    tab.AppendChild(node)
                End If
                scarg = ControlContext.resolve(route & ".TriggerCond(" & index & ")")
                node = BuildDataElement("Condition", scarg, False)
                tab.AppendChild(node)

                ' This mapping mirrors the single-trigger Select, so a new variable or label must
                ' be added to both to keep the two modes consistent.
                Select Case tempstr
                    Case "Inlet mass fraction", "Liquid mass fraction", "Overall mass fraction"
                        scarg = ControlContext.resolve(route & ".TriggerMassFrac(" & index & ")")
                        node = BuildDataElement("Mass fraction", scarg, True)
                        tab.AppendChild(node)
                    Case "Inlet mole fraction", "Liquid mole fraction", "Overall mole fraction"
                        scarg = ControlContext.resolve(route & ".TriggerMoleFrac(" & index & ")")
                        node = BuildDataElement("Mole fraction", scarg, True)
                        tab.AppendChild(node)
                    Case "Total mass holdup", "Liquid mass holdup"
                        scarg = ControlContext.resolve(route & ".TriggerMassHold(" & index & ")")
                        node = BuildDataElement("Mass holdup", scarg, True)
                        tab.AppendChild(node)
                    Case "Total molar holdup", "Liquid molar holdup"
                        scarg = ControlContext.resolve(route & ".TriggerMoleHold(" & index & ")")
                        node = BuildDataElement("Molar holdup", scarg, True)
                        tab.AppendChild(node)
                    Case "Volume"
                        scarg = ControlContext.resolve(route & ".TriggerVolume(" & index & ")")
                        node = BuildDataElement("Volume", scarg, True)
                        tab.AppendChild(node)
                    Case "Temperature", "Inlet temperature"
                        scarg = ControlContext.resolve(route & ".TriggerTemp(" & index & ")")
                        node = BuildDataElement("Temperature", scarg, True)
                        tab.AppendChild(node)
                    Case "Pressure"
                        scarg = ControlContext.resolve(route & ".TriggerPressure(" & index & ")")
                        node = BuildDataElement("Pressure", scarg, True)
                        tab.AppendChild(node)
                End Select
            Next
        End If

    End Sub

End Class
