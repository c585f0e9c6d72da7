' Writes the receiver and charge stream sections of the report as XML nodes, reading every value
' from ControlContext, often by building a text address and passing it to resolve. The recycle tab
' lists which distillate receivers (by 1-based number) and side draw receivers (by name) have
' their final contents added to the next batch's initial charge. The distillate and side draw tab
' routines add one child tab per receiver with its composition basis and initial charge data.
' BuildChargeStreams first builds the charge stream nodes under the head node, then finds each one
' by name and fills a "Main" tab for it.
Partial Friend Class Reporter

#Region " Receiver Populates "

#Region " Receiver Recycle Populate "
    Private Sub PopulateReceiverRecycleTab(ByRef tab As Xml.XmlNode)
        Dim node As Xml.XmlNode
        Dim objectName, receiverList As String
        Dim index As Integer
        Dim address As String = String.Empty
        Dim result As Object
        Dim recDist As Boolean

        '1) Add contents of receivers to next batch
        '----------------------------------------
        node = BuildDataElement("Add receivers final contents to next batch initial charge", "", "")
        tab.AppendChild(node)

        '1.1 distillate receivers
        '------------------------
        receiverList = String.Empty
        ' For the "Pot" configuration no distillate receiver element is written at all, while the
        ' side draw element below is always written.
        If ControlContext.Configuration.value <> "Pot" Then
            For index = 1 To ControlContext.NDistRecv.value
                address = "DistRecv(" & index & ").AddToNextBatchIniCharge"
                result = ControlContext.resolve(address)
                recDist = result.value
                If recDist Then
                    ' The first match is written without a separator, so flags true, false, true
                    ' for receivers 1 to 3 give "1, 3".
                    If receiverList.Length = 0 Then
                        receiverList = receiverList & index.ToString
                    Else
                        receiverList = receiverList & ", " & index.ToString
                    End If
                End If
            Next
            ' If no receiver is flagged, the value is an empty string.
            node = BuildDataElement("Distillate receivers", receiverList, "")
            tab.AppendChild(node)
        End If

        '1.2 side draw receivers
        '-----------------------
        receiverList = ""
        ' Here index is reused as a first-item marker rather than a counter: it moves to 2 after
        ' the first flagged name, and every later match gets a ", " prefix, so flagged names A and
        ' B give "A, B".
        index = 1
        For Each objectName In ControlContext.SDRec.value
            ' The doubled quotes put the name inside quotes in the address, so S1 becomes
            ' SDReceivers("S1").AddToNextBatchIniCharge.
            address = "SDReceivers(""" & objectName & """).AddToNextBatchIniCharge"
            result = ControlContext.resolve(address)
            recDist = result.value
            If recDist Then
                If index = 1 Then
                    receiverList = receiverList & objectName
                    index = index + 1
                Else
                    receiverList = receiverList & ", " & objectName
                End If
            End If
        Next
        node = BuildDataElement("Side draw receivers", receiverList, "")
        tab.AppendChild(node)

    End Sub
#End Region

#Region " Distillate Receivers Tab Populates "
    Private Sub PopulateDistillateReceiversTab(ByRef topTab As Xml.XmlNode)
        Dim recNode, node As Xml.XmlNode
        Dim result As Object
        ' The basis is read once, so every receiver tab shows the same basis and follows the same
        ' branch below.
        Dim compBasis As String = ControlContext.DistRecCompBasis.value
        Dim address As String
        Dim receiverCount As Integer = ControlContext.NDistRecv.value
        Dim index As Integer

        For index = 1 To receiverCount
            ' Add receiver tab
            '-----------------
            recNode = BuildTab("Receiver " & index.ToString)
            topTab.AppendChild(recNode)

            '1) Composition Basis
            '--------------------
            node = BuildDataElement("Composition basis", compBasis, "")
            recNode.AppendChild(node)


            ' Initial Charge to be made using results from Previous Batch
            '------------------------------------------------------------
            address = "DistRecv(" & index.ToString & ")"
            ' The "update from previous results" setting is shown only for receivers whose
            ' contents are not carried into the next batch.
            If Not ControlContext.resolve(address).AddToNextBatchIniCharge.value Then
                result = ControlContext.resolve(address).UpdateIniValuesFromResults
                node = BuildDataElement("Update initial values from previous batch results", result, False)
                recNode.AppendChild(node)
            End If

            ' The fraction bases write a total charge plus a composition table. The holdup bases
            ' write only the per-component table, with True as the last argument. Any other basis
            ' value writes no charge data beyond the basis and the optional update flag.
            Select Case compBasis
                Case "Mass-frac"
                    ' 2.a) Total mass Charge
                    '-----------------------
                    result = ControlContext.resolve(address).MmInitial
                    node = BuildDataElement("Total initial charge", result, True)
                    recNode.AppendChild(node)

                    ' 2.b) Composition table
                    '-----------------------
                    address = address & ".ZmInitial"
                    BuildComponentsTable(recNode, address, "Initial Composition", False)

                Case "Mole-frac"
                    ' 2.a) Total mole Charge
                    '-----------------------
                    result = ControlContext.resolve(address).MInitial
                    node = BuildDataElement("Total initial charge", result, True)
                    recNode.AppendChild(node)

                    ' 2.b) Composition table
                    '-----------------------
                    address = address & ".ZInitial"
                    BuildComponentsTable(recNode, address, "Initial Composition", False)

                Case "Mass-holdup"
                    ' 2.b) Composition table
                    '-----------------------
                    address = address & ".MmcInitial"
                    BuildComponentsTable(recNode, address, "Initial Composition", True)

                Case "Mole-holdup"
                    ' 2.b) Composition table
                    '-----------------------
                    address = address & ".McInitial"
                    BuildComponentsTable(recNode, address, "Initial Composition", True)

            End Select

        Next
    End Sub
#End Region

#Region " Side Draw Receivers Tab Populates "
    Private Sub PopulateSideDrawReceiversTab(ByRef topTab As Xml.XmlNode)
        Dim receivers As Object = ControlContext.SDRec.value
        Dim name As String
        Dim recNode, node As Xml.XmlNode
        Dim result As Object
        ' Side draw tabs show and branch on the same basis setting as the distillate receivers.
        Dim compBasis As String = ControlContext.DistRecCompBasis.value
        Dim address As String

        'Main Tab
        '--------
        For Each name In receivers
            ' Add receiver tab
            '-----------------
            recNode = BuildTab("Receiver " & name)
            topTab.AppendChild(recNode)

            '1) Composition Basis
            '--------------------
            node = BuildDataElement("Composition basis", compBasis, "")
            recNode.AppendChild(node)


            '2) Initial Charge to be made using results from Previous Batch
            '--------------------------------------------------------------
            address = "SDReceivers(""" & name & """)"
            ' The address is resolved again for each property read, rather than once per receiver.
            If Not ControlContext.resolve(address).AddToNextBatchIniCharge.value Then
                result = ControlContext.resolve(address).UpdateIniValuesFromResults
                node = BuildDataElement("Update initial values from previous batch results", result, False)
                recNode.AppendChild(node)
            End If

            ' The branches match the distillate tab: fraction bases give a total plus a table,
            ' holdup bases give a table only, and an unmatched basis adds nothing here.
            Select Case compBasis
                Case "Mass-frac"
                    ' 2.a) Total mass Charge
                    '-----------------------
                    result = ControlContext.resolve(address).MmInitial
                    node = BuildDataElement("Total initial charge", result, True)
                    recNode.AppendChild(node)

                    ' 2.b) Composition table
                    '-----------------------
                    address = address & ".ZmInitial"
                    BuildComponentsTable(recNode, address, "Initial Composition", False)

                Case "Mole-frac"
                    ' 2.a) Total mole Charge
                    '-----------------------
                    result = ControlContext.resolve(address).MInitial
                    node = BuildDataElement("Total initial charge", result, True)
                    recNode.AppendChild(node)

                    ' 2.b) Composition table
                    '-----------------------
                    address = address & ".ZInitial"
                    BuildComponentsTable(recNode, address, "Initial Composition", False)

                Case "Mass-holdup"
                    ' 2.b) Composition table
                    '-----------------------
                    address = address & ".MmcInitial"
                    BuildComponentsTable(recNode, address, "Initial Composition", True)

                Case "Mole-holdup"
                    ' 2.b) Composition table
                    '-----------------------
                    address = address & ".McInitial"
                    BuildComponentsTable(recNode, address, "Initial Composition", True)

            End Select
        Next
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Fills the charge stream part of the report under head, giving each stream a "Main" tab.
    ''' </summary>
    Private Sub BuildChargeStreams(ByRef head As Xml.XmlNode)
        Dim node As Xml.XmlNode
        Dim tab As Xml.XmlNode
        Dim chrgStrm As Object
        Dim chrgStrmName As String
        Dim index As Integer

        chrgStrm = ControlContext.ChargeStreams.value
        ' Runs before the loop, which looks up each stream's node under head by the stream name
        ' and the same "Charge Stream" label.
        BuildNodes(head, "ChargeStreams", "Charge Stream", "ChargeStreamsValid", False)

        ' The stream collection is read with indexes from 1 to count. An empty collection adds no
        ' tabs.
        For index = 1 To chrgStrm.count
            chrgStrmName = chrgStrm(index)
            node = FindNode(chrgStrmName, "Charge Stream", head)
            tab = BuildTab("Main")
            ' The tab is attached to the stream node before PopulateChargeStreamMainTab fills it
            ' with that stream's data.
            node.AppendChild(tab)
            PopulateChargeStreamMainTab(tab, chrgStrmName)
        Next

    End Sub

End Class
