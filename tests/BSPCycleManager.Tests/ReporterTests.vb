Imports System.Xml

''' <summary>
''' The reporter's jobs: the report files, the inputs and results it writes, the XML it keeps and
''' the significant figures it shows.
''' </summary>
Public Class ReporterTests

    ''' <summary>
    ''' Reads the Name attribute of each node in document order; a node without one would throw, and
    ''' every call in this class passes InputForm, Tab or ResultsForm nodes.
    ''' </summary>
    Private Shared Function Names(ByVal nodes As XmlNodeList) As String()
        Return nodes.Cast(Of XmlNode).Select(Function(n) n.Attributes("Name").Value).ToArray()
    End Function

    ''' <summary>
    ''' Searches all descendants of node for the first DataElement whose Text child equals text and
    ''' returns its Value; given a whole XmlDocument, the first match in the file wins, and no match
    ''' makes InnerText throw instead of returning blank.
    ''' </summary>
    Private Shared Function DataValue(ByVal node As XmlNode, ByVal text As String) As String
        Return node.SelectSingleNode(".//DataElement[Text='" & text & "']/Value").InnerText
    End Function

    ''' <summary>
    ''' Runs the example's own script after the cycle manager is attached, as the start does.
    ''' </summary>
    Private Shared Function RunExample(ByVal document As String, ByVal ParamArray lines() As String) As HostRun
        ' The constructor quits the previous host, copies the example with the extra lines
        ' appended, blanks the shared XML file and attaches the manager before any script runs.
        Dim run As New HostRun(document, lines)
        ' The script path points into the examples folder beside the .bsp, not into the run's own
        ' Folder.
        RunHost.Program.RunScript(run.App, run.Manager, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "examples", document & ".script"))
        ' Any message line starting with "Error" or "There has been" fails the test before the
        ' files are read.
        Assert.Empty(run.Errors())
        Return run
    End Function

    <Fact>
    Public Sub Pot_inputs_hold_experiments_and_fitting_cases_only_when_fitting()
        Dim fitting As New HostRun("Pot")
        fitting.Script("UserEvent B1 BSReportNow")
        Dim inputs As XmlNode = fitting.Xml().SelectSingleNode("//Inputs")
        ' Assert.Equal compares element by element, so a form added, dropped or moved anywhere in
        ' the Inputs order fails here.
        Assert.Equal({"Species", "HYDROLYSIS", "Configuration", "Pot Geometry", "Heat Transfer", "Receivers", "TC1", "Initial Conditions", "F1", "Heatup", "Dosing", "Stripping", "EXP1", "EXP2", "FIT1", "Final Conditions", "Reporting", "Solver Options", "Advanced"}, Names(inputs.SelectNodes("InputForm")))
        Assert.Equal({"Description", "Reactor Conditions", "Doses", "Measurements"}, Names(inputs.SelectNodes("InputForm[@Name='EXP2']/Tab")))
        Assert.Equal({"Configure", "Estimated Parameters", "Predicted vs Measured"}, Names(inputs.SelectNodes("InputForm[@Name='FIT1']/Tab")))
        ' Six significant figures is the default the significant-figures test also relies on.
        Assert.Equal("2.48814", DataValue(inputs.SelectSingleNode("InputForm[@Name='Pot Geometry']"), "Pot volume"))

        ' XmlPath depends only on the document name, so this run shares the temp XML file;
        ' building it quits the fitting host and blanks the file, which is why the fitting XML was
        ' read first.
        Dim simulating As New HostRun("Pot", "B1.ABSRunMode = ""Simulation""")
        simulating.Script("UserEvent B1 BSReportNow")
        Dim forms() As String = Names(simulating.Xml().SelectNodes("//Inputs/InputForm"))
        Assert.Contains("EXP1", forms)
        Assert.DoesNotContain("FIT1", forms)

        ' A kind of measurement with no values of its own gets blank cells and no data rows.
        Dim fraction As New HostRun("Pot", "B1.Experiments(""EXP1"").Measurements(""M2"").Measurement = ""Mole fraction""")
        fraction.Script("UserEvent B1 BSReportNow")
        inputs = fraction.Xml().SelectSingleNode("//Inputs")
        ' Rows past the fifth of EXP1's Measurements table, column 4: exactly six cells are
        ' expected, each empty.
        Dim cells = inputs.SelectNodes("InputForm[@Name='EXP1']//Table[@Name='Measurements']/Row[position() > 5]/RowDataElement[@ColNumber='4']").Cast(Of XmlNode)
        Assert.Equal(Enumerable.Repeat("", 6), cells.Select(Function(c) c.InnerText))
        ' Counts every child of the FIT1 tables that directly follow a "Mole fraction" value, so
        ' any data row added for that measurement would raise the count above 2.
        Assert.Equal(2, inputs.SelectNodes("InputForm[@Name='FIT1']/Tab/Table[preceding-sibling::DataElement[1]/Value='Mole fraction']/*").Count)
    End Sub

    <Fact>
    Public Sub Pot_results_follow_every_reporting_point_of_two_batches()
        ' Two batches of three operating steps each give 1 start + 2 × (3 steps + 1 end of batch)
        ' + 1 end of run = 10 points.
        Dim run As HostRun = RunExample("Pot")
        Dim doc As XmlDocument = run.Xml()
        Assert.Equal({"StartofRun", "EndofOperatingStep", "EndofOperatingStep", "EndofOperatingStep", "EndofBatch", "EndofOperatingStep", "EndofOperatingStep", "EndofOperatingStep", "EndofBatch", "EndofRun"}, run.Points())

        ' SelectSingleNode returns the first match in document order, so this is batch 1's first
        ' operating-step point.
        Dim first As XmlNode = doc.SelectSingleNode("//Results[ResultPoint/BatchNumber='1'][ResultPoint/ResultDescription/EndofOperatingStep]")
        Assert.Equal({"Charge Stream Results", "Pot Results", "Controller Results", "Operating Step Results", "Multiple Batch Results"}, Names(first.SelectNodes("ResultsForm")))
        Assert.Equal({"Holdup", "Heat transfer summary", "Jacket", "Coils", "Heat exchanger"}, Names(first.SelectNodes("ResultsForm[@Name='Pot Results']/Tab")))
        ' A later batch starts from a carried-over initial charge.
        Dim later As XmlNode = doc.SelectSingleNode("//Results[ResultPoint/BatchNumber='2'][ResultPoint/ResultDescription/EndofOperatingStep]")
        ' Without an index the first ResultsForm is taken, so the carried-over charge must come
        ' before every other form.
        Assert.Equal("Initial Charge", later.SelectSingleNode("ResultsForm").Attributes("Name").Value)
        Assert.Equal("20", DataValue(later, "Recycled charge"))

        ' The format edit between the batches leaves the first batch's CSV and goes on in HTML.
        Assert.Contains("Results: End of run", run.ReportText("Pot.html"))
        ' CSV lacking "End of run" shows the last report went only to the HTML file.
        Assert.DoesNotContain("End of run", run.ReportText("Pot.csv"))
    End Sub

    <Fact>
    Public Sub Values_show_the_users_significant_figures_or_six()
        Dim six As New HostRun("Pot")
        six.Script("UserEvent B1 BSReportNow")
        Assert.Equal("2.48814", DataValue(six.Xml(), "Pot volume"))

        Dim three As New HostRun("Pot", "SigFig = 3")
        three.Script("UserEvent B1 BSReportNow")
        ' 2.48814 to three figures: the fourth digit, 8, rounds the third up, giving 2.49.
        Assert.Equal("2.49", DataValue(three.Xml(), "Pot volume"))
    End Sub

    <Fact>
    Public Sub The_XML_is_kept_between_reports_and_a_later_batch_at_time_zero_drops_its_own_results()
        Dim run As New HostRun("Pot")
        ' Time moves to 1 before batches 2 and 3, so those reports are not at time zero and each
        ' adds a point after the earlier ones, giving 1, 2, 3.
        run.Script("UserEvent B1 BSReportNow", "Set Time = 1", "Set B1.BatchNumber = 2", "UserEvent B1 BSReportNow", "Set B1.BatchNumber = 3", "UserEvent B1 BSReportNow")
        Assert.Equal({"1", "2", "3"}, run.Xml().SelectNodes("//ResultPoint/BatchNumber").Cast(Of XmlNode).Select(Function(n) n.InnerText))

        ' This report is at time zero in batch 2, which is what triggers dropping results.
        run.Script("Set B1.BatchNumber = 2", "UserEvent B1 BSRestart", "Set Time = 0", "UserEvent B1 BSReportNow")
        Dim doc As XmlDocument = run.Xml()
        ' Of the earlier 1, 2, 3, the batch-3 point is gone and batch 2 appears once.
        Assert.Equal({"1", "2"}, doc.SelectNodes("//ResultPoint/BatchNumber").Cast(Of XmlNode).Select(Function(n) n.InnerText))
                ' One Inputs section after four reports: later reports do not add another.
                Assert.Equal(1, doc.SelectNodes("//Inputs").Count)
    End Sub

    ''' <summary>
    ''' The last two columns are regular expressions, so dots are escaped; VB strings keep
    ''' backslashes as typed, so "\\cell" matches the literal RTF control word \cell.
    ''' </summary>
    <Theory>
    <InlineData("TXT", "txt", "Pot volume +2\.488 m3", "ETHANOL +Liquid +46\.07")>
    <InlineData("RTF", "rtf", "Pot volume\\cell 2\.488\\cell m3", "ETHANOL\\cell Liquid\\cell 46\.07")>
    <InlineData("CSV", "csv", "Pot volume,2\.488,m3", "ETHANOL,Liquid,46\.07")>
    <InlineData("HTML", "html", "<td>Pot volume</td><td>2\.488</td><td>m3</td>", "<td>ETHANOL</td><td>Liquid</td><td>46\.07</td>")>
    Public Sub A_report_reads_back_whole_in_each_format(ByVal format As String, ByVal extension As String, ByVal valueWithUnits As String, ByVal tableRow As String)
        ' Both settings are appended to the Column document, so each row writes its own report
        ' file into the run's folder, where ReportText reads it.
        Dim run As New HostRun("Column", "B1.ReportFormat = """ & format & """", "B1.ReportFile = ""Column." & extension & """")
        run.Script("UserEvent B1 BSReportNow")
        Dim text As String = run.ReportText("Column." & extension)
        Assert.Contains("Report for Column.bsp", text)
        ' These text reports show 2.488, while the XML keeps six figures, as in Pot's 2.48814.
        Assert.Matches(valueWithUnits, text)
        Assert.Matches(tableRow, text)
        ' A tab within a tab, and the last form of the results: the file holds the whole report.
        Assert.Contains("Receiver SD1", text)
        ' The checks find the last results form's label and a nested tab's receiver, so the file
        ' holds the whole report.
        Assert.Contains("Time from start of first batch", text)
    End Sub

    <Fact>
    Public Sub Column_inputs_show_each_kind_of_internals_by_its_option_tables()
        Dim run As New HostRun("Column")
        run.Script("UserEvent B1 BSReportNow")
        Dim inputs As XmlNode = run.Xml().SelectSingleNode("//Inputs")
        ' One internals form per kind, in this order; DataValue searches inside each form only.
        Assert.Equal({"Tray", "Packing", "Vendor Tray", "Vendor Packing"}, inputs.SelectNodes("InputForm[@NodeType='Internal']").Cast(Of XmlNode).Select(Function(f) DataValue(f, "Section type")))
        ' Internals forms are named by section number, so "3" is the tray section and "4" the
        ' packing one.
        Dim tray As XmlNode = inputs.SelectSingleNode("InputForm[@Name='3']")
        Assert.Equal({"Specification", "Design/Pressure Drop", "Layout", "Downcomers"}, Names(tray.SelectNodes("Tab")))
        Assert.Equal("Glitsch Ballast", DataValue(tray, "Tray type"))
        Assert.Equal("12 gauge", DataValue(tray, "Deck thickness"))
        Assert.Equal("Stainless steel 304", DataValue(tray, "Valve material"))
        Dim packing As XmlNode = inputs.SelectSingleNode("InputForm[@Name='4']")
        Assert.Equal({"Specification", "Design/Pressure Drop", "Stichlmair"}, Names(packing.SelectNodes("Tab")))
        Assert.Equal("PALL", DataValue(packing, "Packing type"))
        Assert.Equal("0.9", DataValue(packing, "Stichlmair constant 2"))
        Assert.Equal({"Condenser", "Second Condenser", "Reflux", "Reflux Level"}, Names(inputs.SelectNodes("InputForm[@Name='Overhead']/Tab")))
        Dim cut3 As XmlNode = inputs.SelectSingleNode("InputForm[@Name='Cut3']")
        Assert.Equal("ETHANOL", DataValue(cut3, "Component"))
        Assert.Equal("Less than", DataValue(cut3, "Condition"))

        ' A code with no entry in the option tables is shown blank.
        Dim unknown As New HostRun("Column", "B1.InternalsSections(3).DeckThck = 9", "B1.InternalsSections(4).PackMtrl = 9")
        unknown.Script("UserEvent B1 BSReportNow")
        Assert.Equal("", DataValue(unknown.Xml(), "Deck thickness"))
        Assert.Equal("", DataValue(unknown.Xml(), "Packing material"))
        ' An unmapped code must leave the message window free of error lines too.
        Assert.Empty(unknown.Errors())
    End Sub

    <Fact>
    Public Sub Column_results_hold_every_form_at_each_reporting_point()
        Dim run As HostRun = RunExample("Column")
        Dim doc As XmlDocument = run.Xml()
        ' The same ten points as the Pot run, since both scripts run two batches of three steps.
        Assert.Equal({"StartofRun", "EndofOperatingStep", "EndofOperatingStep", "EndofOperatingStep", "EndofBatch", "EndofOperatingStep", "EndofOperatingStep", "EndofOperatingStep", "EndofBatch", "EndofRun"}, run.Points())
        Dim forms() As String = {"Charge Stream Results", "Pot Results", "Profile Results", "Condenser Results", "Second Condenser Results", "Reflux Results", "Distillate Results", "Holdup Summary Results", "Controller Results", "Operating Step Results", "Multiple Batch Results"}
        ' Covers the start point and every operating-step point; batch-2 points expect "Initial
        ' Charge" followed by the same eleven forms.
        For Each result As XmlNode In doc.SelectNodes("//Results[ResultPoint/ResultDescription/StartofRun or ResultPoint/ResultDescription/EndofOperatingStep]")
            Dim later As Boolean = result.SelectSingleNode("ResultPoint/BatchNumber").InnerText = "2"
            Assert.Equal(If(later, {"Initial Charge"}.Concat(forms), forms), Names(result.SelectNodes("ResultsForm")))
        Next
        ' Results[1] matches each Results that is first among its siblings; SelectSingleNode takes
        ' the first in document order, the StartofRun point.
        Dim start As XmlNode = doc.SelectSingleNode("//Results[1]")
        Assert.Equal({"TPFQ", "Reactions", "Composition", "Holdup", "Properties"}, Names(start.SelectNodes("ResultsForm[@Name='Profile Results']/Tab")))

        ' Each condenser shows its own composition.
        Dim first As String = start.SelectSingleNode("ResultsForm[@Name='Condenser Results']/Tab[@Name='Composition']/Table").InnerXml
        Dim second As String = start.SelectSingleNode("ResultsForm[@Name='Second Condenser Results']/Tab[@Name='Composition']/Table").InnerXml
        Assert.Contains("0.98298", first)
        Assert.Contains("0.99746", second)
        Assert.DoesNotContain("0.98298", second)

        ' The format edit between the batches leaves the first batch's TXT and goes on in RTF.
        Assert.Contains("End of run", run.ReportText("Column.rtf"))
        ' TXT lacking "End of run" shows the report after the format edit went only to the RTF
        ' file.
        Assert.DoesNotContain("End of run", run.ReportText("Column.txt"))
    End Sub
End Class
