' Builds the "Predicted vs Measured" section of an XML report for one fitting case, walking the
' case's active experiments and each experiment's measurements. For each measurement that passes a
' filter on the pot's specifications, it appends an experiment label, a measurement label and a
' table to the tab. Each table has a six-column header row, a row of units, and one data row per
' experiment time that has a measured point at the same time. All nodes are created through the
' shared xDoc, and all input data comes from ControlContext.
Imports System.Xml

Partial Friend Class Reporter

    ''' <summary>
    ''' Only appends children to tab and never reassigns it. FittingCaseName must be a key of
    ''' ControlContext.FittingCases, and every ID in the chain below must resolve in its collection.
    ''' </summary>
    Private Sub PopulatePredictedVsMeasuredTab(ByRef tab As XmlNode, FittingCaseName As String)

        Dim columnElement As XmlNode
        Dim headerRow As XmlNode
        Dim dataRow As XmlNode

        Dim fittingCase = ControlContext.FittingCases(FittingCaseName)
        Dim experimentsID = fittingCase.ActiveExperimentsSet.value
        Dim pot = ControlContext.Pot

        For Each experimentID As String In experimentsID

            Dim experiment = ControlContext.Experiments(experimentID)
            Dim measurementsID = experiment.MeasurementSet.value
            ' Indices into experiment.Times; each becomes one candidate data row, matched by time
            ' against the measurement's own points.
            Dim ntimesVector = experiment.NptsSet.value

            For Each measurementID As String In measurementsID

                Dim measure = experiment.measurements(measurementID)
                Dim measureValue As String = measure.Measurement.value

                ' Filter rules: Duty is kept only when the thermal spec is "Temperature",
                ' Temperature only when it is not, and Pressure only when P is not "Fixed". Any
                ' other kind is kept unless its name contains "flow", and that test is
                ' case-sensitive. Example: with ThermalSpec "Temperature", a "Temperature"
                ' measurement is skipped and a "Duty" one is kept.
                Dim process As Boolean = False
                Select Case measureValue
                    Case "Duty"
                        If pot.ThermalSpec.value = "Temperature" Then process = True
                    Case "Temperature"
                        If pot.ThermalSpec.value <> "Temperature" Then process = True
                    Case "Pressure"
                        If pot.P.spec <> "Fixed" Then process = True
                    Case Else
                        If Not measureValue.Contains("flow") Then process = True
                End Select

                If Not process Then Continue For

                ' The two label elements go before the table so that each table in the tab follows
                ' its experiment and measurement names.
                columnElement = BuildDataElement("Experiment", experimentID, "")
                tab.AppendChild(columnElement)

                columnElement = BuildDataElement("Measurement", measureValue, "")
                tab.AppendChild(columnElement)

                Dim table = BuildTable("Predicted vs Measured")
                tab.AppendChild(table)

                ' Columns are numbered 1 to 6 here, and the units row and data rows reuse the same
                ' numbers and names, so all three must stay in the same order.
                headerRow = BuildTableHeaderRow()
                table.AppendChild(headerRow)

                columnElement = BuildRowDataElement(1, "Time", "Time")
                headerRow.AppendChild(columnElement)
                columnElement = BuildRowDataElement(2, "Measured", "Measured")
                headerRow.AppendChild(columnElement)
                columnElement = BuildRowDataElement(3, "Predicted", "Predicted")
                headerRow.AppendChild(columnElement)
                columnElement = BuildRowDataElement(4, "% Error", "% Error")
                headerRow.AppendChild(columnElement)
                columnElement = BuildRowDataElement(5, "Std. residual", "Std. residual")
                headerRow.AppendChild(columnElement)
                columnElement = BuildRowDataElement(6, "Abs. residual", "Abs. residual")
                headerRow.AppendChild(columnElement)

                ' This second row carries units rather than values. % Error and Std. residual get
                ' blank units, and every other column uses the measurement's units.
                dataRow = xDoc.CreateElement("Row")
                table.AppendChild(dataRow)

                ' Units are read from element 1 of each collection, so element 1 must exist. Every
                ' time and value below is converted to these units, which keeps each table in a
                ' single unit.
                Dim timeUnits As String = experiment.Times(1).Units
                columnElement = BuildRowDataElement(1, timeUnits, "Time")
                dataRow.AppendChild(columnElement)

                ' Kinds not listed get empty units. They then reach the Case Else in the inner
                ' loop and get the header and units rows but no data rows.
                Dim measureUnits As String
                Select Case measureValue
                    Case "Duty"
                        measureUnits = measure.DutyValues(1).Units
                    Case "Temperature"
                        measureUnits = measure.TemperatureValues(1).Units
                    Case "Pressure"
                        measureUnits = measure.PressureValues(1).Units
                    Case "Molar holdup"
                        measureUnits = measure.MolarHoldupValues(1).Units
                    Case "Mass holdup"
                        measureUnits = measure.MassHoldupValues(1).Units
                    Case "Molar concentration"
                        measureUnits = measure.MolarConcValues(1).Units
                    Case "Mass concentration"
                        measureUnits = measure.MassConcValues(1).Units
                    Case Else
                        measureUnits = ""
                End Select

                columnElement = BuildRowDataElement(2, measureUnits, "Measured")
                dataRow.AppendChild(columnElement)
                columnElement = BuildRowDataElement(3, measureUnits, "Predicted")
                dataRow.AppendChild(columnElement)
                columnElement = BuildRowDataElement(4, "", "% Error")
                dataRow.AppendChild(columnElement)
                columnElement = BuildRowDataElement(5, "", "Std. residual")
                dataRow.AppendChild(columnElement)
                columnElement = BuildRowDataElement(6, measureUnits, "Abs. residual")
                dataRow.AppendChild(columnElement)

                ' Example: for experiment time 10.0 and measured times 5.0 and 10.00005, the
                ' second point matches and one row is written. An experiment time with no match
                ' writes nothing.
                For Each curveID As Integer In ntimesVector

                    ' These are the measurement's own point indices, which need not match the
                    ' experiment's, hence the search by time rather than by index.
                    Dim nTimes = measure.NptsSet.value
                    ' Reset for each experiment time, so a match from an earlier time cannot
                    ' produce a row.
                    Dim boolNptsInterval As Boolean = False
                    ' Declared outside the inner loop so that after Exit For it still holds the
                    ' matched index, which PercentError and StdResiduals use further down.
                    Dim nTime As Integer
                    Dim curveMeasured As Double
                    Dim curvePredict As Double
                    Dim curveAbsRes As Double

                    ' Converted to timeUnits so that it compares with measured times in the same
                    ' unit.
                    Dim timeVal As Double = experiment.Times(curveID).value(timeUnits)

                    For Each nTime In nTimes

                        Dim measuredVal As Double = measure.Times(nTime).Value(timeUnits)
                        If Math.Abs(timeVal - measuredVal) < 0.0001 Then

                            Select Case measureValue
                                Case "Duty"

                                    curveMeasured = measure.DutyValues(nTime).value(measureUnits)
                                    curvePredict = measure.DutyValuesCalc(nTime).value(measureUnits)
                                    curveAbsRes = measure.AbsResidualsDuty(nTime).value(measureUnits)

                                Case "Temperature"

                                    curveMeasured = measure.TemperatureValues(nTime).value(measureUnits)
                                    curvePredict = measure.TemperatureValuesCalc(nTime).value(measureUnits)
                                    curveAbsRes = measure.AbsResidualsTemperature(nTime).value(measureUnits)

                                Case "Pressure"

                                    curveMeasured = measure.PressureValues(nTime).value(measureUnits)
                                    curvePredict = measure.PressureValuesCalc(nTime).value(measureUnits)
                                    curveAbsRes = measure.AbsResidualsPressure(nTime).value(measureUnits)

                                Case "Molar holdup"

                                    curveMeasured = measure.MolarHoldupValues(nTime).value(measureUnits)
                                    curvePredict = measure.MolarHoldupValuesCalc(nTime).value(measureUnits)
                                    curveAbsRes = measure.AbsResidualsMolarHoldup(nTime).value(measureUnits)

                                Case "Mass holdup"

                                    curveMeasured = measure.MassHoldupValues(nTime).value(measureUnits)
                                    curvePredict = measure.MassHoldupValuesCalc(nTime).value(measureUnits)
                                    curveAbsRes = measure.AbsResidualsMassHoldup(nTime).value(measureUnits)

                                Case "Molar concentration"

                                    curveMeasured = measure.MolarConcValues(nTime).value(measureUnits)
                                    curvePredict = measure.MolarConcValuesCalc(nTime).value(measureUnits)
                                    curveAbsRes = measure.AbsResidualsMolarConc(nTime).value(measureUnits)

                                Case "Mass concentration"

                                    curveMeasured = measure.MassConcValues(nTime).value(measureUnits)
                                    curvePredict = measure.MassConcValuesCalc(nTime).value(measureUnits)
                                    curveAbsRes = measure.AbsResidualsMassConc(nTime).value(measureUnits)

                                Case Else
                                    ' A kind with no values of its own writes no row.
                                    Exit For
                            End Select

                            ' Exiting at once means the first point within tolerance wins, and any
                            ' later point at the same time is ignored.
                            boolNptsInterval = True
                            Exit For
                        End If
                    Next

                    ' The flag is True only after one of the listed kinds has filled the three
                    ' values, so no row is written with values left over from an earlier
                    ' iteration.
                    If boolNptsInterval Then

                        dataRow = xDoc.CreateElement("Row")
                        table.AppendChild(dataRow)

                        columnElement = BuildRowDataElement(1, FormatValue(timeVal), "Time")
                        dataRow.AppendChild(columnElement)

                        columnElement = BuildRowDataElement(2, FormatValue(curveMeasured), "Measured")
                        dataRow.AppendChild(columnElement)

                        columnElement = BuildRowDataElement(3, FormatValue(curvePredict), "Predicted")
                        dataRow.AppendChild(columnElement)

                        ' Read without a units argument, which matches the blank unit cells for
                        ' this column and the next. Indexed by nTime, the matched measurement
                        ' point, not by curveID.
                        Dim pcEr As Double = measure.PercentError(nTime).value
                        columnElement = BuildRowDataElement(4, FormatValue(pcEr), "% Error")
                        dataRow.AppendChild(columnElement)

                        Dim stdRes As Double = measure.StdResiduals(nTime).value
                        columnElement = BuildRowDataElement(5, FormatValue(stdRes), "Std. residual")
                        dataRow.AppendChild(columnElement)

                        columnElement = BuildRowDataElement(6, FormatValue(curveAbsRes), "Abs. residual")
                        dataRow.AppendChild(columnElement)

                    End If
                Next
            Next
        Next
    End Sub

End Class
