' Stand-in for the modeling host, which can't be had here: the document, read from plain text.
Imports System.Globalization

''' <summary>
''' The active document: its file name and folder, and the model tree read from it. One
''' "path = value [units]" a line, "#" comments, blank lines, and "Block name type" to declare a
''' block. Paths that start with no block name hold the application and simulation settings.
''' </summary>
Public Class HostDocument
    Private mFullName As String
    Friend ReadOnly Flowsheet As ModelObject

    Friend Sub New(ByVal host As HostApplication, ByVal fullName As String)
        mFullName = fullName
        Flowsheet = New ModelObject(host, "", "")
    End Sub

    ''' <summary>
    ''' The file name with its extension.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return IO.Path.GetFileName(mFullName)
        End Get
    End Property

    ''' <summary>
    ''' The folder of the file.
    ''' </summary>
    Public ReadOnly Property Path() As String
        Get
            If mFullName = "" Then Return ""
            Return IO.Path.GetDirectoryName(mFullName)
        End Get
    End Property

    Public Property FullName() As String
        Get
            Return mFullName
        End Get
        Friend Set(ByVal value As String)
            mFullName = value
        End Set
    End Property

    Friend Shared Function Load(ByVal host As HostApplication, ByVal fullName As String) As HostDocument
        Dim doc As New HostDocument(host, fullName)
        Dim number As Integer = 0
        For Each raw In IO.File.ReadAllLines(fullName)
            number += 1
            Try
                doc.ReadLine(raw)
            Catch ex As Exception
                Throw New FormatException(fullName & " line " & number & ": " & ex.Message, ex)
            End Try
        Next
        Return doc
    End Function

    Private Sub ReadLine(ByVal raw As String)
        Dim line As String = SplitOutside(raw, "#"c)(0).Trim()
        If line = "" Then Exit Sub
        Dim halves As List(Of String) = SplitOutside(line, "="c)
        If halves.Count = 1 Then
            Dim words() As String = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length <> 3 OrElse Not words(0).Equals("Block", StringComparison.OrdinalIgnoreCase) Then Throw New FormatException("not a Block line nor path = value")
            Flowsheet.AddChild(words(1)).BlockType = words(2)
            Exit Sub
        End If
        Dim units As String = ""
        Dim node As ModelObject = Flowsheet.Make(halves(0))
        node.Value = ParseValue(line.Substring(halves(0).Length + 1), units)
        node.Units = units
        node.HasValue = True
    End Sub

    ''' <summary>
    ''' The value of a setting such as Version or Optimization.IsDynamic, or dflt where the document
    ''' holds none. Without dflt a missing setting is an error.
    ''' </summary>
    Friend Function Setting(ByVal path As String, Optional ByVal dflt As Object = Nothing) As Object
        Dim node As ModelObject = Flowsheet
        For Each p In ParsePath(path)
            node = node.Child(p.Name)
            If node Is Nothing Then
                If dflt Is Nothing Then Throw ModelObject.NotFound(path)
                Return dflt
            End If
        Next
        Return node.GetValue(New Object() {})
    End Function

    ''' <summary>
    ''' A value: "text", True or False, a number with optional units after it (set into units), or
    ''' {a, b}, a set of such values.
    ''' </summary>
    Public Shared Function ParseValue(ByVal text As String, Optional ByRef units As String = "") As Object
        text = text.Trim()
        units = ""
        If text.StartsWith("""") Then Return text.Substring(1, text.LastIndexOf(""""c) - 1).Replace("""""", """")
        If text.StartsWith("{") Then
            Dim items As New Collection
            For Each itemText In SplitOutside(text.Substring(1, text.LastIndexOf("}"c) - 1), ","c)
                If itemText.Trim() <> "" Then items.Add(ParseValue(itemText))
            Next
            Return items
        End If
        If text.Equals("True", StringComparison.OrdinalIgnoreCase) Then Return True
        If text.Equals("False", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim words() As String = text.Split(New Char() {" "c, ControlChars.Tab}, 2, StringSplitOptions.RemoveEmptyEntries)
        If words.Length > 1 Then units = words(1).Trim()
        Return Double.Parse(words(0), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Splits at separator where it stands outside quotes, parentheses and braces.
    ''' </summary>
    Public Shared Function SplitOutside(ByVal text As String, ByVal separator As Char) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth As Integer = 0
        Dim quoted As Boolean = False
        Dim start As Integer = 0
        For i As Integer = 0 To text.Length - 1
            Dim c As Char = text(i)
            If c = """"c Then
                quoted = Not quoted
            ElseIf Not quoted Then
                If c = "("c OrElse c = "{"c Then depth += 1
                If c = ")"c OrElse c = "}"c Then depth -= 1
                If c = separator AndAlso depth = 0 Then
                    parts.Add(text.Substring(start, i - start))
                    start = i + 1
                End If
            End If
        Next
        parts.Add(text.Substring(start))
        Return parts
    End Function

    ''' <summary>
    ''' A path such as A("k").B(3,"x") as its steps: a name and its indices.
    ''' </summary>
    Friend Shared Function ParsePath(ByVal path As String) As List(Of PathPart)
        Dim parts As New List(Of PathPart)
        For Each stepText In SplitOutside(path.Trim(), "."c)
            Dim p As New PathPart With {.Name = stepText.Trim(), .Args = New Object() {}}
            Dim open As Integer = stepText.IndexOf("("c)
            If open >= 0 Then
                p.Name = stepText.Substring(0, open).Trim()
                Dim inside As String = stepText.Substring(open + 1, stepText.LastIndexOf(")"c) - open - 1)
                p.Args = SplitOutside(inside, ","c).Select(Function(a) ParseValue(a)).ToArray()
            End If
            parts.Add(p)
        Next
        Return parts
    End Function

    Friend Class PathPart
        Public Name As String
        Public Args() As Object
    End Class
End Class
