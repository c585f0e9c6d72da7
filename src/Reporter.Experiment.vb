' Builds a "Measurements" table for one named experiment and appends it to the given report node.
' The header row lists each measurement after the Measurement and Time columns. Fixed rows follow
' for component, phase, feed/product stream, units and standard error. Then there is one row per
' experiment time point, where a measurement's cell holds its value if that measurement has a time
' within 0.0001 of the row's time. Every row walks measurementset in the same order, so cells line
' up under their headers. If the set is empty, nothing is appended.
Imports System.Windows.Forms
Imports System.Xml

Partial Class Reporter

#Region "Experiment Tab population"

    ''' <summary>
    ''' The experiment is looked up by ExpName in ControlContext.Experiments, and the finished table
    ''' becomes a child of tab.
    ''' </summary>
    Private Sub PopulateMeasurementTab(ByRef tab As XmlNode, ExpName As String)

        Dim node As XmlNode, parent As XmlNode, tbl As XmlNode
        Dim ValueSource As Object
        Dim ValueElem As Object
        Dim compchargebasis As String
        Dim measurementset

        ValueSource = ControlContext.Experiments(ExpName)
        ValueElem = ValueSource.Reactor
        compchargebasis = ValueElem.CompChargeBasis.value
        measurementset = ValueSource.MeasurementSet.value

        Dim meas As Object
        Dim measName As String
        Dim NDoses As Integer
        Dim Mname As String, Cname As String, Pname As String, preferredUnits As String, Dname As String
        Dim val As Double
        Dim TimeIndex As Integer
        Dim tindex As Integer

        NDoses = ValueSource.NDoses.value

        ' With an empty measurement set the tab gets no table at all, not even an empty one.
        If measurementset.count > 0 Then

            tbl = BuildTable("Measurements")
            tab.AppendChild(tbl)
            parent = BuildTableHeaderRow()
            tbl.AppendChild(parent)
            node = BuildRowDataElement(1, "Measurement", "Measurement")
            parent.AppendChild(node)
            node = BuildRowDataElement(2, "Time", "Time")
            parent.AppendChild(node)
            ' tindex restarts at 2 in every row and is raised before each measurement, so the
            ' first measurement lands in column 3. For example, three measurements fill columns 3,
            ' 4 and 5 in each row.
            tindex = 2
            For Each measName In measurementset
                meas = ValueSource.Measurements(measName)
                tindex += 1
                Mname = meas.Measurement.value
                node = BuildRowDataElement(tindex, Mname, Mname)
                parent.AppendChild(node)

            Next

            parent = xDoc.CreateElement("Row")
            tbl.AppendChild(parent)
            ' The third argument repeats the column's header label (Measurement, Time or the
            ' measurement name), which ties each cell of the later rows to its header column.
            node = BuildRowDataElement(1, "Component", "Measurement")
            parent.AppendChild(node)
            node = BuildRowDataElement(2, "", "Time")
            parent.AppendChild(node)
            tindex = 2
            For Each measName In measurementset
                meas = ValueSource.Measurements(measName)
                tindex += 1
                Mname = meas.Measurement.value
                Cname = meas.ComponentID.value
                node = BuildRowDataElement(tindex, Cname, Mname)
                parent.AppendChild(node)

            Next

            parent = xDoc.CreateElement("Row")
            tbl.AppendChild(parent)
            node = BuildRowDataElement(1, "Phase", "Measurement")
            parent.AppendChild(node)
            node = BuildRowDataElement(2, "", "Time")
            parent.AppendChild(node)
            tindex = 2
            For Each measName In measurementset
                meas = ValueSource.Measurements(measName)
                tindex += 1
                Mname = meas.Measurement.value
                ' Contains is case-sensitive, so "Molar holdup" and "Mass concentration" get a
                ' phase, while names such as "Temperature" or "Duty" get a blank cell.
                If Mname.Contains("fraction") Or Mname.Contains("concentration") Or Mname.Contains("holdup") Then
                    Pname = meas.Phase.value
                Else
                    Pname = ""
                End If
                node = BuildRowDataElement(tindex, Pname, Mname)
                parent.AppendChild(node)
            Next

            parent = xDoc.CreateElement("Row")
            tbl.AppendChild(parent)
            node = BuildRowDataElement(1, "Feed/Product", "Measurement")
            parent.AppendChild(node)
            node = BuildRowDataElement(2, "", "Time")
            parent.AppendChild(node)
            tindex = 2
            For Each measName In measurementset
                meas = ValueSource.Measurements(measName)
                tindex += 1
                Mname = meas.Measurement.value
                ' Only names containing lowercase "flow", such as "Mass flow" and "Mole flow",
                ' show a stream ID; every other measurement leaves this cell empty.
                If Mname.Contains("flow") Then
                    Dname = meas.StreamID.value
                Else
                    Dname = ""
                End If
                node = BuildRowDataElement(tindex, Dname, Mname)
                parent.AppendChild(node)
            Next


            parent = xDoc.CreateElement("Row")
            tbl.AppendChild(parent)
            node = BuildRowDataElement(1, "Units", "Measurement")
            parent.AppendChild(node)
            ' The Time column's units are read from the experiment's first time entry, since these
            ' collections are indexed from 1.
            preferredUnits = ValueSource.Times(1).Units
            node = BuildRowDataElement(2, preferredUnits, "Time")
            parent.AppendChild(node)
            tindex = 2
            For Each measName In measurementset
                meas = ValueSource.Measurements(measName)
                tindex += 1
                Mname = meas.Measurement.value
                ' Each measurement kind shows the units of its first stored value. A name outside
                ' these nine cases gets a blank units cell.
                Select Case Mname
                    Case "Duty"
                        preferredUnits = meas.DutyValues(1).Units
                    Case "Temperature"
                        preferredUnits = meas.TemperatureValues(1).Units
                    Case "Pressure"
                        preferredUnits = meas.PressureValues(1).Units
                    Case "Molar holdup"
                        preferredUnits = meas.MolarHoldupValues(1).Units
                    Case "Mass holdup"
                        preferredUnits = meas.MassHoldupValues(1).Units
                    Case "Molar concentration"
                        preferredUnits = meas.MolarConcValues(1).Units
                    Case "Mass concentration"
                        preferredUnits = meas.MassConcValues(1).Units
                    Case "Mass flow"
                        preferredUnits = meas.MassFlowValues(1).Units
                    Case "Mole flow"
                        preferredUnits = meas.MoleFlowValues(1).Units
                    Case Else
                        preferredUnits = ""
                End Select
                node = BuildRowDataElement(tindex, preferredUnits, Mname)
                parent.AppendChild(node)
            Next

            parent = xDoc.CreateElement("Row")
            tbl.AppendChild(parent)
            node = BuildRowDataElement(1, "Standard Error", "Measurement")
            parent.AppendChild(node)
            node = BuildRowDataElement(2, "", "Time")
            parent.AppendChild(node)
            tindex = 2
            For Each measName In measurementset
                meas = ValueSource.Measurements(measName)
                tindex += 1
                Mname = meas.Measurement.value
                ' The standard error goes through FormatValue, the same formatter used for the
                ' time and value cells below.
                val = meas.Standard_error.value
                node = BuildRowDataElement(tindex, FormatValue(val), Mname)
                parent.AppendChild(node)
            Next

            Dim ntimes
            Dim idx As Integer
            Dim Value As Double, mValue As Double, measValue As Double
            Dim inrow As Boolean
            Dim timesIndex

            ' Each member of NptsSet is an index into ValueSource.Times, and each yields one data
            ' row, in the set's order.
            ntimes = ValueSource.NptsSet.value
            For Each TimeIndex In ntimes
                parent = xDoc.CreateElement("Row")
                tbl.AppendChild(parent)
                node = BuildRowDataElement(1, "", "Measurement")
                parent.AppendChild(node)
                ' Times are compared in current units, so the experiment time and the measurement
                ' times below share one unit basis.
                Value = ValueSource.Times(TimeIndex).value("CurrentUnits")
                node = BuildRowDataElement(2, FormatValue(Value), "Time")
                parent.AppendChild(node)

                tindex = 2
                For Each measName In measurementset

                    meas = ValueSource.Measurements(measName)
                    ' Each measurement has its own index set into its own Times, which need not
                    ' match the experiment's times in count or spacing.
                    timesIndex = meas.NptsSet.value
                    tindex += 1
                    Mname = meas.Measurement.value
                    ' inrow is reset for each measurement so that a measValue left over from an
                    ' earlier column is never written into this one.
                    inrow = False
                    For Each idx In timesIndex
                        mValue = meas.Times(idx).Value("CurrentUnits")
                        ' The first time within 0.0001 wins. For example, a row time of 1.5
                        ' matches a measurement time of 1.50004 (difference 0.00004), but not
                        ' 1.5002 (difference 0.0002).
                        If Math.Abs(Value - mValue) < 0.0001 Then
                            Select Case Mname
                                Case "Duty"
                                    measValue = meas.DutyValues(idx).value("CurrentUnits")
                                Case "Temperature"
                                    measValue = meas.TemperatureValues(idx).value("CurrentUnits")

                                Case "Pressure"
                                    measValue = meas.PressureValues(idx).value("CurrentUnits")

                                Case "Molar holdup"
                                    measValue = meas.MolarHoldupValues(idx).value("CurrentUnits")

                                Case "Mass holdup"
                                    measValue = meas.MassHoldupValues(idx).value("CurrentUnits")

                                Case "Molar concentration"
                                    measValue = meas.MolarConcValues(idx).value("CurrentUnits")

                                Case "Mass concentration"
                                    measValue = meas.MassConcValues(idx).value("CurrentUnits")

                                Case "Mass flow"
                                    measValue = meas.MassFlowValues(idx).value("CurrentUnits")

                                Case "Mole flow"
                                    measValue = meas.MoleFlowValues(idx).value("CurrentUnits")
                                Case Else
                                    ' A kind with no values of its own gets an empty cell.
                                    Exit For
                            End Select
                            ' inrow is set only after a known kind has supplied measValue; the
                            ' Case Else exit leaves it False.
                            inrow = True
                            Exit For
                        End If
                    Next
                    ' A measurement with no time close enough to the row's time gets an empty
                    ' cell, which keeps later columns from shifting left.
                    If inrow Then
                        node = BuildRowDataElement(tindex, FormatValue(measValue), Mname)
                    Else
                        node = BuildRowDataElement(tindex, "", Mname)
                    End If
                    parent.AppendChild(node)
                Next
            Next


        End If
    End Sub

#End Region

End Class
