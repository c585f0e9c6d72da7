''' <summary>
''' The cycle manager's jobs, driven by the stand-in host the way the modeling host drives it.
''' </summary>
Public Class CycleManagerTests

    <Fact>
    Public Sub Attaching_checks_report_names_and_gives_each_BatchSep_one_reporter_and_one_sink()
        Dim run As New HostRun("Column", "B1.DefaultReportFile = ""old.txt""")
        ' The document preset "old.txt" is replaced on attach by the document's base name plus
        ' .txt, so Column.bsp gives Column.txt.
        Assert.Equal("Column.txt", run.Value("B1.DefaultReportFile"))

        ' A second attach keeps the one sink and the first reporter: the duplicate is only messaged.
        run.Manager.Application = run.App
        ' Assert.Single on the message prefix shows the second attach only messaged the duplicate,
        ' once, instead of failing or building another reporter.
        Assert.Single(run.App.Messages, Function(m) m.StartsWith("Error while creating reporter"))
        run.Script("UserEvent B1 BSReportNow")
        ' Exactly one Intermediate point for one BSReportNow shows that one sink and one reporter
        ' answered; a duplicate of either would add a second point.
        Assert.Equal({"Intermediate"}, run.Points())
        Assert.Contains("Report for Column.bsp", run.ReportText("Column.txt"))

        ' Handed another host, the cycle manager moves its sink there: the first host's events no
        ' longer reach it.
        Dim other As New ModelerHost.HostApplication
        ' The second host opens the same document file, so its flowsheet also has B1 for the moved
        ' sink to act on.
        other.Open(run.DocumentPath)
        run.Manager.Application = other
        ' The library script is reached through the flowsheet's InvokeLibraryScript, which writes
        ' "Script BatchSep.OnStartRun ran" to this host's message list.
        other.UserEvent("B1", "BSStartNextBatch")
        Assert.Single(other.Messages, "Script BatchSep.OnStartRun ran")
        run.App.UserEvent("B1", "BSStartNextBatch")
        ' The count is still one after the same event on the first host, which is how the test
        ' sees that run.App's events no longer reach the cycle manager.
        Assert.Single(other.Messages, "Script BatchSep.OnStartRun ran")
        other.Quit()
    End Sub

    <Fact>
    Public Sub Start_of_run_reports_and_resumes_a_paused_run()
        Dim run As New HostRun("Column")
        ' Run sets State to Running, Pause sets it to Paused, and BSInitCompletedOK then arrives
        ' while paused.
        run.Script("Run", "UserEvent B1 BSInitStarted", "Pause", "UserEvent B1 BSInitCompletedOK")
        Assert.Equal({"StartofRun"}, run.Points())
        ' HostSimulation.Run is the only shown path to Running and to the "Run resumed" message,
        ' so these asserts show the cycle manager resumed after the StartofRun report.
        Assert.Equal("Running", run.App.Simulation.State)
        Assert.Contains("Run resumed", run.App.Messages)
        Assert.Equal(0.0, run.Value("B1.AtStartOfRun"))
        Assert.Empty(run.Errors())
    End Sub

    <Fact>
    Public Sub Start_of_run_without_start_reports_leaves_the_run_paused()
        Dim run As New HostRun("Column", "B1.ReportStartofRun = False")
        ' The failed init comes before the pause and the successful one after it; with start
        ' reports off, neither writes a point nor resumes, so Interrupt's Paused stays.
        run.Script("Run", "UserEvent B1 BSInitStarted", "UserEvent B1 BSInitCompletedNotOK", "Pause", "UserEvent B1 BSInitCompletedOK")
        Assert.Equal("Paused", run.App.Simulation.State)
        Assert.Empty(run.Points())
    End Sub

    <Fact>
    Public Sub Step_end_reports_on_the_pause_and_resumes()
        Dim run As New HostRun("Column")
        run.Script("Run", "UserEvent B1 BSOpStepEnd")
        ' Right after the step-end event the XML file is still empty: the report waits for the
        ' pause.
        Assert.Equal(0L, New IO.FileInfo(run.XmlPath).Length)
        run.Script("Pause")
        ' The pause writes EndofOperatingStep and calls Run, which sets State back to Running.
        Assert.Equal({"EndofOperatingStep"}, run.Points())
        Assert.Equal("Running", run.App.Simulation.State)
        ' One report a step end: the next pause reports nothing.
        run.Script("Pause")
        ' Only one point in all, so the step-end request was used up by the first pause.
        Assert.Single(run.Points())
    End Sub

    <Fact>
    Public Sub Batch_end_takes_final_conditions_reports_and_configures_the_next_cycle()
        Dim run As New HostRun("Column")
        run.Script("Run", "UserEvent B1 BSBatchEnd", "Pause")
        Dim final As Integer = run.App.Messages.IndexOf("Block B1 script FinalConditions ran")
        Dim nextCycle As Integer = run.App.Messages.IndexOf("Script BatchSep.MultipleBatchControl ran")
        ' Both indices must be found and FinalConditions must come first: if MultipleBatchControl
        ' is missing, nextCycle is -1 and the range 0 to -2 fails.
        Assert.InRange(final, 0, nextCycle - 1)
        Assert.Equal({"EndofOperatingStep", "EndofBatch"}, run.Points())
        ' Unlike a step end, a batch end leaves the run paused.
        Assert.Equal("Paused", run.App.Simulation.State)
    End Sub

    <Fact>
    Public Sub Debug_mode_runs_the_flowsheet_scripts_first_and_falls_back_to_the_library()
        ' The Scripts setting becomes a set value on the flowsheet; ModelObject.Script runs a
        ' flowsheet script only when its name is in that set.
        Dim own As New HostRun("Column", "B1.ReportEnabled = False", "Scripts = {""MultipleBatchControl"", ""OnStartRun""}")
        ' DebugOn comes first so the debug trace line checked below is written.
        own.Script("DebugOn", "Run", "UserEvent B1 BSBatchEnd", "Pause", "UserEvent B1 BSStartNextBatch", "UserEvent B1 BSStepNextBatch")
        Assert.Contains("Flowsheet script MultipleBatchControl ran", own.App.Messages)
        Assert.Contains("Flowsheet script OnStartRun ran", own.App.Messages)
        Assert.DoesNotContain("Script BatchSep.MultipleBatchControl ran", own.App.Messages)
        Assert.DoesNotContain("Script BatchSep.OnStartRun ran", own.App.Messages)
        ' The document names no OnStepRun of its own: the library's runs.
        Assert.Contains("Script BatchSep.OnStepRun ran", own.App.Messages)
        Assert.Contains("--Cycle Manager: Stepping next cycle", own.App.Messages)
    End Sub

    <Fact>
    Public Sub Next_batch_runs_the_library_start_and_step_scripts()
        Dim run As New HostRun("Column")
        run.Script("UserEvent B1 BSStartNextBatch", "UserEvent B1 BSStepNextBatch")
        ' With no Scripts setting, both events fall back to the library; the filter keeps only
        ' "Script" messages, so the order and the count of two are both checked.
        Assert.Equal({"Script BatchSep.OnStartRun ran", "Script BatchSep.OnStepRun ran"}, run.App.Messages.Where(Function(m) m.StartsWith("Script")))
    End Sub

    <Fact>
    Public Sub Manual_batch_configures_the_cycle_then_reports_the_batch_end()
        Dim run As New HostRun("Column")
        run.Script("UserEvent B1 BSStartManualBatch")
        ' A manual batch configures the next cycle without a pause and without taking final
        ' conditions.
        Assert.Contains("Script BatchSep.MultipleBatchControl ran", run.App.Messages)
        Assert.DoesNotContain("Block B1 script FinalConditions ran", run.App.Messages)
        ' Both points come straight from the event, with no Pause in the script.
        Assert.Equal({"EndofOperatingStep", "EndofBatch"}, run.Points())
    End Sub

    <Fact>
    Public Sub Report_now_and_run_end_report_every_reporter()
        Dim run As New HostRun("Column")
        ' "Set Time = 3" changes the document's Time setting, which HostSimulation.Time reads, so
        ' the run-end point is written at a later time than the intermediate one.
        run.Script("UserEvent B1 BSReportNow", "Set Time = 3", "UserEvent B1 BSRunEnd")
        Assert.Equal({"Intermediate", "EndofRun"}, run.Points())
        Assert.Empty(run.Errors())
    End Sub

    <Fact>
    Public Sub Restart_and_rewind_start_every_reporter_afresh()
        ' The same checks run once for the block's restart event and once for the host's rewind.
        For Each restart In {"UserEvent B1 BSRestart", "Rewind"}
            Dim run As New HostRun("Column")
            run.Script("UserEvent B1 BSReportNow", "Set Time = 1", "UserEvent B1 BSReportNow")
            ' Two reports at times 0 and 1 give two points before the restart.
            Assert.Equal(2, run.Points().Count)
            run.Script("Set Time = 0", restart, "UserEvent B1 BSReportNow")
            ' Only the report after the restart is left, so the earlier points were dropped.
            Assert.Equal({"Intermediate"}, run.Points())
            ' A single Header node shows the file was started afresh, not appended to with a
            ' second skeleton.
            Assert.Equal(1, run.Xml().SelectNodes("//Header").Count)
        Next
    End Sub

    <Fact>
    Public Sub User_edits_of_report_settings_reach_the_reporter()
        Dim run As New HostRun("Column")
        run.Script("Edit B1.ReportFormat = ""HTML""", "UserEvent B1 BSReportNow")
        ' A format edit swaps the extension of the report file name, and the report itself is
        ' written as HTML.
        Assert.Equal("Column.html", run.Value("B1.ReportFile"))
        Assert.Contains("<html", run.ReportText("Column.html"))

        run.Script("Edit B1.ReportEnabled = False", "UserEvent B1 BSOpStepEnd", "Pause")
        ' With reporting off, the step end and pause add no point; the earlier Intermediate is all
        ' that remains.
        Assert.Equal({"Intermediate"}, run.Points())
    End Sub

    <Fact>
    Public Sub An_XML_file_is_started_on_creation_and_continued_at_a_time_other_than_0()
        ' Run, init started and init completed make up the start of run that each part below
        ' repeats.
        Dim startOfRun() As String = {"Run", "UserEvent B1 BSInitStarted", "UserEvent B1 BSInitCompletedOK"}
        ' Save As, rewind, run again: the new XML file gets the skeleton.
        Dim lab3 As String = IO.Path.Combine(IO.Path.GetTempPath(), "Lab3.xml")
        ' A Lab3.xml left from an earlier test run would hide whether the file is newly created.
        IO.File.Delete(lab3)
        Dim saved As New HostRun("Pot")
        saved.Script(startOfRun.Concat({"Set Time = 1", "UserEvent B1 BSOpStepEnd", "Pause", "SaveAs Lab3.bsp", "Rewind"}).Concat(startOfRun).ToArray())
        ' The new file is held unshared until the reporters are released.
        saved.App.Quit()
        ' Lab3 holds only its skeleton and the start of run after the rewind; the step-end point
        ' written before Save As stayed in the first file.
        Assert.Equal({"Header", "Inputs", "StartofRun 1"}, Outline(saved.Xml(lab3)))
        Assert.Empty(saved.Errors())

        ' A restart at time 1 continues the file.
        Dim restarted As New HostRun("Pot")
        restarted.Script(startOfRun.Concat({"Set Time = 1", "UserEvent B1 BSRestart", "UserEvent B1 BSOpStepEnd", "Pause"}).ToArray())
        ' Restarting at time 1 keeps the earlier skeleton and start-of-run point and appends the
        ' step end.
        Assert.Equal({"Header", "Inputs", "StartofRun 1", "EndofOperatingStep 1"}, Outline(restarted.Xml()))
        Assert.Empty(restarted.Errors())

        ' A document opened again at time 2, with the XML of its start of run left from before.
        Dim started As New HostRun("Pot")
        started.Script(startOfRun)
        Dim kept As String = IO.File.ReadAllText(started.XmlPath)
        Dim reopened As New HostRun("Pot", "Time = 2")
        ' The earlier start-of-run XML is planted at the reopened document's XML path before any
        ' event, so the first report has to load it.
        IO.File.WriteAllText(reopened.XmlPath, kept)
        reopened.Script("UserEvent B1 BSReportNow", "UserEvent B1 BSReportNow")
        ' At time 2 the loaded file is continued: both reports are appended after the kept point.
        Assert.Equal({"Header", "Inputs", "StartofRun 1", "Intermediate 1", "Intermediate 1"}, Outline(reopened.Xml()))
        Assert.Empty(reopened.Errors())

        ' A document opened again at batch 2, time 0, twice: the file is loaded, batch 1's results
        ' stay and batch 2's earlier one is dropped.
        Dim laterBatch() As String = startOfRun.Concat({"Set Time = 1", "UserEvent B1 BSReportNow", "Pause"}).ToArray()
        Dim batch1 As New HostRun("Pot")
        batch1.Script(laterBatch)
        kept = IO.File.ReadAllText(batch1.XmlPath)
        ' The second pass starts from a file that already holds batch 2's Intermediate, which must
        ' be replaced, not repeated.
        For Each again In {1, 2}
            Dim batch2 As New HostRun("Pot", "B1.BatchNumber = 2")
            IO.File.WriteAllText(batch2.XmlPath, kept)
            batch2.Script(laterBatch)
            kept = IO.File.ReadAllText(batch2.XmlPath)
            ' The batch-1 points are kept, and batch 2's start of run adds no StartofRun point.
            Assert.Equal({"Header", "Inputs", "StartofRun 1", "Intermediate 1", "Intermediate 2"}, Outline(batch2.Xml()))
            Assert.Empty(batch2.Errors())
        Next

        ' Save As at batch 2: the newly created file gets its header and inputs.
        Dim lab4 As String = IO.Path.Combine(IO.Path.GetTempPath(), "Lab4.xml")
        IO.File.Delete(lab4)
        Dim savedLater As New HostRun("Pot", "B1.BatchNumber = 2")
        ' Removing any earlier XML means the first file is also newly created at batch 2.
        IO.File.Delete(savedLater.XmlPath)
        savedLater.Script(laterBatch.Concat({"SaveAs Lab4.bsp", "Rewind"}).Concat(laterBatch).ToArray())
        savedLater.App.Quit()
        ' The new file gets the header and inputs even though batch 2 writes no start-of-run
        ' point.
        Assert.Equal({"Header", "Inputs", "Intermediate 2"}, Outline(savedLater.Xml(lab4)))
        Assert.Empty(savedLater.Errors())
    End Sub

    ''' <summary>
    ''' Header, Inputs and the reporting points of the Results with their batch numbers, in
    ''' document order, e.g. "StartofRun 1".
    ''' </summary>
    Private Shared Function Outline(ByVal doc As Xml.XmlDocument) As List(Of String)
        ' The XPath union returns nodes in document order; for a ResultPoint, the first child
        ' element of ResultDescription names the point and BatchNumber supplies the number.
        Return doc.SelectNodes("/*/Header | /*/Inputs | /*/Results/ResultPoint").Cast(Of Xml.XmlNode).Select(Function(n) If(n.Name = "ResultPoint", n.SelectSingleNode("ResultDescription/*").Name & " " & n.SelectSingleNode("BatchNumber").InnerText, n.Name)).ToList()
    End Function

    <Fact>
    Public Sub Report_setting_edits_rename_only_on_a_new_format_and_skip_blocks_without_reporter()
        Dim run As New HostRun("Column")
        run.Script("Edit B1.ReportFile = ""Mine.dat""", "Edit B1.ReportFormat = ""TXT""")
        ' Setting the format to TXT leaves the user's Mine.dat as it is.
        Assert.Equal("Mine.dat", run.Value("B1.ReportFile"))
        run.Script("Edit B1.ReportFormat = ""CSV""")
        ' A different format keeps the base name and swaps the extension, so Mine.dat becomes
        ' Mine.csv.
        Assert.Equal("Mine.csv", run.Value("B1.ReportFile"))

        ' F1 is no BatchSep: it has no reporter, and its edit renames nothing.
        run.Script("AddBlock F1 Feed B1", "Edit F1.ReportFormat = ""HTML""")
        ' F1 holds Mine.csv, the value B1 had, and the HTML edit did not rename it, because F1 has
        ' no reporter.
        Assert.Equal("Mine.csv", run.Value("F1.ReportFile"))
        Assert.Empty(run.Errors())
    End Sub

    <Fact>
    Public Sub Save_as_renames_the_default_report_and_the_XML_file()
        Dim run As New HostRun("Column")
        run.Script("SaveAs Renamed.bsp", "UserEvent B1 BSReportNow")
        ' Save As renames the default report after the new document name.
        Assert.Equal("Renamed.txt", run.Value("B1.DefaultReportFile"))
        Dim renamed As String = IO.Path.Combine(IO.Path.GetTempPath(), "Renamed.xml")
        Assert.True(IO.File.Exists(renamed))
        ' The renamed XML lands in the temp folder, so it is deleted to keep it out of later runs.
        IO.File.Delete(renamed)
    End Sub

    <Fact>
    Public Sub Added_and_deleted_blocks_get_and_lose_their_reporter()
        Dim run As New HostRun("Column")
        run.Script("AddBlock B2 BatchSep B1", "AddBlock F1 Feed", "DeleteBlock F1")
        ' ModelObject answers Invoke with "Block <name> script <arg> ran", so this message shows
        ' UpdateInternals was invoked on the new BatchSep.
        Assert.Contains("Block B2 script UpdateInternals ran", run.App.Messages)
        ' Only B2 gets a reporter; the Feed block F1 adds no second CreateReporter message.
        Assert.Single(run.App.Messages, "In OnNewBlock. Calling CreateReporter")

        ' B2's reporter follows its edits.
        run.Script("Edit B2.ReportFormat = ""RTF""")
        Assert.Equal("Column.rtf", run.Value("B2.ReportFile"))

        ' Deleted, its reporter is gone: the same name added again gets a new one.
        run.Script("DeleteBlock B2", "AddBlock B2 BatchSep B1")
        ' Re-adding B2 raises no error, so the deleted block's reporter is not taken for a
        ' duplicate.
        Assert.Empty(run.Errors())
    End Sub

    <Fact>
    Public Sub Close_open_new_and_quit_release_the_cycle_manager()
        Dim close As New HostRun("Column")
        close.Script("UserEvent B1 BSCloseDocument", "Run", "UserEvent B1 BSOpStepEnd", "Pause")
        ' After BSCloseDocument the pause neither resumes the run nor writes a report.
        Assert.Equal("Paused", close.App.Simulation.State)
        Assert.Equal(0L, New IO.FileInfo(close.XmlPath).Length)
        ' Handed the application again, the cycle manager makes its reporters afresh.
        close.Manager.Application = close.App
        close.Script("Pause")
        ' The pause after the reattach writes the step-end point.
        Assert.Equal({"EndofOperatingStep"}, close.Points())
        Assert.Empty(close.Errors())

        For Each action In {"Open Column.bsp", "New", "Quit"}
            Dim run As New HostRun("Column")
            ' DebugOn is needed for the "Destroy Cycle Manager" trace that the next assert counts.
            run.Manager.DebugOn = True
            run.Script(action)
            Assert.Single(run.App.Messages, Function(m) m.StartsWith("--Cycle Manager: Destroy Cycle Manager on"))
            ' The sink is gone: events no longer reach the cycle manager.
            run.App.Open(run.DocumentPath)
            run.Script("UserEvent B1 BSReportNow")
            ' The report request after reopening writes nothing, so the released cycle manager is
            ' not listening.
            Assert.Equal(0L, New IO.FileInfo(run.XmlPath).Length)
        Next
    End Sub

    <Fact>
    Public Sub A_pause_in_a_dynamic_optimization_only_configures_the_next_cycle()
        ' These settings feed HostSimulation.RunMode and HostOptimization.IsDynamic.
        Dim run As New HostRun("Column", "RunMode = ""Optimization""", "Optimization.IsDynamic = True")
        run.Script("UserEvent B1 BSOpStepEnd", "Pause")
        Assert.Contains("Script BatchSep.MultipleBatchControl ran", run.App.Messages)
        Assert.Equal("Paused", run.App.Simulation.State)
        ' In a dynamic optimization the pause neither resumes the run nor writes a report.
        Assert.Equal(0L, New IO.FileInfo(run.XmlPath).Length)
    End Sub

    <Fact>
    Public Sub A_block_reports_by_its_current_user_event_without_an_application()
        Dim app As New ModelerHost.HostApplication
        Dim folder As String = HostRun.NewFolder()
        Dim document As String = IO.Path.Combine(folder, "Column.bsp")
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "examples", "Column.bsp"), document)
        app.Open(document)
        ' ModelChange sets the block's report folder, so the text report is written into the
        ' test's own folder.
        app.ModelChange("B1.ReportFilePath", folder)
        ' The block side reports according to this event, here the end of a successful init.
        app.ModelChange("B1.CurrentUserEvent", "BSInitCompletedOK")

        Dim blockSide = CreateObject("BSPCycleManager380.Main")
        blockSide.DebugOn = True
        ' "resolve" is answered by ModelObject.Resolve, which walks the path and returns the B1
        ' node itself.
        blockSide.Block = app.Simulation.Flowsheet.resolve("B1")
        blockSide.Report()

        ' Without an application the XML is kept in the working folder, here the document's.
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "Column.xml")))
        Assert.Contains("Report for", IO.File.ReadAllText(IO.Path.Combine(folder, "Column.txt")))
        ' Only messages starting with "Error" are checked, so debug trace lines do not fail the
        ' test.
        Assert.Empty(app.Messages.Where(Function(m) m.StartsWith("Error")))
    End Sub

    <Fact>
    Public Sub A_missing_report_path_is_cleared_and_a_path_in_the_file_entry_moves_to_the_path()
        Dim missing As New HostRun("Column", "B1.ReportFilePath = ""/no/such/folder""")
        ' A report path that does not exist is cleared to empty and reported in a message.
        Assert.Equal("", missing.Value("B1.ReportFilePath"))
        Assert.Contains(missing.App.Messages, Function(m) m.StartsWith("Report path, /no/such/folder does not exist on this machine."))

        ' The trailing slash is trimmed so the expected path matches the folder split off from the
        ' file entry.
        Dim folder As String = IO.Path.GetTempPath().TrimEnd("/"c)
        Dim given As New HostRun("Column", "B1.ReportFile = """ & folder & "/Given.txt""")
        ' The folder part of the file entry moves to ReportFilePath, and only the bare name stays
        ' in ReportFile.
        Assert.Equal(folder, given.Value("B1.ReportFilePath"))
        Assert.Equal("Given.txt", given.Value("B1.ReportFile"))

        ' With neither a file nor a path the block still gets its reporter.
        Dim neither As New HostRun("Column", "B1.ReportFile = """"", "B1.ReportFilePath = """"")
        neither.Script("UserEvent B1 BSOpStepEnd", "Pause")
        ' A block with empty file and path still reports its step end.
        Assert.Equal({"EndofOperatingStep"}, neither.Points())
    End Sub
End Class
