' The start: RunHost <document> <script>. Opens the document in the modeling host's stand-in (the
' real host can't be had here), creates the cycle manager as the host does, hands it the
' application, then runs the script, one host action a line.
Imports ModelerHost

Public Module Program
    Public Sub Main(ByVal args() As String)
        Dim app As New HostApplication
        app.Open(args(0))
        Dim cm = CreateObject("BSPCycleManager380.Main")
        cm.Application = app
        RunScript(app, cm, args(1))
    End Sub

    ''' <summary>
    ''' Host actions: Open doc, New, SaveAs path, Quit, Edit path = value, Set path = value,
    ''' AddBlock name type [copy of block], DeleteBlock name, UserEvent block text, Run, Pause,
    ''' Rewind. Block-side lines, as a block's own script does: DebugOn, Block name, Report;
    ''' DebugOn turns debug mode on for the cycle manager handed the application as well.
    ''' Relative paths resolve against the document's folder.
    ''' </summary>
    Public Sub RunScript(ByVal app As HostApplication, ByVal manager As Object, ByVal scriptFile As String)
        Dim blockSide As Object = Nothing
        For Each raw In IO.File.ReadAllLines(scriptFile)
            Dim line As String = HostDocument.SplitOutside(raw, "#"c)(0).Trim()
            If line = "" Then Continue For
            Dim words() As String = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            Dim rest As String = line.Substring(words(0).Length).Trim()
            Select Case words(0).ToLowerInvariant()
                Case "open" : app.Open(IO.Path.Combine(app.ActiveDocument.Path, rest))
                Case "new" : app.NewDocument()
                Case "saveas" : app.SaveAs(IO.Path.Combine(app.ActiveDocument.Path, rest))
                Case "quit" : app.Quit()
                Case "edit", "set"
                    Dim halves As List(Of String) = HostDocument.SplitOutside(rest, "="c)
                    Dim value As Object = HostDocument.ParseValue(rest.Substring(halves(0).Length + 1))
                    If words(0).ToLowerInvariant() = "edit" Then
                        app.UserEdit(halves(0).Trim(), value)
                    Else
                        app.ModelChange(halves(0).Trim(), value)
                    End If
                Case "addblock" : app.AddBlock(words(1), words(2), If(words.Length > 3, words(3), Nothing))
                Case "deleteblock" : app.DeleteBlock(rest)
                Case "userevent" : app.UserEvent(words(1), rest.Substring(words(1).Length).Trim())
                Case "run" : app.Run()
                Case "pause" : app.Pause()
                Case "rewind" : app.Rewind()
                Case "debugon", "block", "report"
                    If blockSide Is Nothing Then blockSide = CreateObject("BSPCycleManager380.Main")
                    If words(0).ToLowerInvariant() = "debugon" Then
                        blockSide.DebugOn = True
                        manager.DebugOn = True
                    End If
                    If words(0).ToLowerInvariant() = "block" Then blockSide.Block = app.Simulation.Flowsheet.resolve(rest)
                    If words(0).ToLowerInvariant() = "report" Then blockSide.Report()
                Case Else
                    Throw New FormatException(scriptFile & ": not a script line: " & line)
            End Select
        Next
    End Sub
End Module
