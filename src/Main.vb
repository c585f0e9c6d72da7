Imports System.Runtime.InteropServices

''' <summary>
''' The host creates this class through COM by this GUID and ProgId, so changing either breaks
''' existing registrations.
''' </summary>
<Guid("7BAC9B5E-C309-4983-A618-0490EC933D06"), ProgId("BSPCycleManager380.Main")> _
Public Class Main
    Implements AspenCustomModelerLibrary.IAspenModelerEvents
    Private oApp As AspenCustomModelerLibrary.AspenCustomModeler
    Private oSim As AspenCustomModelerLibrary.AspenModelerSimulation
    Private oFlow
    Private bEndBatch As Boolean
    Private bStartBatch As Boolean
    Private bDebugOn As Boolean
    'Reporting variables
    Private cReporters As SortedList = New SortedList
    Private bEoS As Boolean = False, bEoB As Boolean = False, bEoR As Boolean = False

    Private bACMInit As Boolean = False

    'private boolean to indicate when in OnNewBlock event
    Private bInOnNewBlockEvent As Boolean = False
    Private bDocumentOpen As Boolean = False

    'Move variable to public for use in batchsep control block
    Public WriteOnly Property DebugOn() As Boolean
        Set(ByVal Value As Boolean)
            bDebugOn = Value
        End Set
    End Property

    Public Class DebugUtils
        ''' <summary>
        ''' DllImport supplies the body, so the empty function calls msvcrt's _controlfp directly.
        ''' </summary>
        <DllImport("msvcrt.dll", EntryPoint:="_controlfp", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Function _controlfp(ByVal IN_New As Integer, ByVal IN_Mask As Integer) As Integer
            'use controlfp to turn off floating point exception
        End Function
    End Class 'debugutils

    ' BatchSep uses this variable so BS will work with ACM or Custom Modeler.
    Public Property Application() As Object
        Get
            Return oApp
        End Get
        Set(ByVal value As Object)
            ' The old host is torn down before rebinding to nothing or to another host. The sink is
            ' removed while oApp is still set, because removal needs it.
            If Not value Is oApp And Not oApp Is Nothing Then
                'if running in an unload event, want to make sure this object isn't referenced from outside
                'Needs to be set to nothing to make sure there aren't extra references after running in ACM
                oFlow = Nothing
                oSim = Nothing
                If bEventSinkAdded Then
                    oApp.RemoveEventSink(Me)
                    bEventSinkAdded = False
                End If
                oApp = Nothing
                GC.Collect()
            End If

            oApp = value
            ' oApp should be set when called from the onStepOK event,
            ' or maybe other events.  Don't trust that it's the same as the ACM application,
            ' since it may be called from KPA, for example.
            If Not oApp Is Nothing Then
                ' oSim is read before the document flag is set. OnRunPaused does nothing while
                ' bDocumentOpen is False.
                oSim = oApp.Simulation
                ' Get the flowsheet
                oFlow = oSim.Flowsheet
                If Not oSim Is Nothing Then bDocumentOpen = True
                ' The flag keeps a single event sink registration per host.
                If Not bEventSinkAdded Then
                    oApp.AddEventSink(Me)
                    bEventSinkAdded = True
                End If
                ' Add reporting to each batch sep
                Dim blocks = oFlow.Blocks

                ' Each BatchSep gets its file name checked and a reporter. A block that already
                ' has a reporter only produces the duplicate-key message.
                For Each blk In blocks
                    If blk.TypeName = "BatchSep" Then
                        'ensure report file name property is set on each block
                        Call EnsureReportFileName(blk)

                        'Pass the block in as the control context
                        CreateReporter(blk)
                    End If
                Next
            End If
        End Set
    End Property

    ' BatchSep no longer knows about this object.  This property is set just
    ' to minimize changes for existing callers
    Private oBlock
    Private bEventSinkAdded As Boolean = False

    Public Sub New()
        bDebugOn = False
    End Sub

    Public Property Block() As Object
        Get
            Return oBlock
        End Get
        Set(ByVal value As Object)
            If value Is Nothing And Not oBlock Is Nothing Then
                'make sure these arent lying around anymore
                oBlock = Nothing
                If bEventSinkAdded Then
                    oApp.RemoveEventSink(Me)
                    bEventSinkAdded = False
                End If
                oApp = Nothing
                GC.Collect()
            End If

            oBlock = value
            'Pass the block in as the control context
            If Not oBlock Is Nothing Then
                CreateReporter(oBlock)
            End If
        End Set
    End Property

    Private Sub CreateReporter(ByVal blk)
        Try
            ' Set the default report file name
            'if we're in onNewBlock need to turn check fpu
            If bInOnNewBlockEvent Then
                ' The result is not used. The flag is cleared right after, so this runs at most
                ' once per OnNewBlock event. msvcrt is there only on Windows.
                If Environment.OSVersion.Platform = PlatformID.Win32NT Then DebugUtils._controlfp(&H8001F, &H10)
                bInOnNewBlockEvent = False
            End If
            Dim r As New Reporter
            r.ACMObject = oApp
            r.ControlContext = blk ' aspenACM.ReportParentBlockVariable

            ' SortedList.Add throws on a duplicate name, so a second call for the same block keeps
            ' the first reporter and only writes the message below. A list released by
            ' CloseReport, OnOpened, OnNew or OnHasQuit is rebuilt.
            If cReporters Is Nothing Then cReporters = New SortedList
            cReporters.Add(blk.Name, r)
        Catch er As Exception
            If Not oApp Is Nothing Then
                oApp.Msg("Error while creating reporter: " & er.Message)
                oApp.Msg("                                    " & er.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Only the first BatchSep on the flowsheet gets a reporter here. This is the lazy path used by
    ''' the BS* user events.
    ''' </summary>
    Private Sub CreateReporter()
        Dim ablock = Nothing
        Try
            Dim aBlocks = oApp.Simulation.Flowsheet.blocks

            For Each ablock In aBlocks
                If ablock.TypeName = "BatchSep" Then Exit For
            Next
            If ablock Is Nothing Then Exit Sub

            ''ensure report file name property is set properly
            Call EnsureReportFileName(ablock)

            Dim r As New Reporter
            r.ACMObject = oApp
            r.ControlContext = ablock

            ' The list can be Nothing after CloseReport, OnOpened, OnNew or OnHasQuit, so it is
            ' rebuilt here.
            If cReporters Is Nothing Then cReporters = New SortedList
            cReporters.Add(ablock.Name, r)
        Catch er As Exception
            If Not oApp Is Nothing Then
                oApp.Msg("Error while creating reporter: " & er.Message)
                oApp.Msg("                                    " & er.StackTrace)
            End If
        End Try
    End Sub

    Private Sub EnsureReportFileName(ByVal blk)
        'make sure report file exists
        Dim sName As String = oApp.ActiveDocument.Name
        ' The default report file name is reset on every BatchSep, not only on blk.
        SetDefaultReportFileName(sName)
        Dim sReportFile As String = blk.ReportFile.value
        Dim sReportFilePath As String = blk.ReportFilePath.value
        ' If no path is given, it is taken from the file entry. For example, "C:\out\r.txt" gives
        ' "C:\out", and the entry is cut to "r.txt" below. A bare file name gives "", and nothing
        ' changes, and so does an empty file entry.
        If (sReportFilePath = "" And sReportFile <> "") Then sReportFilePath = System.IO.Path.GetDirectoryName(sReportFile)
        If (sReportFilePath <> "") Then
            ' A path that is missing on this machine is cleared so the report goes to the problem
            ' location. A path that exists but was only taken from the file entry is copied into
            ' ReportFilePath.
            If Not System.IO.Directory.Exists(sReportFilePath) Then
                oApp.Msg("Report path, " & sReportFilePath & " does not exist on this machine." & ControlChars.NewLine _
                & "Resetting path to problem location")
                blk.ReportFilePath.value = ""
            Else
                If sReportFilePath <> blk.ReportFilePath.value Then _
                blk.ReportFilePath.value = sReportFilePath
            End If
            'SEP: update report filename in block if filename entry contains path
            If sReportFile <> System.IO.Path.GetFileName(sReportFile) Then
                blk.ReportFile.value = System.IO.Path.GetFileName(sReportFile)
            End If
        End If
    End Sub

    Private Sub SetDefaultReportFileName(ByVal sPath As String)
        ' The caller may pass either a bare document name or a full path. Both give the same base
        ' name, for example "C:\p\New.acmf" gives "New".
        Dim sFileName As String = System.IO.Path.GetFileNameWithoutExtension(sPath)
        Dim sNewReportFileName As String
        Dim sReportFormat As String

        ' Get the BatchSeps
        oSim = oApp.Simulation
        oFlow = oSim.Flowsheet
        Dim blocks = oFlow.Blocks

        For Each blk In blocks
            If blk.TypeName = "BatchSep" Then
                sReportFormat = blk.ReportFormat.value
                ' For example, "Column" with format "TXT" becomes "Column.txt". The format is
                ' lower-cased for the extension.
                sNewReportFileName = System.IO.Path.ChangeExtension(sFileName, sReportFormat.ToLower)
                blk.DefaultReportFile.value = sNewReportFileName   ' This resets the default report file
            End If
        Next
    End Sub

    Public Sub OnUserChangedVariable(ByVal sVariableName, ByVal sAttributeName) Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnUserChangedVariable
        If cReporters Is Nothing Then Exit Sub
        If cReporters.Count = 0 Then Exit Sub
        If Not sVariableName.contains("Report") And Not sVariableName.contains("EndTime") Then Exit Sub

        'Check if sVariableName contains the string "Report" or endtime and if so update the reporter object on a corresponding block
        Try
            ' The pattern takes the trailing run of word characters, so "B1.ReportFile" gives
            ' "ReportFile" and the pattern below gives "B1". A dot is not a word character, so
            ' "B1.Sub.ReportFile" still maps to block "B1".
            Dim sProperty As String = System.Text.RegularExpressions.Regex.Match(sVariableName, "(\w*)$").ToString
            Dim sBlock As String = System.Text.RegularExpressions.Regex.Match(sVariableName, "^(\w*)").ToString
            If sBlock = "global" Then Exit Sub

            ' The non-generic SortedList indexer returns Nothing for a missing key, so a block
            ' without a reporter leaves at the next line instead of throwing.
            Dim r As Reporter = cReporters(sBlock)
            If r Is Nothing Then Exit Sub

            Dim ablock = oSim.Flowsheet.resolve(sBlock)
            Dim sNewReportFileName As String
            Select Case sProperty
                Case "ReportEnabled"
                    r.ReportEnabled = ablock.resolve(sProperty).value
                Case "ReportInputs"
                    r.ReportInputs = ablock.resolve(sProperty).value
                Case "ReportResults"
                    r.ReportResults = ablock.resolve(sProperty).value
                Case "ReportFile"
                    r.ReportFile = ablock.resolve(sProperty).value
                Case "ReportFilePath"
                    r.ReportPath = ablock.resolve(sProperty).value
                Case "ReportFormat"
                    Dim sReportFormat As String = ablock.resolve(sProperty).value
                    ' This acts only when the format differs from the one the reporter already
                    ' holds, so setting the same format again renames nothing.
                    If sReportFormat <> r.ReportFormat Then
                        Dim sReportFile As String = ablock.ReportFile.value
                        ' For example, "run1.txt" with format "HTML" becomes "run1.html". The
                        ' block variable is written only when the name actually changes.
                        sNewReportFileName = System.IO.Path.ChangeExtension(sReportFile, sReportFormat.ToLower)
                        If sNewReportFileName <> sReportFile Then ablock.ReportFile.value = sNewReportFileName
                        r.ReportFormat = sReportFormat
                        r.ReportFile = sNewReportFileName   ' This resets the default report file
                    End If
                Case "ReportStartOfRun"
                    r.ReportStart = ablock.resolve(sProperty).value
                Case "ReportEndOfRun"
                    r.ReportEnd = ablock.resolve(sProperty).value
                Case "ReportBatchEnd"
                    r.ReportBatch = ablock.resolve(sProperty).value
                Case "ReportStepEnd"
                    r.ReportStep = ablock.resolve(sProperty).value
                Case "EndTime"
            End Select
        Catch ex As Exception
            If Not oApp Is Nothing Then oApp.Msg("Error in Cycle Manager (OnUserChangedVariable): " & ex.Message)
        End Try
    End Sub

#Region "Public Sub CloseReport()"
    Public Sub CloseReport()
        For Each r As Reporter In cReporters.Values
            r.Dispose()
        Next
        ' After this, reporters exist again only once a BS* user event or the Application setter
        ' recreates them.
        cReporters = Nothing
    End Sub
#End Region

#Region "Public Sub Report()"
    ''' <summary>
    ''' The block's current user event string decides the report. Any other value writes nothing.
    ''' </summary>
    Public Sub Report()
        ' This is called from the batch sep on Report events.
        Dim msg As String = oBlock.currentuserevent.value

        For Each r As Reporter In cReporters.Values
            ' Report for every block in the system
            '
            ' this makes sure that the reporting gets done even if the two enumerators are changed

            'change to use strings to avoid enumeration problems
            Select Case msg
                Case "BSRunEnd"
                    r.Report("EoR")
                Case "BSInitCompletedOK"
                    r.Report("SoR")
                Case "BSStartNextBatch"
                    r.Report("EoB")
            End Select
        Next

    End Sub
