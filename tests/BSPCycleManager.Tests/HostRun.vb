Imports System.Xml
Imports ModelerHost

' The reporters of one document share its XML file in the temp folder, and the host's registry
' preferences are shared too: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One run of the stand-in host on a fresh copy of an example document, with the cycle manager
''' created and handed the application as the start does.
''' </summary>
Public Class HostRun
    Public ReadOnly App As New HostApplication
    Public ReadOnly Manager As Object
    Public ReadOnly Folder As String
    Public ReadOnly Name As String
    Private Shared last As HostRun

    ''' <summary>
    ''' lines are document lines added to the copy, after the example's own.
    ''' </summary>
    Public Sub New(ByVal document As String, ByVal ParamArray lines() As String)
        ' The last run's reporters hold their XML files open: the host quits it first.
        If last IsNot Nothing Then last.App.Quit()
        last = Me
        Name = document
        Folder = NewFolder()
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "examples", document & ".bsp"), DocumentPath)
        IO.File.AppendAllLines(DocumentPath, lines)
        ' An XML file left from an earlier run: the first report, at batch 1 and time 0, starts it
        ' afresh and holds it open for reading.
        IO.File.WriteAllText(XmlPath, "")
        App.Open(DocumentPath)
        Manager = CreateObject("BSPCycleManager380.Main")
        Manager.Application = App
    End Sub

    Public Shared Function NewFolder() As String
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "bspcm-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public ReadOnly Property DocumentPath As String
        Get
            Return IO.Path.Combine(Folder, Name & ".bsp")
        End Get
    End Property

    Public ReadOnly Property XmlPath As String
        Get
            Return IO.Path.Combine(IO.Path.GetTempPath(), Name & ".xml")
        End Get
    End Property

    ''' <summary>
    ''' Runs host actions, one a line, as the start's script does.
    ''' </summary>
    Public Sub Script(ByVal ParamArray lines() As String)
        If lines.Length = 0 Then Exit Sub
        Dim file As String = IO.Path.Combine(Folder, "test.script")
        IO.File.WriteAllLines(file, lines)
        RunHost.Program.RunScript(App, Manager, file)
    End Sub

    Public Function Value(ByVal path As String) As Object
        Return App.Simulation.Flowsheet.resolve(path).value
    End Function

    Public Function Xml(Optional ByVal path As String = Nothing) As XmlDocument
        Dim doc As New XmlDocument
        Using stream As New IO.FileStream(If(path, XmlPath), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            doc.Load(stream)
        End Using
        Return doc
    End Function

    ''' <summary>
    ''' The reporting points of the Results nodes in the XML, in order, e.g. "StartofRun".
    ''' </summary>
    Public Function Points() As List(Of String)
        Return Xml().SelectNodes("/BatchSepReportDocument/Results/ResultPoint/ResultDescription/*").Cast(Of XmlNode).Select(Function(n) n.Name).ToList()
    End Function

    Public Function ReportText(ByVal file As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(Folder, file))
    End Function

    ''' <summary>
    ''' The message window lines that report an error.
    ''' </summary>
    Public Function Errors() As List(Of String)
        Return App.Messages.Where(Function(m) m.StartsWith("Error") OrElse m.StartsWith("There has been")).ToList()
    End Function
End Class
