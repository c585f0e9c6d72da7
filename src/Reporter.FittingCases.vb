' Adds the fitting-case section to an XML report. BuildFittingCases first calls BuildNodes to
' create one "Fitting Case" node per name in ControlContext.FittingCasesSet. It then finds each
' node again, appends three tabs to it and fills each one. The two populate methods shown here
' look up the same case object in ControlContext.FittingCases by name and build their elements
' through the shared xDoc. The Configure tab holds the model, the fitting option, the selected
' parameters, the experiments and the starting parameter settings. The Estimated Parameters tab
' holds the fitted values, their error bounds and the pairwise correlations.
Imports System.Xml

Partial Friend Class Reporter

    Private Sub BuildFittingCases(ByRef head As XmlNode)
        Dim caseNames As Object
        Dim name As String
        Dim i As Integer
        Dim n As XmlNode
        Dim tab As XmlNode
        caseNames = ControlContext.FittingCasesSet.value
        BuildNodes(head, "FittingCasesSet", "Fitting Case", "FittingCasesValid", False)
        ' The loop runs from 1 to count, so the collection is read with 1-based indexes. An empty
        ' set produces case nodes from BuildNodes but appends no tabs.
        For i = 1 To caseNames.count
            name = caseNames(i)
            ' This works only because BuildNodes above has already created a node under head for
            ' each case name. If no node matches, n is Nothing and the AppendChild call below
            ' throws.
            n = FindNode(name, "Fitting Case", head)
            ' Each tab is attached before it is filled, and the three tabs are added in a fixed
            ' order, so every case shows Configure, Estimated Parameters and Predicted vs Measured
            ' in that sequence.
            tab = BuildTab("Configure")
            n.AppendChild(tab)
            PopulateConfigureTab(tab, name)
            tab = BuildTab("Estimated Parameters")
            n.AppendChild(tab)
            PopulateEstimatedParametersTab(tab, name)
            tab = BuildTab("Predicted vs Measured")
            n.AppendChild(tab)
            PopulatePredictedVsMeasuredTab(tab, name)
        Next i
    End Sub

    Private Sub PopulateConfigureTab(ByRef tab As XmlNode, ByVal FittingCaseName As String)
        Dim fittingCase As Object = ControlContext.FittingCases(FittingCaseName)
        Dim xExperimentsSet As Object = fittingCase.ExperimentsSet.value
        Dim xSelectedVarsSet As Object = fittingCase.SelectedVarsSet.value
        Dim value As Object
        value = fittingCase.ReactionModel
        Dim n As XmlNode
        n = BuildDataElement("Reaction model to be fitted", value, False)
        tab.AppendChild(n)
        value = fittingCase.FittingOption
        n = BuildDataElement("Fitting option", value, False)
        tab.AppendChild(n)
        Dim s As String
        Dim z As String
        ' Joins the selected parameter names with commas and no leading separator. For example,
        ' the set {k1, Ea} gives "k1,Ea", and an empty set leaves the value as "".
        s = ""
        For Each z In xSelectedVarsSet
            If s = "" Then
                s = z
            Else
                s = s & "," & z
            End If
        Next z
        n = BuildDataElement("Selected parameters", s, "")
        tab.AppendChild(n)
        Dim n2 As XmlNode
        Dim x As String
        n2 = BuildTable("Selected experiments")
        tab.AppendChild(n2)
        Dim n3 As XmlNode
        n3 = BuildTableHeaderRow()
        n2.AppendChild(n3)
        ' The header cells use the same column numbers and keys as the data rows below, so each
        ' header sits over its column. Here column 4 has the key "Active".
        n = BuildRowDataElement(1, "Experiment", "Experiment")
        n3.AppendChild(n)
        n = BuildRowDataElement(2, "Specification", "Specification")
        n3.AppendChild(n)
        n = BuildRowDataElement(3, "Weight", "Weight")
        n3.AppendChild(n)
        n = BuildRowDataElement(4, "Active/Inactive", "Active")
        n3.AppendChild(n)
        Dim active As String
        ' Adds one row per experiment. The specification and weight are written as stored, without
        ' FormatValue.
        For Each x In xExperimentsSet
            n3 = xDoc.CreateElement("Row")
            n2.AppendChild(n3)
            n = BuildRowDataElement(1, x, "Experiment")
            n3.AppendChild(n)
            n = BuildRowDataElement(2, fittingCase.ExperimentSpec(x).value, "Specification")
            n3.AppendChild(n)
            n = BuildRowDataElement(3, fittingCase.ExperimentWeight(x).value, "Weight")
            n3.AppendChild(n)
            ' The stored flag is read as a Boolean and written as the text "Active" or "Inactive"
            ' rather than True/False.
            If fittingCase.ExperimentActive(x).value Then
                active = "Active"
            Else
                active = "Inactive"
            End If
            n = BuildRowDataElement(4, active, "Active")
            n3.AppendChild(n)
        Next x
        n2 = BuildTable("Parameter estimates")
        tab.AppendChild(n2)
        n3 = BuildTableHeaderRow()
        n2.AppendChild(n3)
        n = BuildRowDataElement(1, "Parameter", "Parameter")
        n3.AppendChild(n)
        n = BuildRowDataElement(2, "Value", "Value")
        n3.AppendChild(n)
        n = BuildRowDataElement(3, "Units", "Units")
        n3.AppendChild(n)
        n = BuildRowDataElement(4, "Spec", "Spec")
        n3.AppendChild(n)
        n = BuildRowDataElement(5, "Lower", "Lower")
        n3.AppendChild(n)
        n = BuildRowDataElement(6, "Upper", "Upper")
        n3.AppendChild(n)
        n = BuildRowDataElement(7, "Scale", "Scale")
        n3.AppendChild(n)
        n = BuildRowDataElement(8, "Base param", "Base param")
        n3.AppendChild(n)
        Dim x2 As Object
        ' Adds one row per selected parameter, with its settings looked up by name in
        ' AvailableVars. The numeric fields (initial value, bounds, scale) pass through
        ' FormatValue, while unit, spec and base parameter are written raw.
        For Each x In xSelectedVarsSet
            x2 = fittingCase.AvailableVars(x)
            n3 = xDoc.CreateElement("Row")
            n2.AppendChild(n3)
            n = BuildRowDataElement(1, x, "Parameter")
            n3.AppendChild(n)
            n = BuildRowDataElement(2, FormatValue(x2.InitialVal.value), "Value")
            n3.AppendChild(n)
            n = BuildRowDataElement(3, x2.Unit.value, "Units")
            n3.AppendChild(n)
            n = BuildRowDataElement(4, x2.SpecV.value, "Spec")
            n3.AppendChild(n)
            n = BuildRowDataElement(5, FormatValue(x2.LowerBound.value), "Lower")
            n3.AppendChild(n)
            n = BuildRowDataElement(6, FormatValue(x2.UpperBound.value), "Upper")
            n3.AppendChild(n)
            n = BuildRowDataElement(7, FormatValue(x2.ScaleV.value), "Scale")
            n3.AppendChild(n)
            n = BuildRowDataElement(8, x2.BaseParameter.value, "Base param")
            n3.AppendChild(n)
        Next x
    End Sub

    Private Sub PopulateEstimatedParametersTab(ByRef tab As XmlNode, ByVal FittingCaseName As String)
        Dim fittingCase As Object = ControlContext.FittingCases(FittingCaseName)
        Dim xSelectedVarsSet As Object = fittingCase.SelectedVarsSet.value
        Dim xEstimatedVarsSet As Object = fittingCase.EstimatedVarsSet.value
        Dim n As XmlNode
        Dim n1 As XmlNode
        Dim n2 As XmlNode
        Dim x As String
        Dim x2 As Object
        n1 = BuildTable("Parameter estimates")
        tab.AppendChild(n1)
        n2 = BuildTableHeaderRow()
        n1.AppendChild(n2)
        n = BuildRowDataElement(1, "Parameter", "Parameter")
        n2.AppendChild(n)
        n = BuildRowDataElement(2, "Value", "Value")
        n2.AppendChild(n)
        n = BuildRowDataElement(3, "Units", "Units")
        n2.AppendChild(n)
        n = BuildRowDataElement(4, "Std. error", "Std. error")
        n2.AppendChild(n)
        ' Both confidence-bound columns use the numbers 6 and 7 in the header and in the data
        ' rows, so they line up with each other.
        n = BuildRowDataElement(6, "95% confidence interval: Lower", "95% confidence interval: Lower")
        n2.AppendChild(n)
        n = BuildRowDataElement(7, "95% confidence interval: Upper", "95% confidence interval: Upper")
        n2.AppendChild(n)
        ' These rows come from EstimatedVarsSet, not the selected set, so a parameter that was
        ' selected but not estimated has no row here. The standard error is written without
        ' FormatValue.
        For Each x In xEstimatedVarsSet
            x2 = fittingCase.AvailableVars(x)
            n2 = xDoc.CreateElement("Row")
            n1.AppendChild(n2)
            n = BuildRowDataElement(1, x, "Parameter")
            n2.AppendChild(n)
            n = BuildRowDataElement(2, FormatValue(x2.EstimatedVal.value), "Value")
            n2.AppendChild(n)
            n = BuildRowDataElement(3, x2.Unit.value, "Units")
            n2.AppendChild(n)
            n = BuildRowDataElement(4, x2.StdError.value, "Std. error")
            n2.AppendChild(n)
            n = BuildRowDataElement(6, FormatValue(x2.L95.value), "95% confidence interval: Lower")
            n2.AppendChild(n)
            n = BuildRowDataElement(7, FormatValue(x2.U95.value), "95% confidence interval: Upper")
            n2.AppendChild(n)
        Next x
        n1 = BuildTable("Correlation matrix")
        tab.AppendChild(n1)
        n2 = BuildTableHeaderRow()
        n1.AppendChild(n2)
        n = BuildRowDataElement(1, "Parameter 1", "Parameter 1")
        n2.AppendChild(n)
        n = BuildRowDataElement(2, "Parameter 2", "Parameter 2")
        n2.AppendChild(n)
        n = BuildRowDataElement(3, "Correlation", "Correlation")
        n2.AppendChild(n)
        Dim x3 As String
        Dim x4 As Object
        Dim r As Double
        ' The nested loops give every ordered pair of distinct estimated parameters, so both (a,
        ' b) and (b, a) appear. The x <> x3 test skips the diagonal, so n parameters give n*(n-1)
        ' rows; for example, 3 parameters give 6 rows.
        For Each x In xEstimatedVarsSet
            x2 = fittingCase.AvailableVars(x)
            For Each x3 In xEstimatedVarsSet
                x4 = fittingCase.AvailableVars(x3)
                If x <> x3 Then
                    n2 = xDoc.CreateElement("Row")
                    n1.AppendChild(n2)
                    n = BuildRowDataElement(1, x, "Parameter 1")
                    n2.AppendChild(n)
                    n = BuildRowDataElement(2, x3, "Parameter 2")
                    n2.AppendChild(n)
                    ' The correlation is stored in a Double before formatting, so a value that
                    ' cannot convert to a number throws here.
                    r = fittingCase.Correlation(x, x3).value
                    n = BuildRowDataElement(3, FormatValue(r), "Correlation")
                    n2.AppendChild(n)
                End If
            Next x3
        Next x
    End Sub


End Class
