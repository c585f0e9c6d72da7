' Writes the second condenser's results into XML report tabs: one tab of duties and outlet flow
' rates, and one of per-component compositions. Both read the first entry of
' ControlContext.Condenser2 through late binding, along with the results basis and the valid-phase
' setting. A basis of "Mole" selects mole-based properties, and any other basis selects the
' mass-based ones under the same row labels. The composition tab is built in windows of six
' components: the outer method advances a start column, and the helper builds a table for the
' components in that window.
Imports System.Xml
Partial Friend Class Reporter

    '----------------------------------------------------------------------------------------------------------
    'PopulateCoolingTab2
    '----------------------------------------------------------------------------------------------------------
    Private Sub PopulateCoolingTab2(ByRef tab As XmlNode)

        Dim node As XmlNode

        ' conddata is typed as Object, so every member used below is resolved at run time. The
        ' strings read here decide which rows are written.
        Dim conddata As Object = ControlContext.Condenser2(1)
        Dim [ctype] As String = conddata.condensertype.value
        Dim cspec As String = conddata.SubCSpec.value
        Dim basis As String = ControlContext.ResultsBasis.value
        Dim Cond3Spec As String = conddata.PartialSpec.value
        Dim SystemPhases As String = ControlContext.ValidPhases.value

        ' The Basis row passes an empty string as its last argument, while every numeric row
        ' passes True.
        node = BuildDataElement("Basis", basis, "")
        tab.appendChild(node)

        ' Duty is written for every condenser type and spec, before any conditional rows.
        Dim val = conddata.Q
        node = BuildDataElement("Duty", val, True)
        tab.appendChild(node)

        ' For a "Total" condenser, condensing duty is written here only when there is no
        ' subcooling spec. Otherwise the block below writes it, so it appears once either way. For
        ' example, Total with "None" gives Duty, then Condensing duty. Total with any other spec
        ' gives Duty, Condensing duty, then Subcooling duty.
        Select Case [ctype]
            Case "Total"
                ' With a subcooling spec the condensing duty is written below.
                If cspec = "None" Then
                    val = conddata.QCond
                    node = BuildDataElement("Condensing duty", val, True)
                    tab.appendChild(node)
                End If
            Case "Partial"
                ' Coolant temperatures appear only for a partial condenser whose spec is exactly
                ' "Coolant temperature". Other partial specs add nothing at this point.
                If Cond3Spec = "Coolant temperature" Then
                    val = conddata.TCoolIn
                    node = BuildDataElement("Coolant inlet temperature", val, True)
                    tab.appendChild(node)

                    val = conddata.TCoolOut
                    node = BuildDataElement("Coolant outlet temperature", val, True)
                    tab.appendChild(node)
                End If
        End Select


        ' This applies to any condenser type. A partial condenser with a subcooling spec also gets
        ' both duty rows here.
        If cspec <> "None" Then
            val = conddata.QCond
            node = BuildDataElement("Condensing duty", val, True)
            tab.appendChild(node)

            val = conddata.QSub
            node = BuildDataElement("Subcooling duty", val, True)
            tab.appendChild(node)
        End If

        ' The mole branch reads the Fl/Fv properties, and any other basis reads the Fml/Fmv ones.
        ' Both branches write the same labels in the same order.
        If basis = "Mole" Then
            val = conddata.Flout
            node = BuildDataElement("Liquid flow rate", val, True)
            tab.appendChild(node)

            ' Any phase setting other than exactly "Vapor-Liquid" adds separate rows for the two
            ' liquid phases.
            If SystemPhases <> "Vapor-Liquid" Then
                val = conddata.Fl1out
                node = BuildDataElement("Liquid 1 flow rate", val, True)
                tab.appendChild(node)
                val = conddata.Fl2out
                node = BuildDataElement("Liquid 2 flow rate", val, True)
                tab.appendChild(node)
            End If

            ' A vapor outlet row is written only for partial condensers.
            If [ctype] = "Partial" Then
                val = conddata.Fvout
                node = BuildDataElement("Vapor flow rate", val, True)
                tab.appendChild(node)
            End If
        Else
            val = conddata.Fmlout
            node = BuildDataElement("Liquid flow rate", val, True)
            tab.appendChild(node)

            If SystemPhases <> "Vapor-Liquid" Then
                val = conddata.Fml1out
                node = BuildDataElement("Liquid 1 flow rate", val, True)
                tab.appendChild(node)
                val = conddata.Fml2out
                node = BuildDataElement("Liquid 2 flow rate", val, True)
                tab.appendChild(node)
            End If

            If [ctype] = "Partial" Then
                val = conddata.Fmvout
                node = BuildDataElement("Vapor flow rate", val, True)
                tab.appendChild(node)
            End If
        End If
    End Sub


    '----------------------------------------------------------------------------------------------------------
    'PopulateCondenser2CompositionTab
    '----------------------------------------------------------------------------------------------------------
    Private Sub PopulateCondenser2CompositionTab(ByRef tab As XmlNode)

        ' This count bounds the window loop below. It reaches the same member the helper iterates,
        ' because Visual Basic names are case-insensitive.
        Dim ComponentCount As Integer = ControlContext.Componentlist.components.count
        Dim basis As String = ControlContext.ResultsBasis.value

        'Tables can only be 6 wide so split up the table into 6 columns each.
        Dim StartCol As Integer = 0
        ' Each window holds six component columns, plus one leading label column.
        Dim NCols = 6

        Dim node As XmlNode

        ' node is passed by reference into the helper, which reassigns it as it builds cells.
        node = BuildDataElement("Basis", basis, "")
        tab.appendChild(node)
        ' With 14 components, StartCol takes the values 0, 6 and 12. That gives three tables, and
        ' the last one has two data columns. With no components, only the Basis row is written.
        Do While StartCol < ComponentCount
            PopulateCondenser2CompositionTab_(tab, node, basis, NCols, StartCol)
            StartCol += NCols
        Loop

    End Sub

    Private Sub PopulateCondenser2CompositionTab_(ByRef tab As XmlNode _
                                         , ByRef node As XmlNode _
                                         , ByVal basis As String _
                                         , ByVal NCols As Integer _
                                         , ByVal StartCol As Integer)

        ' Every call re-reads the condenser and rebuilds values for all components. Only the
        ' current window is written out afterwards.
        Dim cdata As Object = ControlContext.Condenser2(1)
        Dim [ctype] As String = cdata.condensertype.value
        Dim SystemPhases As String = ControlContext.ValidPhases.value

        Dim s As String

        'Get the component list.
        Dim CompList = ControlContext.ComponentList.Components

        Dim val As Object
        Dim valc As String
        Dim Table As XmlNode
        Dim Row As XmlNode
        Dim headerCount As Integer

        ' These lists are parallel, and index i is the component's position in the component list.
        ' minflow holds inlet values and inflow holds liquid values, whatever their names suggest.
        Dim headers = New ArrayList
        Dim minflow As New ArrayList
        Dim inflow As New ArrayList
        Dim out1flow As New ArrayList
        Dim out2flow As New ArrayList
        Dim vapflow As New ArrayList

        ' Values are gathered for every component on every call. The StartCol filter is applied
        ' only when cells are emitted.
        For Each comp As String In CompList

            headers.Add(comp)

            If basis = "Mole" Then

                ' /* Inlet flows
                ' * */
                valc = "Zin(""" & comp & """)"
                ' resolve receives an expression string naming the property, with the quoted
                ' component name as its argument. The resolved value is formatted to text before
                ' it is stored.
                val = cdata.resolve(valc)
                minflow.Add(FormatValue(val.value))

                valc = "x(""" & comp & """)"
                val = cdata.resolve(valc)
                inflow.Add(FormatValue(val.value))

                ' Liquid 1 values are collected only when the phase setting is not "Vapor-Liquid".
                ' Otherwise out1flow stays empty and its row is skipped.
                If SystemPhases <> "Vapor-Liquid" Then

                    ' /* first condensate stream
                    ' * */
                    valc = "x1(""" & comp & """)"
                    val = cdata.resolve(valc)
                    out1flow.Add(FormatValue(val.value))

                    ' lf2 does not depend on the component, so out2flow ends up either filled for
                    ' every component or left empty. That keeps its indexes aligned with headers.
                    If cdata.lf2.value > 0.00001 Then
                        ' /* docond... when fl2/fl < 0.00001 then fl2 = 0
                        ' * */

                        ' /* Second Conderate stream
                        ' * */
                        valc = "x2(""" & comp & """)"
                        val = cdata.resolve(valc)
                        out2flow.Add(FormatValue(val.value))
                    End If
                End If

                ' The vapor test uses only the vapor fraction and not the condenser type. A total
                ' condenser with vf above 0.00001 therefore still gets a vapor composition row.
                If cdata.vf.value > 0.00001 Then
                    'docond... when fv/f < 0.00001 then fv = 0

                    valc = "y(""" & comp & """)"
                    val = cdata.resolve(valc)
                    vapflow.Add(FormatValue(val.value))
                End If

            Else    'Mass

                ' /* Inlet flows
                ' * */
                valc = "Zmin(""" & comp & """)"
                ' The mass branch mirrors the mole branch, using the m-suffixed property names.
                val = cdata.resolve(valc)
                minflow.Add(FormatValue(val.value))

                valc = "xm(""" & comp & """)"
                val = cdata.resolve(valc)
                inflow.Add(FormatValue(val.value))

                If SystemPhases <> "Vapor-Liquid" Then

                    ' /* first condensate stream
                    ' * */
                    valc = "xm1(""" & comp & """)"
                    val = cdata.resolve(valc)
                    out1flow.Add(FormatValue(val.value))

                    If cdata.lf2.value > 0.00001 Then
                        ' /* docond... when fl2/fl < 0.00001 then fl2 = 0
                        ' * */

                        ' /* Second Conderate stream
                        ' * */
                        valc = "xm2(""" & comp & """)"
                        val = cdata.resolve(valc)
                        out2flow.Add(FormatValue(val.value))
                    End If
                End If

                If cdata.vf.value > 0.00001 Then
                    'docond... when fv/f < 0.00001 then fv = 0

                    valc = "ym(""" & comp & """)"
                    val = cdata.resolve(valc)
                    vapflow.Add(FormatValue(val.value))
                End If

            End If
        Next

        ' Only the first window is titled "Composition", and each later window is marked as
        ' continued.
        If StartCol = 0 Then
            Table = BuildTable("Composition")
        Else
            Table = BuildTable("Composition (Contd.)")
        End If
        tab.appendChild(Table)

        Row = BuildTableHeaderRow()
        Table.appendChild(Row)

        ' Column 1 is a blank label column, so component columns start at 2.
        node = BuildRowDataElement(1, "", "HeaderCol")
        Row.appendChild(node)

        headerCount = 2

        Dim i As Integer = 0
        For Each s In headers

            ' Only indexes in the range StartCol up to StartCol+NCols-1 are kept. For example,
            ' with StartCol 6, components 6 to 11 become columns 2 to 7.
            If (i >= StartCol And i < StartCol + NCols) Then
                node = BuildRowDataElement(headerCount, s, s)
                Row.appendChild(node)
                headerCount += 1
            End If

            i += 1
        Next

        '-----------------------------------------------------------------------
        ' Create inlet composition row.
        '-----------------------------------------------------------------------
        headerCount = 2

        ' Data rows are created directly as "Row" elements, unlike the header row, which comes
        ' from BuildTableHeaderRow.
        Row = xDoc.CreateElement("Row")
        Table.appendChild(Row)

        node = BuildRowDataElement(1, "Inlet composition", "HeaderCol")
        Row.appendChild(node)

        i = 0
        For Each s In minflow
            If (i >= StartCol And i < StartCol + NCols) Then
                node = BuildRowDataElement(headerCount, s, "")
                Row.appendChild(node)
                headerCount += 1
            End If
            i += 1
        Next

        '-------------------------------------------------------------------
        ' Create liquid composition row.
        '-------------------------------------------------------------------
        headerCount = 2

        ' The liquid composition row is always written, because inflow is filled for every
        ' component.
        Row = xDoc.CreateElement("Row")
        Table.appendChild(Row)

        node = BuildRowDataElement(1, "Liquid composition", "HeaderCol")
        Row.appendChild(node)

        i = 0
        For Each s In inflow
            If (i >= StartCol And i < StartCol + NCols) Then
                node = BuildRowDataElement(headerCount, s, "")
                Row.appendChild(node)
                headerCount += 1
            End If
            i += 1
        Next


        '-----------------------------------------------------------------------
        ' Create liquid 1 composition row.
        '-----------------------------------------------------------------------
        If out1flow.Count > 0 Then
            headerCount = 2

            Row = xDoc.CreateElement("Row")
            Table.appendChild(Row)

            node = BuildRowDataElement(1, "Liquid 1 composition", "HeaderCol")
            Row.appendChild(node)

            i = 0
            For Each s In out1flow
                If (i >= StartCol And i < StartCol + NCols) Then
                    node = BuildRowDataElement(headerCount, s, "")
                    Row.appendChild(node)
                    headerCount += 1
                End If
                i += 1
            Next

        End If

        '-----------------------------------------------------------------------
        ' Create liquid 2 composition row.
        '-----------------------------------------------------------------------
        If out2flow.Count > 0 Then
            headerCount = 2

            Row = xDoc.CreateElement("Row")
            Table.appendChild(Row)

            node = BuildRowDataElement(1, "Liquid 2 composition", "HeaderCol")
            Row.appendChild(node)

            i = 0
            For Each s In out2flow
                If (i >= StartCol And i < StartCol + NCols) Then
                    node = BuildRowDataElement(headerCount, s, "")
                    Row.appendChild(node)
                    headerCount += 1
                End If
                i += 1
            Next

        End If

        '-----------------------------------------------------------------------
        ' Create vapor composition row.
        '-----------------------------------------------------------------------
        If vapflow.Count > 0 Then

            headerCount = 2

            Row = xDoc.CreateElement("Row")
            Table.appendChild(Row)

            node = BuildRowDataElement(1, "Vapor composition", "HeaderCol")
            Row.appendChild(node)

            i = 0
            For Each s In vapflow
                If (i >= StartCol And i < StartCol + NCols) Then
                    node = BuildRowDataElement(headerCount, s, "")
                    Row.appendChild(node)
                    headerCount += 1
                End If
                i += 1
            Next

        End If

        ' SetWidth is called only after all rows have been appended to the table.
        SetWidth(Table)

    End Sub

End Class
