' Builds XML report content for condenser results: a paged composition table for the main
' condenser, and a second-condenser results form with its main tab. The composition routine walks
' the component list and resolves per-component expressions on the condenser object, on a mole or
' mass basis, into parallel lists of formatted strings. It then writes a header row of component
' IDs and one row per non-empty list, keeping only the columns in the StartCol window. The
' second-condenser form gets three tabs, each filled by its own populate routine, and the main tab
' reads temperatures, pressure and phase fractions from Condenser2(1).
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath

Partial Friend Class Reporter

    ''' <summary>
    ''' Appends one "Composition" table to tab, holding at most NCols components starting at
    ''' zero-based component index StartCol, so a caller can page wide component lists across
    ''' several calls. The node argument is overwritten as a scratch variable.
    ''' </summary>
    Private Sub PopulateCondenserCompositionTab_(ByRef tab As XmlNode, ByRef node As XmlNode, ByVal basis As String, ByVal NCols As Integer, ByVal StartCol As Integer)
        Dim Condenser As Object = ControlContext.Condenser
        Dim CondenserType As String = Condenser.condensertype.value
        Dim ValidPhases As String = ControlContext.ValidPhases.value
        Dim ComponentIDs As Object = ControlContext.ComponentList.Components

        Dim ID As String                        ' component iterator
        Dim value As Object                     ' resolved value object
        Dim vstr As String                      ' value string (passed to resolve)

        Dim table As XmlNode
        Dim Header As XmlNode                   ' header row / data row XML node
        Dim n As Integer                        ' column counter

        ' these collections will accumulate the component IDs plus the results
        ' for each property of interest.  we'll use them to populate the tables.
        Dim IDs As New ArrayList
        ' Each list is filled in component order, so index i in every list refers to the same
        ' component as IDs(i). The liquid 1, liquid 2 and vapor lists stay empty when their phase
        ' is absent.
        Dim Ziv As New ArrayList
        Dim Xiv As New ArrayList
        Dim Xil As New ArrayList
        Dim Zil As New ArrayList
        Dim Yi As New ArrayList

        Dim i As Integer

        ' gather data
        For Each ID In ComponentIDs
            IDs.Add(ID)

            ' Only the exact string "Mole" selects mole fractions; any other basis falls through
            ' to the mass-fraction expressions, whose names carry an "m".
            Select Case basis
                Case "Mole"
                    ' get inlet stream data
                    vstr = "Zin(" & Chr(34) & ID & Chr(34) & ")"
                    value = Condenser.resolve(vstr)
                    Ziv.Add(FormatValue(value.value))

                    ' get outlet stream data
                    vstr = "x(" & Chr(34) & ID & Chr(34) & ")"
                    value = Condenser.resolve(vstr)
                    Xiv.Add(FormatValue(value.value))

                    ' Separate liquid 1 and liquid 2 compositions exist only when two liquid
                    ' phases are allowed.
                    If ValidPhases <> "Vapor-Liquid" Then
                        ' special case for heavy-liquid separation
                        vstr = "x1(" & Chr(34) & ID & Chr(34) & ")"
                        value = Condenser.resolve(vstr)
                        Xil.Add(FormatValue(value.value))
                        ' The liquid 2 and vapor fractions belong to the whole condenser, so each
                        ' list is either filled for every component or left empty. A fraction at
                        ' or below 0.00001 counts as no phase, and the matching row is then
                        ' skipped.
                        If Condenser.lf2.value > 0.00001 Then
                            vstr = "x2(" & Chr(34) & ID & Chr(34) & ")"
                            value = Condenser.resolve(vstr)
                            Zil.Add(FormatValue(value.value))
                        End If
                    End If

                    If Condenser.vf.value > 0.00001 Then
                        vstr = "y(" & Chr(34) & ID & Chr(34) & ")"
                        value = Condenser.resolve(vstr)
                        Yi.Add(FormatValue(value.value))
                    End If

                Case Else ' mass
                    ' get inlet stream data
                    vstr = "Zmin(" & Chr(34) & ID & Chr(34) & ")"
                    value = Condenser.resolve(vstr)
                    Ziv.Add(FormatValue(value.value))

                    ' get outlet stream data
                    vstr = "xm(" & Chr(34) & ID & Chr(34) & ")"
                    value = Condenser.resolve(vstr)
                    Xiv.Add(FormatValue(value.value))

                    If ValidPhases <> "Vapor-Liquid" Then
                        ' special case for heavy-liquid separation
                        vstr = "xm1(" & Chr(34) & ID & Chr(34) & ")"
                        value = Condenser.resolve(vstr)
                        Xil.Add(FormatValue(value.value))
                        If Condenser.lf2.value > 0.00001 Then
                            vstr = "xm2(" & Chr(34) & ID & Chr(34) & ")"
                            value = Condenser.resolve(vstr)
                            Zil.Add(FormatValue(value.value))
                        End If
                    End If

                    If Condenser.vf.value > 0.00001 Then
                        vstr = "ym(" & Chr(34) & ID & Chr(34) & ")"
                        value = Condenser.resolve(vstr)
                        Yi.Add(FormatValue(value.value))
                    End If

            End Select

        Next ID

        ' now populate the output tables.  limit ourselves to NCols components, in the range
        ' defined by StartCol.

        If StartCol = 0 Then
            ' StartCol 0 marks the first page; later pages are titled as continuations.
            table = BuildTable("Composition")
        Else
            table = BuildTable("Composition (Contd.)")
        End If
        tab.AppendChild(table)

        ' first the header row containing the component names
        Header = BuildTableHeaderRow()
        table.AppendChild(Header)

        ' Column 1 is the blank label column above the row captions, so component columns start at
        ' 2.
        node = BuildRowDataElement(1, "", "HeaderCol")
        Header.AppendChild(node)

        n = 2
        i = 0
        For Each ID In IDs
            ' With 12 components, StartCol 8 and NCols 8, only indices 8 to 11 pass, and they land
            ' in columns 2 to 5.
            If i >= StartCol And i < StartCol + NCols Then
                node = BuildRowDataElement(n, ID, ID)
                Header.AppendChild(node)
                n += 1
            End If
            i += 1
        Next ID

        ' inlet mole fractions
        n = 2
        ' Data rows are plain "Row" elements created from the shared xDoc, unlike the header row
        ' built above.
        Header = xDoc.CreateElement("Row")
        table.AppendChild(Header)
        node = BuildRowDataElement(1, "Inlet composition", "HeaderCol")
        Header.AppendChild(node)

        i = 0
        For Each ID In Ziv
            If i >= StartCol And i < StartCol + NCols Then
                ' ID here holds the formatted value string, not a component ID. The column number
                ' n advances only for components inside the window, so it stays aligned with the
                ' header row.
                node = BuildRowDataElement(n, ID, "")
                Header.AppendChild(node)
                n += 1
            End If
            i += 1
        Next ID

        ' liquid mole fractions
        n = 2
        Header = xDoc.CreateElement("Row")
        table.AppendChild(Header)
        node = BuildRowDataElement(1, "Liquid composition", "HeaderCol")
        Header.AppendChild(node)

        i = 0
        For Each ID In Xiv
            If i >= StartCol And i < StartCol + NCols Then
                node = BuildRowDataElement(n, ID, "")
                Header.AppendChild(node)
                n += 1
            End If
            i += 1
        Next ID

        ' in the heavy-liquid split case, the mole fractions in each heavy/light
        ' liquid might not be unity, in which case we need to print them separately
        If Xil.Count > 0 Then
            n = 2
            Header = xDoc.CreateElement("Row")
            table.AppendChild(Header)
            node = BuildRowDataElement(1, "Liquid 1 composition", "HeaderCol")
            Header.AppendChild(node)

            i = 0
            For Each ID In Xil
                If i >= StartCol And i < StartCol + NCols Then
                    node = BuildRowDataElement(n, ID, "")
                    Header.AppendChild(node)
                    n += 1
                End If
                i += 1
            Next ID
        End If

        ' Reaching this row requires the two-liquid case with a liquid 2 fraction above the
        ' threshold.
        If Zil.Count > 0 Then
            n = 2
            Header = xDoc.CreateElement("Row")
            table.AppendChild(Header)
            node = BuildRowDataElement(1, "Liquid 2 composition", "HeaderCol")
            Header.AppendChild(node)

            i = 0
            For Each ID In Zil
                If i >= StartCol And i < StartCol + NCols Then
                    node = BuildRowDataElement(n, ID, "")
                    Header.AppendChild(node)
                    n += 1
                End If
                i += 1
            Next ID
        End If

        If Yi.Count > 0 Then
            n = 2
            Header = xDoc.CreateElement("Row")
            table.AppendChild(Header)
            node = BuildRowDataElement(1, "Vapor composition", "HeaderCol")
            Header.AppendChild(node)

            i = 0
            For Each ID In Yi
                If i >= StartCol And i < StartCol + NCols Then
                    node = BuildRowDataElement(n, ID, "")
                    Header.AppendChild(node)
                    n += 1
                End If
                i += 1
            Next ID
        End If

        ' Widths are set only after every row is appended.
        SetWidth(table)
    End Sub

    ''' <summary>
    ''' Creates the second-condenser form with Main, Cooling and Composition tabs in that order.
    ''' Each tab is attached to the form before its populate routine fills it.
    ''' </summary>
    Private Function BuildCondenser2Results() As XmlNode
        ' build the overall node
        Dim Node As XmlNode = BuildResultsForm("Second Condenser Results")

        ' build the "Main" tab
        Dim Tab As XmlNode = BuildTab("Main")
        Node.AppendChild(Tab)
        PopulateCondenser2MainTab(Tab)

        ' build the cooling tab
        Tab = BuildTab("Cooling")
        Node.AppendChild(Tab)
        PopulateCoolingTab2(Tab)

        ' build the composition tab
        Tab = BuildTab("Composition")
        Node.AppendChild(Tab)
        PopulateCondenser2CompositionTab(Tab)

        Return Node
    End Function

    Private Sub PopulateCondenser2MainTab(ByRef tab As XmlNode)

        Dim node As XmlNode

        ' Every value on this tab comes from the condenser object at index 1 of Condenser2.
        Dim Condenser As Object = ControlContext.Condenser2(1)

        Dim ValidPhases As String = ControlContext.ValidPhases.value
        Dim v As Object
        Dim CondenserType As String = Condenser.CondenserType.value
        Dim SubCSpec As String = Condenser.SubCSpec.value

        ' inlet temperature
        v = Condenser.Tin
        node = BuildDataElement("Inlet temperature", v, True)
        tab.AppendChild(node)

        ' vapor outlet temperature for partial condensers
        If CondenserType = "Partial" And SubCSpec <> "None" Then
            v = Condenser.T
            node = BuildDataElement("Outlet vapor temperature", v, True)
            tab.AppendChild(node)
        End If

        ' outlet temperature
        v = Condenser.T_calc
        If CondenserType = "Partial" And SubCSpec <> "None" Then
            ' special label for subcooled partial condensers
            node = BuildDataElement("Outlet liquid temperature", v, True)
        Else
            node = BuildDataElement("Outlet temperature", v, True)
        End If
        tab.AppendChild(node)

        ' outlet pressure
        v = Condenser.P
        node = BuildDataElement("Outlet pressure", v, True)
        tab.AppendChild(node)

        ' outlet vapor fraction
        v = Condenser.Vf
        ' Fractions pass False as the third argument, whereas temperatures and pressure pass True.
        node = BuildDataElement("Outlet vapor fraction", v, False)
        tab.AppendChild(node)

        ' outlet liquid fraction (or fractions)
        If ValidPhases = "Vapor-Liquid" Then
            ' unary separation
            v = Condenser.Lf
            node = BuildDataElement("Outlet liquid fraction", v, False)
            tab.AppendChild(node)
        Else
            ' heavy-light separation
            v = Condenser.Lf1
            node = BuildDataElement("Outlet liquid 1 fraction", v, False)
            tab.AppendChild(node)

            v = Condenser.Lf2
            node = BuildDataElement("Outlet liquid 2 fraction", v, False)
            tab.AppendChild(node)
        End If
    End Sub

End Class
