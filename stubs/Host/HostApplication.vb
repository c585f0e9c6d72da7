' Stand-in for the modeling host, which can't be had here: the application, its host actions, and
' its events raised on the sinks by DispId, the way COM does.
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices
Imports AspenCustomModelerLibrary
Imports Microsoft.Win32

''' <summary>
''' The application with its active document. Host actions are the public methods below them.
''' </summary>
Public Class HostApplication
    Implements AspenCustomModeler

    ''' <summary>
    ''' Every line written to the message window, in order.
    ''' </summary>
    Public ReadOnly Property Messages As New List(Of String)
    Private ReadOnly mSinks As New List(Of Object)
    Private mDocument As HostDocument
    Private mSimulation As HostSimulation

    Public Sub New()
        UseDocument(New HostDocument(Me, ""))
    End Sub

    Public ReadOnly Property Simulation() As AspenModelerSimulation Implements AspenCustomModeler.Simulation
        Get
            Return mSimulation
        End Get
    End Property

    Public ReadOnly Property ActiveDocument() As Object Implements AspenCustomModeler.ActiveDocument
        Get
            Return mDocument
        End Get
    End Property

    Public ReadOnly Property AppName() As String Implements AspenCustomModeler.AppName
        Get
            Return CStr(mDocument.Setting("AppName", "Modeler"))
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return CStr(mDocument.Setting("Version"))
        End Get
    End Property

    Public ReadOnly Property WorkingFolder() As String
        Get
            Return CStr(mDocument.Setting("WorkingFolder", mDocument.Path))
        End Get
    End Property

    Public Sub Msg(ByVal sMessage As String) Implements AspenCustomModeler.Msg
        Console.WriteLine(sMessage)
        Messages.Add(sMessage)
    End Sub

    Public Sub AddEventSink(ByVal oSink As Object) Implements AspenCustomModeler.AddEventSink
        mSinks.Add(oSink)
    End Sub

    Public Sub RemoveEventSink(ByVal oSink As Object) Implements AspenCustomModeler.RemoveEventSink
        mSinks.Remove(oSink)
    End Sub

    Public Sub Open(ByVal path As String)
        path = IO.Path.GetFullPath(path)
        UseDocument(HostDocument.Load(Me, path))
        RaiseHostEvent(2053, path)
    End Sub

    Public Sub NewDocument()
        UseDocument(New HostDocument(Me, ""))
        RaiseHostEvent(2054)
    End Sub

    Public Sub SaveAs(ByVal path As String)
        path = IO.Path.GetFullPath(path)
        mDocument.FullName = path
        RaiseHostEvent(2052, path)
    End Sub

    Public Sub Quit()
        RaiseHostEvent(2050)
    End Sub

    ''' <summary>
    ''' The user types a new value for a variable, given in its own units.
    ''' </summary>
    Public Sub UserEdit(ByVal path As String, ByVal value As Object)
        CType(mDocument.Flowsheet.Resolve(path), ModelObject).SetValue(value)
        RaiseHostEvent(2062, path, "Value")
    End Sub

    ''' <summary>
    ''' The model changes a value: no event.
    ''' </summary>
    Public Sub ModelChange(ByVal path As String, ByVal value As Object)
        CType(mDocument.Flowsheet.Resolve(path), ModelObject).SetValue(value)
    End Sub

    ''' <summary>
    ''' With copyOf the new block starts as a deep copy of that block's variables, as a copy/paste
    ''' does.
    ''' </summary>
    Public Sub AddBlock(ByVal name As String, ByVal type As String, Optional ByVal copyOf As String = Nothing)
        Dim source As ModelObject = Nothing
        If copyOf IsNot Nothing Then source = CType(mDocument.Flowsheet.Resolve(copyOf), ModelObject)
        Dim block As ModelObject = mDocument.Flowsheet.AddChild(name)
        If source IsNot Nothing Then source.CopyInto(block)
        block.BlockType = type
        RaiseHostEvent(2056, name)
    End Sub

    Public Sub DeleteBlock(ByVal name As String)
        mDocument.Flowsheet.Children.Remove(name)
        RaiseHostEvent(2058, name)
    End Sub

    ''' <summary>
    ''' The model raises a user event: the block's CurrentUserEvent holds the text.
    ''' </summary>
    Public Sub UserEvent(ByVal block As String, ByVal text As String)
        CType(mDocument.Flowsheet.Resolve(block & ".CurrentUserEvent"), ModelObject).SetValue(text)
        RaiseHostEvent(2066, text)
    End Sub

    Public Sub Run()
        mSimulation.State = "Running"
        RaiseHostEvent(2048)
    End Sub

    Public Sub Pause()
        mSimulation.State = "Paused"
        RaiseHostEvent(2049)
    End Sub

    Public Sub Rewind()
        Dim time As ModelObject = mDocument.Flowsheet.Child("Time")
        If time IsNot Nothing Then time.SetValue(0.0)
        RaiseHostEvent(2065)
    End Sub

    ''' <summary>
    ''' Calls the IAspenModelerEvents method with this DispId on every sink. The list is copied
    ''' first, because a handler may remove its sink. A handler's exception comes out as it was
    ''' thrown.
    ''' </summary>
    Friend Sub RaiseHostEvent(ByVal dispId As Integer, ByVal ParamArray args() As Object)
        Dim method As MethodInfo = GetType(IAspenModelerEvents).GetMethods().First(Function(m) m.GetCustomAttribute(Of DispIdAttribute)().Value = dispId)
        For Each sink In mSinks.ToArray()
            Try
                method.Invoke(sink, args)
            Catch ex As TargetInvocationException
                ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            End Try
        Next
    End Sub

    Private Sub UseDocument(ByVal document As HostDocument)
        mDocument = document
        mSimulation = New HostSimulation(Me, document)
        RegisterInstallation()
    End Sub

    ''' <summary>
    ''' For the document's Version: the installation folder (this assembly's, where the
    ''' stylesheets land beside the build output) as Dir\Bin, and the document's SigFig as the
    ''' user's preference, removed when the document has none.
    ''' </summary>
    Private Sub RegisterInstallation()
        Dim version As String = CStr(mDocument.Setting("Version", ""))
        If version = "" Then Exit Sub
        Dim ver() As String = version.Split("."c)
        Dim key As String = "Software\AspenTech\AMSystem\" & ver(0) & "." & ver(1)
        Using dirKey As RegistryKey = Registry.LocalMachine.CreateSubKey(key & "\Dir")
            dirKey.SetValue("Bin", IO.Path.GetDirectoryName(GetType(HostApplication).Assembly.Location))
        End Using
        Using preferences As RegistryKey = Registry.CurrentUser.CreateSubKey(key & "\Settings\Preferences")
            Dim sigFig As Object = mDocument.Setting("SigFig", "")
            If sigFig.Equals("") Then
                preferences.DeleteValue("SigFig", False)
            Else
                preferences.SetValue("SigFig", CInt(sigFig))
            End If
        End Using
    End Sub
End Class
