' Builds the "Results" XML node for one report point: a ResultPoint header that records when the
' results were taken, followed by one results form for each part of the unit. BuildResults calls
' BuildResultPoint first and appends the forms only when that header's HasResults attribute is
' "True". Which forms appear depends on the batch number, the configuration, the condenser type
' and the reflux drum setting. GetOpStepName picks the operating step that ends latest, for the
' end-of-step header. Every node is created from the shared xDoc, and values are read through
' ControlContext.
Imports AspenCustomModelerLibrary

Imports System.Text.RegularExpressions

Partial Friend Class Reporter

#Region "Data Collection Functions"

    ''' <summary>
    ''' Returns Nothing in two cases: when BuildResultPoint returns Nothing, or when any exception
    ''' is raised inside the Try. In the second case the message and the stack trace are first
    ''' written to the application messages.
    ''' </summary>
    Private Function BuildResults(ByVal rPoint As String) As Xml.XmlNode

        Dim xResultsNode As Xml.XmlNode
        Dim xNode As Xml.XmlNode
        Dim xFormNode As Xml.XmlNode
        Dim configuration As String

        configuration = ControlContext.configuration.value

        Try
            ' ControlContext.UpdateVariables is called before any report value is read, except
            ' when the host application is Aspen Plus.
            If ControlContext.application.appname <> "Aspen Plus" Then
                ControlContext.UpdateVariables()
            End If

            xResultsNode = xDoc.CreateElement("Results")
            xNode = BuildResultPoint(rPoint)
            ' BuildResultPoint returns Nothing for a start-of-run point on any batch other than
            ' the first, so no Results node is produced for it.
            If xNode Is Nothing Then
                Return Nothing
            Else
                xResultsNode.AppendChild(xNode)
            End If

            'Continue on only if this attribute is True since we want to report some results
            If xNode.Attributes("HasResults").InnerText = "True" Then

                ' The multiple-batch initial charge form is added only from batch 2 onward.
                If ControlContext.BatchNumber.value > 1.0 Then
                    xFormNode = BuildMultipleBatchInitialCharge()
                    ' The builders whose results are checked for Nothing may omit their form; the
                    ' others are appended without a check.
                    If xFormNode IsNot Nothing Then xResultsNode.AppendChild(xFormNode)
                End If

                xFormNode = BuildChargeStreamResults()
                If xFormNode IsNot Nothing Then xResultsNode.AppendChild(xFormNode)

                xFormNode = BuildPotResults()
                xResultsNode.AppendChild(xFormNode)

                ' The "Pot" configuration gets no profile, condenser, reflux, distillate or holdup
                ' forms; any other configuration value gets all of them.
                If configuration <> "Pot" Then
                    xFormNode = BuildProfileResults()
                    xResultsNode.AppendChild(xFormNode)

                    xFormNode = BuildCondenserResults()
                    xResultsNode.AppendChild(xFormNode)

                    ' The pattern has no anchors, so any condenser type value that contains "2nd
                    ' condenser" anywhere adds the second condenser form.
                    If Regex.IsMatch(ControlContext.Condenser.condensertype.value, "2nd condenser") Then
                        xFormNode = BuildCondenser2Results()
                        xResultsNode.AppendChild(xFormNode)
                    End If

                    xFormNode = BuildRefluxResults()
                    If xFormNode IsNot Nothing Then xResultsNode.AppendChild(xFormNode)

                    xFormNode = BuildDistillateResults()
                    xResultsNode.AppendChild(xFormNode)

                    xFormNode = BuildHoldupSummaryResults()
                    xResultsNode.AppendChild(xFormNode)
                End If

                xFormNode = BuildControllerResults()
                If xFormNode IsNot Nothing Then xResultsNode.AppendChild(xFormNode)

                xFormNode = BuildOpStepResults()
                If xFormNode IsNot Nothing Then xResultsNode.AppendChild(xFormNode)

                xFormNode = BuildMultipleBatchResults()
                xResultsNode.AppendChild(xFormNode)

            End If

            ' When HasResults is "False", the Results node holds only the ResultPoint header.
            Return xResultsNode

        Catch ex As Exception
            ControlContext.Application.Msg("Error in Reporting (BuildResults): " & ex.Message)
            ' The padding indents the stack trace under the error line in the message window.
            ControlContext.Application.Msg("                             " & ex.StackTrace)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the reflux results form: a Main tab with the reflux splitter results and, when there
    ''' is a reflux drum, a Composition tab for the drum.
    ''' </summary>
    Private Function BuildRefluxResults() As Xml.XmlNode

        Dim xResForm As Xml.XmlNode
        Dim xTab As Xml.XmlNode

        xResForm = BuildResultsForm("Reflux Results")

        xTab = BuildTab("Main")
        xResForm.AppendChild(xTab)
        ' The tab is appended to the form before it is filled, so the populate routine writes into
        ' a node that is already part of the form.
        PopulateRefluxResultsMainTab(xTab)

        ' Drum(1) exists only with a reflux drum.
        If ControlContext.RefluxDrum.value = "Yes" Then
            xTab = BuildTab("Composition")
            xResForm.AppendChild(xTab)
            PopulateDrumCompositionTab(xTab)
        End If

        Return xResForm

    End Function

    ''' <summary>
    ''' Writes the reflux ratio and the reflux and distillate flow rates of the reflux splitter in
    ''' the results basis, once per liquid when the phases are not "Vapor-Liquid".
    ''' </summary>
    Private Sub PopulateRefluxResultsMainTab(ByRef tab As Xml.XmlNode)

        Dim xNode As Xml.XmlNode
        Dim basis As String = ControlContext.ResultsBasis.value
        Dim SystemPhase As String = ControlContext.ValidPhases.value
        Dim flow As String
        Dim liquids As New ArrayList
        Dim labels As New ArrayList
        Dim i As Integer

        ' Any basis other than exactly "Mole" reads the mass flows, e.g. Split.FmRReflux.
        If basis = "Mole" Then
            ' The prefix is joined with "Reflux" or "Dist" and a liquid suffix. For example, a
            ' mole basis with two liquids reads Split.FRReflux1 through Split.FRDist2.
            flow = "Split.FR"
        Else
            flow = "Split.FmR"
        End If

        ' Only the exact value "Vapor-Liquid" gives a single pass with an empty suffix and no
        ' label. Any other phase value gives two passes, for liquid 1 and liquid 2.
        If SystemPhase = "Vapor-Liquid" Then
            liquids.Add("") : labels.Add("")
        Else
            liquids.Add("1") : labels.Add(" liquid 1")
            liquids.Add("2") : labels.Add(" liquid 2")
        End If

        xNode = BuildDataElement("Basis", basis, "")
        tab.AppendChild(xNode)

        ' Each liquid adds three rows in a fixed order: reflux ratio, reflux flow and distillate
        ' flow. With two liquids this gives six rows after Basis.
        For i = 0 To liquids.Count - 1
            xNode = BuildDataElement("Reflux ratio" & labels(i), ControlContext.resolve("Split.RefluxRatio" & liquids(i)), False)
            tab.AppendChild(xNode)
            xNode = BuildDataElement("Reflux flow rate" & labels(i), ControlContext.resolve(flow & "Reflux" & liquids(i)), True)
            tab.AppendChild(xNode)
            xNode = BuildDataElement("Distillate flow rate" & labels(i), ControlContext.resolve(flow & "Dist" & liquids(i)), True)
            tab.AppendChild(xNode)
        Next

    End Sub

    ''' <summary>
    ''' Writes the Basis element, then one reflux drum composition table per block of five
    ''' components (the drum table also has a units column).
    ''' </summary>
    Private Sub PopulateDrumCompositionTab(ByRef tab As Xml.XmlNode)

        ' Components are written in blocks of NCols. For example, 12 components give calls with
        ' StartCol 0, 5 and 10, and the last block starts at component 10 with two left. With zero
        ' components, only the Basis element is written.
        Dim ComponentCount As Integer = ControlContext.ComponentList.components.count
        Dim basis As String = ControlContext.ResultsBasis.value

        Dim StartCol As Integer = 0
        Dim NCols As Integer = 5

        Dim xNode As Xml.XmlNode

        xNode = BuildDataElement("Basis", basis, "")
        tab.AppendChild(xNode)
        Do While StartCol < ComponentCount
            ' xNode is the Basis element appended just above, and it is passed to the helper along
            ' with the tab.
            PopulateDrumCompositionTab_(tab, xNode, basis, NCols, StartCol)
            StartCol += NCols
        Loop

    End Sub

    ''' <summary>
    ''' Builds a ResultPoint node holding a ResultDescription with a marker element for the point
    ''' kind, a SimulationTime, a HasResults attribute and, last, a BatchNumber. Any rPoint other
    ''' than SoR, EoR, EoB or EoS is treated as an intermediate point.
    ''' </summary>
    Private Function BuildResultPoint(ByVal rPoint As String) As Xml.XmlNode

        Dim xResultPointNode As Xml.XmlNode
        Dim xNode As Xml.XmlNode
        Dim xNode2 As Xml.XmlNode
        Dim xAttribute As Xml.XmlAttribute
        Dim currOpStepName As String
        Dim currSimTime As Double
        Dim currExecTime As Double
        Dim bMultipleTriggers As Boolean

        xResultPointNode = xDoc.CreateElement("ResultPoint")

        xNode = xDoc.CreateElement("ResultDescription")
        xResultPointNode.AppendChild(xNode)

        Select Case rPoint
            Case "SoR"

                ' A start-of-run point is reported only for batch 1, with a simulation time of
                ' zero.
                If ControlContext.BatchNumber.value = 1 Then
                    xNode2 = xDoc.CreateElement("StartofRun")
                    xNode.AppendChild(xNode2)
                    xAttribute = xDoc.CreateAttribute("HasResults")
                    xAttribute.InnerText = "True"
                    xResultPointNode.Attributes.Append(xAttribute)
                    xNode = xDoc.CreateElement("SimulationTime")
                    ' The Double is assigned to InnerText by implicit conversion, not through
                    ' FormatValue.
                    xNode.InnerText = 0.0#
                    xResultPointNode.AppendChild(xNode)
                Else
                    Return Nothing
                End If

            Case "EoR"
                xNode2 = xDoc.CreateElement("EndofRun")
                xNode.AppendChild(xNode2)

                xNode = xDoc.CreateElement("SimulationTime")
                ' The ACM simulation time is used when ACMObject is set, and CurrentTime
                ' otherwise. That time is added to TimeAtEndOfBatch, so 2.5 plus 1.0 gives 3.5.
                If Not ACMObject Is Nothing Then
                    currSimTime = ACMObject.Simulation.Time
                Else
                    currSimTime = ControlContext.CurrentTime.value
                End If
                currExecTime = ControlContext.TimeAtEndOfBatch.value + currSimTime
                xNode.InnerText = FormatValue(currExecTime)

                xResultPointNode.AppendChild(xNode)

                ' Outside Aspen Plus, setting bReportBatch or bReportOpStep marks this point
                ' HasResults "False" with a description, so BuildResults adds no forms.
                ' bReportBatch is checked first.
                If ControlContext.Application.AppName <> "Aspen Plus" Then
                    'Only make a minor distinction w/r/t reporting 
                    If bReportBatch Then
                        xAttribute = xDoc.CreateAttribute("HasResults")
                        xAttribute.InnerText = "False"
                        xResultPointNode.Attributes.Append(xAttribute)
                        xAttribute = xDoc.CreateAttribute("Description")
                        xAttribute.InnerText = "Results reported for last batch"
                        xResultPointNode.Attributes.Append(xAttribute)
                    ElseIf bReportOpStep Then
                        xAttribute = xDoc.CreateAttribute("HasResults")
                        xAttribute.InnerText = "False"
                        xResultPointNode.Attributes.Append(xAttribute)
                        xAttribute = xDoc.CreateAttribute("Description")
                        xAttribute.InnerText = "Results reported for last step"
                        xResultPointNode.Attributes.Append(xAttribute)
                    Else
                        xAttribute = xDoc.CreateAttribute("HasResults")
                        xAttribute.InnerText = "True"
                        xResultPointNode.Attributes.Append(xAttribute)
                    End If
                Else
                    xAttribute = xDoc.CreateAttribute("HasResults")
                    xAttribute.InnerText = "True"
                    xResultPointNode.Attributes.Append(xAttribute)
                End If

            Case "EoB"
                xNode2 = xDoc.CreateElement("EndofBatch")
                xNode.AppendChild(xNode2)
                xNode = xDoc.CreateElement("SimulationTime")
                ' End of batch uses CurrentTotalTime directly and does not add TimeAtEndOfBatch.
                currExecTime = ControlContext.CurrentTotalTime.value
                xNode.InnerText = FormatValue(currExecTime)
                xResultPointNode.AppendChild(xNode)
                If ControlContext.Application.Appname <> "Aspen Plus" Then
                    ' Here only bReportOpStep suppresses the forms; bReportBatch is not checked.
                    If bReportOpStep Then
                        'Only make a minor distinction w/r/t reporting 
                        xAttribute = xDoc.CreateAttribute("HasResults")
                        xAttribute.InnerText = "False"
                        xResultPointNode.Attributes.Append(xAttribute)
                        xAttribute = xDoc.CreateAttribute("Description")
                        xAttribute.InnerText = "Results reported for last step"
                        xResultPointNode.Attributes.Append(xAttribute)
                    Else
                        xAttribute = xDoc.CreateAttribute("HasResults")
                        xAttribute.InnerText = "True"
                        xResultPointNode.Attributes.Append(xAttribute)
                    End If
                Else
                    xAttribute = xDoc.CreateAttribute("HasResults")
                    xAttribute.InnerText = "True"
                    xResultPointNode.Attributes.Append(xAttribute)
                End If

            Case "EoS"
                xNode2 = xDoc.CreateElement("EndofOperatingStep")
                xNode.AppendChild(xNode2)
                ' GetOpStepName returns an empty string when no step has a positive end time.
                ' SimulationTime is then left empty.
                currOpStepName = GetOpStepName()
                xNode2 = xDoc.CreateElement("OperatingStepName")
                xNode2.InnerText = currOpStepName
                ' OperatingStepName is attached to ResultPoint itself, not inside
                ' ResultDescription.
                xResultPointNode.AppendChild(xNode2)
                xAttribute = xDoc.CreateAttribute("HasResults")
                xAttribute.InnerText = "True"
                xResultPointNode.Attributes.Append(xAttribute)
                xNode = xDoc.CreateElement("SimulationTime")
                xResultPointNode.AppendChild(xNode)
                ' The step's EndTime is added to the time at the end of the last batch. For
                ' example, 10.0 plus a step ending at 3.0 gives 13.0.
                currExecTime = ControlContext.TimeAtEndOfBatch.value 'The end of the last batch
                If currOpStepName <> "" Then
                    ' This uses the same path rule as GetOpStepName. A step named Heat resolves as
                    ' OpStepModel("Heat") when SUPPORTMULTIPLETRIGGERS is "Yes", and as
                    ' OpStep("Heat") otherwise.
                    bMultipleTriggers = (ControlContext.resolve("SUPPORTMULTIPLETRIGGERS").value = "Yes")
                    Dim stepPath As String
                    If bMultipleTriggers Then
                        stepPath = "OpStepModel(""" & currOpStepName & """)"
                    Else
                        stepPath = "OpStep(""" & currOpStepName & """)"
                    End If
                    currSimTime = ControlContext.resolve(stepPath).EndTime.value
                    currExecTime = currExecTime + currSimTime
                    xNode.InnerText = FormatValue(currExecTime)
                End If

            Case Else
                xNode2 = xDoc.CreateElement("Intermediate")
                xNode.AppendChild(xNode2)

                xNode = xDoc.CreateElement("SimulationTime")
                ' The intermediate time is TimeAtEndOfBatch plus the ACM simulation time, assigned
                ' without FormatValue.
                currSimTime = ACMObject.Simulation.Time
                currExecTime = ControlContext.TimeAtEndOfBatch.value + currSimTime
                xNode.InnerText = currExecTime
                xResultPointNode.AppendChild(xNode)
                xAttribute = xDoc.CreateAttribute("HasResults")
                xAttribute.InnerText = "True"
                xResultPointNode.Attributes.Append(xAttribute)

        End Select

        ' BatchNumber is appended last in every case that does not return early.
        xNode = xDoc.CreateElement("BatchNumber")
        xNode.InnerText = ControlContext.BatchNumber.value
        xResultPointNode.AppendChild(xNode)

        Return xResultPointNode

    End Function

    ''' <summary>
    ''' Returns the name of the operating step with the greatest EndTime. Because the comparison is
    ''' strict and starts from zero, ties keep the earlier step, and steps ending at zero or earlier
    ''' are never chosen. For example, A at 2.0, B at 5.0 and C at 5.0 returns B.
    ''' </summary>
    Private Function GetOpStepName() As String

        Dim xOpStepList As Object

        xOpStepList = ControlContext.OpSteps.value
        Dim currOpStepName As String
        Dim currExecTime As Double
        Dim maxExecTime As Double = 0.0#
        Dim maxExecTimeOpStepName As String = ""

        Dim bMultipleTriggers As Boolean = (ControlContext.resolve("SUPPORTMULTIPLETRIGGERS").value = "Yes")

        ' Each element of the OpSteps value is taken as a step name string.
        For Each currOpStepName In xOpStepList

            Dim stepPath As String
            If bMultipleTriggers Then
                stepPath = "OpStepModel(""" & currOpStepName & """)"
            Else
                stepPath = "OpStep(""" & currOpStepName & """)"
            End If

            currExecTime = ControlContext.resolve(stepPath).EndTime.value
            If currExecTime > maxExecTime Then
                maxExecTime = currExecTime
                maxExecTimeOpStepName = currOpStepName
            End If
        Next

        Return maxExecTimeOpStepName

    End Function

#End Region

End Class