#End Region

    Private Sub RestartRun()
        ' The run is resumed only when it is paused. In any other state the call does nothing.
        If oSim.State = "Paused" Then
            oSim.Run(False, False)
        End If
    End Sub


#Region "IAspenModelerEvents Members"
    Private Sub OnOpened(ByVal sPath) Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnOpened
        If Not oApp Is Nothing Then
            If bDebugOn Then oApp.Msg("--Cycle Manager: Destroy Cycle Manager on Open")

            'remove the event sink; bEventSinkAdded is set to false when the sink is removed.
            Dim ex As Exception
            ' The sink is removed first, then reporters are disposed, then host references are
            ' released. Both removal and error messages need oApp, so it is cleared last.
            Try
                If bEventSinkAdded Then
                    oApp.RemoveEventSink(Me)
                    bEventSinkAdded = False
                End If
            Catch ex
                If Not oApp Is Nothing Then oApp.Msg("Error in Cycle Manager (OnOpened)")
            End Try

            'close main objects
            Try
                If Not cReporters Is Nothing Then
                    For Each r As Reporter In cReporters.Values
                        r.Dispose()
                    Next
                    cReporters = Nothing

                End If
            Catch er As Exception
                If Not oApp Is Nothing Then
                    oApp.Msg("Error in Cycle Manager Reporting (OnOpened): " & er.Message)
                    oApp.Msg("                                             " & er.StackTrace)
                End If
            End Try


            'release references to ACM variables
            oFlow = Nothing
            oSim = Nothing
            oApp = Nothing

        End If
    End Sub
