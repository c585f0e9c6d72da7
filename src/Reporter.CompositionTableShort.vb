' Builds an XML table of per-stage component compositions and appends it under tab, showing only a
' window of NCols components starting at index StartCol so a long component list can be split over
' several tables. A header row names the shown components, an optional units row follows, and then
' there is one row per stage from the drum or second condenser down to the pot. Each cell value
' comes from an expression string built from route or frac and passed to ControlContext.resolve,
' then formatted with FormatValue. Cells are left blank where the stage's phase fraction is below
' 1e-9 or, in vapor tables, where that condenser is subcooled.
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports System.Xml

Partial Friend Class Reporter

    Private Sub BuildCompositionTableShort(ByRef tab As XmlNode, ByVal title As String, route As String, ByVal frac As String, ByVal bPHFlag As Boolean, ByVal NCols As Integer, ByVal StartCol As Integer, Optional ByVal bUnits As Boolean = False)

        Dim tablerefluxdrum As Boolean
        Dim tablensta As Integer

        Dim stage As String
        Dim pro As String
        Dim frac_string As String

        Dim node_tab As XmlNode
        Dim node_row As XmlNode
        Dim node_cell As XmlNode
        Dim comp_list As Object
        Dim condensertype As String
        Dim condensertype2 As String
        Dim icol As Integer
        Dim do2ndcondenser As Boolean
        Dim j As Integer
        Dim istagebegin As Integer
        Dim i As Integer
        Dim stagenumber As Integer

        ' The pattern matches "Yes" anywhere in the value, not only an exact "Yes".
        tablerefluxdrum = Regex.IsMatch(CStr(ControlContext.RefluxDrum.value), "Yes")
        tablensta = ControlContext.NStageAct.value
        comp_list = ControlContext.ComponentList.components
        condensertype = ControlContext.Condenser.condensertype.value
        ' condensertype2 keeps the first condenser's type unless a second condenser is found
        ' below.
        condensertype2 = ControlContext.Condenser.condensertype.value
        do2ndcondenser = False
        istagebegin = 1
        If Regex.IsMatch(condensertype, "2nd condenser") Then
            condensertype2 = ControlContext.Condenser2(1).condensertype.value
            do2ndcondenser = True
        End If
        ' StartCol 0 marks the first chunk, and later chunks get a "(Contd.)" title.
        If StartCol = 0 Then
            node_tab = BuildTable(title)
        Else
            node_tab = BuildTable(title & " (Contd.)")
        End If
        tab.AppendChild(node_tab)

        node_row = BuildTableHeaderRow()
        node_tab.AppendChild(node_row)
        node_cell = BuildRowDataElement(1, "Stage", "HeaderCol")
        node_row.AppendChild(node_cell)
        icol = 2
        j = 0
        For Each stage In comp_list
            ' j counts every component while icol counts only the shown ones. For example,
            ' StartCol=5 and NCols=5 show the components at indices 5 to 9 in columns 2 to 6.
            If j >= StartCol And j < StartCol + NCols Then
                node_cell = BuildRowDataElement(icol, stage, stage)
                node_row.AppendChild(node_cell)
                icol = icol + 1
            End If
            j = j + 1
        Next
        If bUnits Then
            node_row = xDoc.CreateElement("Row")
            node_tab.AppendChild(node_row)
            node_cell = BuildRowDataElement(1, "", "")
            node_row.AppendChild(node_cell)

            j = 0
            icol = 2
            For Each stage In comp_list
                If j >= StartCol And j < StartCol + NCols Then
                    ' Units are read from each component's stage-1 entry, such as route(1,"X"),
                    ' and are assumed to hold for every stage.
                    pro = route & "(1,""" & stage & """)"
                    frac_string = ControlContext.resolve(pro).units("CurrentUnits")

                    node_cell = BuildRowDataElement(icol, frac_string, "")
                    node_row.AppendChild(node_cell)
                    icol = icol + 1
                End If
                j = j + 1
            Next

        End If

        ' The first row index is 1 with no drum and no second condenser, 0 with either one, and -1
        ' with both.
        If tablerefluxdrum Then
            istagebegin = istagebegin - 1
        End If
        If do2ndcondenser Then
            istagebegin = istagebegin - 1
        End If
        For i = istagebegin To tablensta
            node_row = xDoc.CreateElement("Row")
            node_tab.AppendChild(node_row)
            stagenumber = i
            ' The loop index i sets the row label, while stagenumber is the index used in the
            ' expressions. With both drum and second condenser, row -1 is "Drum" and reads stage
            ' 0, and row 0 is "Condenser 2" and reads stage -1. Case 1 is tested before Case
            ' tablensta, so a one-stage column labels its only stage "Condenser".
            Select Case i
                Case -1
                    node_cell = BuildRowDataElement(1, "Drum", "")
                    node_row.AppendChild(node_cell)
                    stagenumber = 0
                Case 0
                    If do2ndcondenser Then
                        node_cell = BuildRowDataElement(1, "Condenser 2", "")
                        node_row.AppendChild(node_cell)
                        stagenumber = -1

                    Else
                        node_cell = BuildRowDataElement(1, "Drum", "")
                        node_row.AppendChild(node_cell)
                    End If
                Case 1
                    node_cell = BuildRowDataElement(1, "Condenser", "")
                    node_row.AppendChild(node_cell)
                Case tablensta
                    node_cell = BuildRowDataElement(1, "Pot", "")
                    node_row.AppendChild(node_cell)

                Case Else
                    node_cell = BuildRowDataElement(1, i.ToString, "")
                    node_row.AppendChild(node_cell)
            End Select

            icol = 2
            j = 0
            For Each stage In comp_list
                If j >= StartCol And j < StartCol + NCols Then
                    'first for vapor calculate molar composition after distillation (yi)
                    If Regex.IsMatch(title, "Vapor") Then
                        frac_string = frac & "(" & stagenumber.ToString & ")"
                        If (stagenumber = -1) And ((condensertype2 = "Subcooled") Or (ControlContext.resolve(frac_string).value < 0.000000001)) Then
                            frac_string = ""
                        ElseIf (stagenumber = 1) And ((condensertype = "Subcooled") Or (ControlContext.resolve(frac_string).value < 0.000000001)) Then
                            frac_string = ""
                        Else

                            pro = route & "(" & stagenumber.ToString & ",""" & stage & """)"
                            If bUnits Then
                                frac_string = FormatValue(ControlContext.resolve(pro).value("CurrentUnits"))
                            Else
                                frac_string = FormatValue(ControlContext.resolve(pro).value)
                            End If
                        End If
                    Else
                        pro = route & "(" & stagenumber.ToString & ",""" & stage & """)"
                        frac_string = frac & "(" & stagenumber.ToString & ")"

                        ' When bUnits is set, the fraction test is skipped and every cell shows a
                        ' value.
                        If Not bUnits AndAlso ControlContext.resolve(frac_string).value < 0.000000001 Then
                            frac_string = ""
                        Else
                            If bUnits Then
                                frac_string = FormatValue(ControlContext.resolve(pro).value("CurrentUnits"))
                            Else
                                frac_string = FormatValue(ControlContext.resolve(pro).value)
                            End If
                        End If
                    End If
                    node_cell = BuildRowDataElement(icol, frac_string, "")
                    node_row.AppendChild(node_cell)
                    icol = icol + 1
                End If
                j = j + 1
            Next

        Next
        ' Widths are set only after all rows exist.
        SetWidth(node_tab)

    End Sub

End Class
