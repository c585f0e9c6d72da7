' Stand-in for the BatchSep assembly's tray and packing option tables, which can't be had here.

''' <summary>
''' One entry of an option list: the code stored in a block variable and the text shown for it.
''' </summary>
Public Class TPSAROption
    Public ReadOnly Property OptionValue As Integer
    Public ReadOnly Property DisplayText As String

    Public Sub New(ByVal optionValue As Integer, ByVal displayText As String)
        Me.OptionValue = optionValue
        Me.DisplayText = displayText
    End Sub

    ''' <summary>
    ''' Builds a list from code and text pairs, in the order given.
    ''' </summary>
    Friend Shared Function MakeList(ByVal ParamArray pairs() As Object) As ArrayList
        Dim list As New ArrayList
        For i As Integer = 0 To pairs.Length - 2 Step 2
            list.Add(New TPSAROption(CInt(pairs(i)), CStr(pairs(i + 1))))
        Next
        Return list
    End Function
End Class