#End Region

    Private Sub OnDeletedBlock(ByVal sBlockName) Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnDeletedBlock
        ' A name with no reporter, such as a block that is not a BatchSep, returns Nothing here.
        ' Remove then does nothing. After the list is released there is nothing to remove.
        If cReporters Is Nothing Then Exit Sub
        Dim r As Reporter = cReporters(sBlockName)
        cReporters.Remove(sBlockName)
        If Not r Is Nothing Then r.Dispose()
    End Sub

    Private Sub OnDeletedStream(ByVal sStreamName) Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnDeletedStream

    End Sub

    Private Sub OnHasQuit() Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnHasQuit
        If Not oApp Is Nothing Then
            If bDebugOn Then oApp.Msg("--Cycle Manager: Destroy Cycle Manager on Quit")
            Dim ex As Exception
            Try
                If bEventSinkAdded Then
                    oApp.RemoveEventSink(Me)
                    bEventSinkAdded = False
                End If
            Catch ex
                If Not oApp Is Nothing Then
                    oApp.Msg("Error in Cycle Manager (OnHasQuit): " & ex.Message)
                    oApp.Msg("                                    " & ex.StackTrace)
                End If
            End Try
            'close main objects
            Try
                For Each r As Reporter In cReporters.Values
                    r.Dispose()
                Next
                cReporters = Nothing
            Catch er As Exception
                If Not oApp Is Nothing Then
                    oApp.Msg("Error in Cycle Manager Reporting (OnHasQuit): " & er.Message)
                    oApp.Msg("                                              " & er.StackTrace)
                End If
            End Try
            'release references to ACM variables
            oFlow = Nothing
            oSim = Nothing
            oApp = Nothing
        End If
    End Sub

    Private Sub OnHasSaved() Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnHasSaved

    End Sub

    Private Sub OnNew() Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnNew
        If Not oApp Is Nothing Then
            If bDebugOn Then oApp.Msg("--Cycle Manager: Destroy Cycle Manager on New")
            Dim ex As Exception
            Try
                If bEventSinkAdded Then
                    oApp.RemoveEventSink(Me)
                    bEventSinkAdded = False
                End If
            Catch ex
                If Not oApp Is Nothing Then
                    oApp.Msg("Error in Cycle Manager (OnNew): " & ex.Message)
                    oApp.Msg("                                " & ex.StackTrace)
                End If
            End Try
            'close main objects
            Try
                If Not cReporters Is Nothing Then
                    For Each r As Reporter In cReporters.Values
                        r.Dispose()
                    Next
                    cReporters = Nothing
                End If
            Catch er As Exception
                If Not oApp Is Nothing Then
                    oApp.Msg("Error in Cycle Manager Reporting (OnNew): " & er.Message)
                    oApp.Msg("                                          " & er.StackTrace)
                End If
            End Try
            'release references to ACM variables
            oFlow = Nothing
            oSim = Nothing
            oApp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The flag is set before CreateReporter so the FPU call there runs in this event. For a block
    ''' that is not a BatchSep, the flag stays set until the next CreateReporter call.
    ''' </summary>
    Private Sub OnNewBlock(ByVal sBlockName) Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnNewBlock
        'set flag to indicate we are in OnNewBlock
        bInOnNewBlockEvent = True
        ' The block is defined on the flowsheet so resolve it in the flowsheet scope

        Dim oBlock = oSim.Flowsheet.resolve(sBlockName)

        'if the block is type batchsep, create reporter
        If oBlock.TypeName = "BatchSep" Then

            'run the update internal routine to ensure reasonable port deletions
            Try
                ' This runs before the report file name and the reporter are set up. A failure
                ' here is only messaged, and setup continues.
                oBlock.invoke("UpdateInternals")
            Catch ex As Exception
                'if there is an error, convert may call the OnNewStream event which will call update internals again
                If Not oApp Is Nothing Then oApp.Msg("Error in Cycle Manager OnNewBlock event.")
            End Try
            oApp.Msg("In OnNewBlock. Calling CreateReporter")
            'ensure the report file name is set
            Call EnsureReportFileName(oBlock)

            CreateReporter(oBlock)
        End If

    End Sub

    Private Sub OnNewStream(ByVal sStreamName) Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnNewStream

    End Sub

    Private Sub OnRewindorCopyValues() Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnRewindorCopyValues
        ' Every reporter restarts, the same as on the BSRestart user event. After the list is
        ' released there is none.
        If cReporters Is Nothing Then Exit Sub
        For Each r As Reporter In cReporters.Values
            r.Restart()
        Next

    End Sub

    Private Sub OnRunModeChanged(ByVal sRunMode) Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnRunModeChanged
    End Sub

    Private Sub OnRunPaused() Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnRunPaused
        ' All methods that do things to the system must be called between simulations.
        ' Only other thing is happening between is output, etc. during run.
        If Not bDocumentOpen Then Exit Sub

        'if in optimization, then dont end the computations
        If oSim.RunMode = "Optimization" Then
            Dim oOptimization = oSim.Optimization()
            If oOptimization.IsDynamic Then
                Try
                    oFlow.InvokeLibraryScript("BatchSep", "MultipleBatchControl")
                Catch ex As Exception
                    If Not oApp Is Nothing Then oApp.Msg("Error in Cycle Manager (OnRunPaused)")
                End Try 'legacy script may not exist
                Exit Sub
            End If
        End If
        ' bEndBatch is set by the BSBatchEnd user event and cleared in OnRunStarted. The batch-end
        ' work is deferred to the pause, because methods that change the system must run between
        ' simulations.
        If (bEndBatch) Then
            If bEoB Then
                For Each r As Reporter In cReporters.Values
                    ' For each reporter, FinalConditions is called before its end-of-batch report.
                    r.ControlContext.FinalConditions() ' Must call for each end of batch
                    r.Report("EoB")
                Next
                ' The flag is cleared only after every reporter has reported, so each batch end
                ' gives one EoB report per block.
                bEoB = False
            End If
            If bDebugOn Then
                oApp.Msg("--Cycle Manager: Configuring next cycle")
                Dim goOn As Boolean = False
                ' In debug mode the flowsheet's own MultipleBatchControl is tried first. Any
                ' exception falls back to the library script.
                Try
                    oFlow.MultipleBatchControl()
                Catch ex As Exception
                    goOn = True
                End Try

                If goOn Then
                    Try
                        oFlow.InvokeLibraryScript("BatchSep", "MultipleBatchControl")
                    Catch ex As Exception
                        If Not oApp Is Nothing Then oApp.Msg("Error in Cycle Manager (OnRunPaused)")
                    End Try
                End If
            Else
                Try
                    oFlow.InvokeLibraryScript("BatchSep", "MultipleBatchControl")
                Catch ex As Exception
                    If Not oApp Is Nothing Then oApp.Msg("Error in Cycle Manager (OnRunPaused)")
                End Try
            End If
        End If

        ' Step-end reports are written for all reporters, and then a paused run is resumed.
        If (bEoS) Then
            For Each r As Reporter In cReporters.Values
                ' Report for every block in the system
                '
                ' this makes sure that the reporting gets done even if the two enumerators are changed
                r.Report("EoS")
            Next
            bEoS = False

            RestartRun() 'Needed because of host 2006.x behaviour
        End If

    End Sub
