' Stand-in for the modeling host, which can't be had here: one late-bound model object serves the
' flowsheet, blocks, sub-models, indexed entries and variables read from a plain document.
Imports System.Collections.Specialized
Imports System.Dynamic
Imports System.Globalization

''' <summary>
''' A node of the model tree. Late-bound calls arrive as TryInvokeMember (x.Name and x.Name(args)),
''' TryInvoke (x(args)) and TrySetMember (x.value = v). It answers only what the document holds.
''' </summary>
Public Class ModelObject
    Inherits DynamicObject
    Implements IEnumerable

    Friend ReadOnly Host As HostApplication
    Friend ReadOnly ObjectName As String
    Friend ReadOnly FullPath As String
    ' Set for blocks only.
    Friend BlockType As String
    Friend HasValue As Boolean
    Friend Value As Object
    Friend Units As String = ""
    Friend ReadOnly Children As New OrderedDictionary(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Entries As New OrderedDictionary(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal host As HostApplication, ByVal name As String, ByVal fullPath As String)
        Me.Host = host
        ObjectName = name
        Me.FullPath = fullPath
    End Sub

    Public Overrides Function TryInvokeMember(ByVal binder As InvokeMemberBinder, ByVal args() As Object, ByRef result As Object) As Boolean
        result = Member(binder.Name, args)
        Return True
    End Function

    Public Overrides Function TryInvoke(ByVal binder As InvokeBinder, ByVal args() As Object, ByRef result As Object) As Boolean
        result = Item(args)
        Return True
    End Function

    Public Overrides Function TrySetMember(ByVal binder As SetMemberBinder, ByVal value As Object) As Boolean
        If Not binder.Name.Equals("value", StringComparison.OrdinalIgnoreCase) Then Throw NotFound(JoinPath(binder.Name))
        SetValue(value)
        Return True
    End Function

    ''' <summary>
    ''' A set value enumerates its items; any other object enumerates its indexed entries.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        If TypeOf Value Is Collection Then Return CType(Value, Collection).GetEnumerator()
        Return Entries.Values.GetEnumerator()
    End Function

    Private Function Member(ByVal name As String, ByVal args() As Object) As Object
        Select Case name.ToLowerInvariant()
            Case "value"
                Return GetValue(args)
            Case "units"
                GetValue(args)
                Return Units
            Case "resolve"
                Return Resolve(CStr(args(0)))
            Case "count"
                If TypeOf Value Is Collection Then Return CType(Value, Collection).Count
                Return Entries.Count
            Case "item"
                Return Item(args)
            Case "name"
                Return ObjectName
            Case "typename"
                If BlockType Is Nothing Then Throw NotFound(JoinPath(name))
                Return BlockType
            Case "application"
                Return Host
        End Select
        If Script(name, args) Then Return Nothing
        Return Part(name, args)
    End Function

    ''' <summary>
    ''' The host's scripts are not rebuilt: they only write to the message window that they ran. A
    ''' flowsheet's own script exists only where the document's Scripts setting names it.
    ''' </summary>
    Private Function Script(ByVal name As String, ByVal args() As Object) As Boolean
        If BlockType IsNot Nothing Then
            Select Case name.ToLowerInvariant()
                Case "finalconditions", "updatevariables"
                    Host.Msg("Block " & ObjectName & " script " & name & " ran")
                    Return True
                Case "invoke"
                    Host.Msg("Block " & ObjectName & " script " & CStr(args(0)) & " ran")
                    Return True
            End Select
        ElseIf FullPath = "" Then
            If name.Equals("InvokeLibraryScript", StringComparison.OrdinalIgnoreCase) Then
                Host.Msg("Script " & CStr(args(0)) & "." & CStr(args(1)) & " ran")
                Return True
            End If
            Dim scripts As ModelObject = Child("Scripts")
            If scripts IsNot Nothing Then
                For Each scriptName As String In CType(scripts.Value, Collection)
                    If scriptName.Equals(name, StringComparison.OrdinalIgnoreCase) Then
                        Host.Msg("Flowsheet script " & scriptName & " ran")
                        Return True
                    End If
                Next
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' The flowsheet's blocks, in the order they were declared or added.
    ''' </summary>
    Friend ReadOnly Property Blocks() As List(Of ModelObject)
        Get
            Return Children.Values.Cast(Of ModelObject)().Where(Function(c) c.BlockType IsNot Nothing).ToList()
        End Get
    End Property

    ''' <summary>
    ''' One step of a path: the named child, then its indexed entry when there are indices. On a
    ''' variable the named child is an attribute (such as spec), and its value is returned.
    ''' </summary>
    Private Function Part(ByVal name As String, ByVal args() As Object) As Object
        If name.Equals("blocks", StringComparison.OrdinalIgnoreCase) AndAlso FullPath = "" Then Return Blocks
        Dim c As ModelObject = Child(name)
        If c Is Nothing Then Throw NotFound(JoinPath(name))
        If HasValue Then Return c.GetValue(New Object() {})
        If args.Length = 0 Then Return c
        Return c.Item(args)
    End Function

    Friend Function Resolve(ByVal path As String) As Object
        Dim node As Object = Me
        For Each p In HostDocument.ParsePath(path)
            node = CType(node, ModelObject).Part(p.Name, p.Args)
        Next
        Return node
    End Function

    ''' <summary>
    ''' x(i): the i-th item (from 1) of a set value, else the entry with those indices.
    ''' </summary>
    Private Function Item(ByVal args() As Object) As Object
        If TypeOf Value Is Collection Then Return CType(Value, Collection)(CInt(args(0)))
        Dim key As String = IndexKey(args)
        If Not Entries.Contains(key) Then Throw NotFound(FullPath & key)
        Return Entries(key)
    End Function

    ''' <summary>
    ''' A units spec other than CurrentUnits or the variable's own units is an error.
    ''' </summary>
    Friend Function GetValue(ByVal args() As Object) As Object
        If Not HasValue Then Throw NotFound(JoinPath("value"))
        If args.Length > 0 Then
            Dim spec As String = CStr(args(0))
            If Not spec.Equals("CurrentUnits", StringComparison.OrdinalIgnoreCase) AndAlso spec <> Units Then
                Throw New ArgumentException("Units " & spec & " are not valid for " & FullPath & " (" & Units & ")")
            End If
        End If
        Return Value
    End Function

    Friend Sub SetValue(ByVal newValue As Object)
        If Not HasValue Then Throw NotFound(JoinPath("value"))
        If TypeOf Value Is Double Then newValue = CDbl(newValue)
        If TypeOf Value Is Boolean Then newValue = CBool(newValue)
        Value = newValue
    End Sub

    Friend Function Child(ByVal name As String) As ModelObject
        Return CType(Children(name), ModelObject)
    End Function

    Friend Function AddChild(ByVal name As String) As ModelObject
        If Not Children.Contains(name) Then Children.Add(name, New ModelObject(Host, name, JoinPath(name)))
        Return Child(name)
    End Function

    Friend Function AddEntry(ByVal key As String) As ModelObject
        If Not Entries.Contains(key) Then Entries.Add(key, New ModelObject(Host, ObjectName, FullPath & key))
        Return CType(Entries(key), ModelObject)
    End Function

    ''' <summary>
    ''' Makes the objects along a document path, such as B1.OpStep("Heat").Index.
    ''' </summary>
    Friend Function Make(ByVal path As String) As ModelObject
        Dim node As ModelObject = Me
        For Each p In HostDocument.ParsePath(path)
            node = node.AddChild(p.Name)
            If p.Args.Length > 0 Then node = node.AddEntry(IndexKey(p.Args))
        Next
        Return node
    End Function

    ''' <summary>
    ''' Deep copy of the value, units, children and entries into target, as a copy/paste does.
    ''' </summary>
    Friend Sub CopyInto(ByVal target As ModelObject)
        target.HasValue = HasValue
        target.Units = Units
        target.Value = Value
        If TypeOf Value Is Collection Then
            Dim copy As New Collection
            For Each v In CType(Value, Collection)
                copy.Add(v)
            Next
            target.Value = copy
        End If
        For Each c As ModelObject In Children.Values
            c.CopyInto(target.AddChild(c.ObjectName))
        Next
        For Each key As String In Entries.Keys
            CType(Entries(key), ModelObject).CopyInto(target.AddEntry(key))
        Next
    End Sub

    ''' <summary>
    ''' Indices as a key: ("E1") or (3,"A"). Numbers are written without units or trailing zeros.
    ''' </summary>
    Friend Shared Function IndexKey(ByVal args() As Object) As String
        Return "(" & String.Join(",", args.Select(Function(a) If(TypeOf a Is String, """" & a & """", CDbl(a).ToString(CultureInfo.InvariantCulture)))) & ")"
    End Function

    Private Function JoinPath(ByVal name As String) As String
        If FullPath = "" Then Return name
        Return FullPath & "." & name
    End Function

    Friend Shared Function NotFound(ByVal path As String) As Exception
        Return New MissingMemberException("Not found in the document: " & path)
    End Function
End Class