#Region "Private Sub OnRunStarted()"
    Private Sub OnRunStarted() Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnRunStarted
        ' This flag is set to true when the batch ends from the BatchSep model.
        '  (End criteria satisified).
        bEndBatch = False
        bStartBatch = False
    End Sub
#End Region

    Private Sub OnSavedAs(ByVal sPath) Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnSavedAs

        'Handle case where ACM reports default report file names to be the same as the entered report 2007.1
        Try
            ' The defaults are rebuilt from the new path before each reporter resets its file
            ' names.
            SetDefaultReportFileName(sPath)
            For Each r As Reporter In cReporters.Values
                r.ResetXmlfile(sPath)
                r.ResetReportFile()
            Next
        Catch er As Exception
            If Not oApp Is Nothing Then
                oApp.Msg("Error in Cycle Manager Reporting (OnSavedAs): " & er.Message)
                oApp.Msg("                                              " & er.StackTrace)
            End If
        End Try

    End Sub

    Private Sub OnStepComplete() Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnStepComplete
    End Sub

    Private Sub OnStreamConnected(ByVal sStreamName) Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnStreamConnected

    End Sub

    Private Sub OnStreamDisconnected(ByVal sStreamName) Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnStreamDisconnected

    End Sub

    Private Sub OnUomSetChanged(ByVal sUomSetName) Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnUomSetChanged

    End Sub

    Private Sub OnUserEvent(ByVal sUserString) Implements AspenCustomModelerLibrary.IAspenModelerEvents.OnUserEvent
        'this was moved from onuserchangedvariable
        Try
            Select Case sUserString.ToString
                Case "BSStartNextBatch"
                    bStartBatch = True
                    If bDebugOn Then
                        oApp.Msg("--Cycle Manager: Starting next cycle")
                        Dim goOn As Boolean = False
                        Try
                            oFlow.OnStartRun()
                        Catch ex As Exception
                            goOn = True
                        End Try
                        If goOn Then
                            Try
                                oFlow.InvokeLibraryScript("BatchSep", "OnStartRun")
                            Catch ex As Exception
                                If Not oApp Is Nothing Then oApp.Msg("Error in Cycle Manager (OnUserEvent): " & sUserString)
                            End Try
                        End If

                    Else
                        Try
                            oFlow.InvokeLibraryScript("BatchSep", "OnStartRun")
                        Catch ex As Exception
                            If Not oApp Is Nothing Then oApp.Msg("Error in Cycle Manager (OnUserEvent): " & sUserString)
                        End Try
                    End If

                Case "BSStepNextBatch"
                    bStartBatch = True
                    If bDebugOn Then
                        oApp.Msg("--Cycle Manager: Stepping next cycle")
                        Dim goOn As Boolean = False
                        Try
                            oFlow.OnStepRun()
                        Catch ex As Exception
                            goOn = True
                        End Try
                        If goOn Then
                            Try
                                oFlow.InvokeLibraryScript("BatchSep", "OnStepRun")
                            Catch ex As Exception
                                If Not oApp Is Nothing Then oApp.Msg("Error in Cycle Manager (OnUserEvent): " & sUserString)
                            End Try
                        End If
                    Else
                        Try
                            oFlow.InvokeLibraryScript("BatchSep", "OnStepRun")
                        Catch ex As Exception
                            If Not oApp Is Nothing Then oApp.Msg("Error in Cycle Manager (OnUserEvent): " & sUserString)
                        End Try
                    End If

                Case "BSRestart"
                    If cReporters Is Nothing Then Exit Select
                    For Each r As Reporter In cReporters.Values
                        r.Restart()
                    Next

                Case "BSBatchEnd"

                    ' This only marks the batch end. Reporting and the next cycle happen at the
                    ' next run pause.
                    bEndBatch = True
                    bEoB = True

                Case "BSStartManualBatch"
                    If bDebugOn Then
                        oApp.Msg("--Cycle Manager: Configuring next manual cycle")
                        Dim goOn As Boolean = False
                        Try
                            oFlow.MultipleBatchControl()
                        Catch ex As Exception
                            goOn = True
                        End Try
                        If goOn Then
                            Try
                                oFlow.InvokeLibraryScript("BatchSep", "MultipleBatchControl")
                            Catch ex As Exception
                                If Not oApp Is Nothing Then oApp.Msg("Error in Cycle Manager (OnUserEvent): " & sUserString)
                            End Try
                        End If
                    Else
                        Try
                            oFlow.InvokeLibraryScript("BatchSep", "MultipleBatchControl")
                        Catch ex As Exception
                            If Not oApp Is Nothing Then oApp.Msg("Error in Cycle Manager (OnUserEvent): " & sUserString)
                        End Try
                    End If
                    'Rigorous model does not contain reporting object
                    If (oApp.AppName <> "Aspen Plus") Then
                        If (cReporters Is Nothing) Then
                            Call CreateReporter()
                        ElseIf (cReporters.Count = 0) Then
                            'reporter created on reset
                            Call CreateReporter()
                        End If
                    End If

                    ' A manual batch writes its EoB report right away, without FinalConditions.
                    For Each r As Reporter In cReporters.Values
                        r.Report("EoB")
                    Next

                Case "BSOpStepEnd"
                    bEoS = True

                Case "BSReportNow"
                    'Rigorous model does not contain reporting object
                    If (oApp.AppName <> "Aspen Plus") Then
                        If (cReporters Is Nothing) Then
                            Call CreateReporter()
                        ElseIf (cReporters.Count = 0) Then
                            'reporter created on reset
                            Call CreateReporter()
                        End If
                    End If
                    For Each r As Reporter In cReporters.Values
                        r.Report("")
                    Next

                Case "BSInitCompletedOK"


                    'Rigorous model does not contain reporting object
                    If (oApp.AppName <> "Aspen Plus") Then
                        If (cReporters Is Nothing) Then
                            Call CreateReporter()
                        ElseIf (cReporters.Count = 0) Then
                            'reporter created on reset
                            Call CreateReporter()
                        End If
                    End If

                    ' The run is resumed if any enabled reporter asks for a start-of-run report.
                    Dim StartBatch As Boolean = False
                    For Each r As Reporter In cReporters.Values
                        r.Report("SoR")
                        If r.ReportEnabled Then
                            If r.ReportStart Then
                                StartBatch = True
                            End If
                        End If
                    Next

                    'Restarting the run must not be done before acm initialization.
                    If StartBatch Then
                        ' This resumes only after initialization has completed OK, as the comment
                        ' above requires.
                        RestartRun()
                    End If
                    bACMInit = False

                Case "BSInitCompletedNotOK"
                    bACMInit = False

                Case "BSInitStarted"
                    ' bACMInit is True from BSInitStarted until either init completion event.
                    bACMInit = True

                Case "BSRunEnd"
                    'Rigorous model does not contain reporting object
                    If (oApp.AppName <> "Aspen Plus") Then
                        If (cReporters Is Nothing) Then
                            Call CreateReporter()
                        ElseIf (cReporters.Count = 0) Then
                            'reporter created on reset
                            Call CreateReporter()
                        End If
                    End If

                    For Each r As Reporter In cReporters.Values
                        r.Report("EoR")
                    Next

                Case "BSCloseDocument"
                    ' Clearing this flag makes OnRunPaused return at once for the closing
                    ' document.
                    bDocumentOpen = False
                    CloseReport()
            End Select

        Catch ex As Exception
            ' Failures inside the scripts are caught and messaged locally. Only other exceptions
            ' reach this modal box.
            Dim sError As String = ex.Message & ControlChars.NewLine & ex.Source & ControlChars.NewLine & ex.StackTrace
            MsgBox("Unhandled exception during ACM user event handling: " & ControlChars.NewLine & sError, MsgBoxStyle.Critical, "BatchSep Cycle Manager")
        End Try
    End Sub


End Class
