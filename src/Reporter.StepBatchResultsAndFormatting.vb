' Builds the XML content of three result forms: a controller table, a table of active operating
' steps, and a batch timing tab. Each table gets a header row and data rows whose cells carry
' matching column numbers from BuildRowDataElement, and SetWidth then uses those numbers to size
' each column. Values come from expression strings such as Cont("name") passed to
' ControlContext.resolve and are shown in "CurrentUnits". Numbers pass through FormatValue, which
' reads the SigFig field that CacheSigFig sets, so CacheSigFig must run first for the user's
' precision to take effect.
Imports System.Xml
Imports System.Runtime.InteropServices

Partial Friend Class Reporter

''' <summary>
''' Header cells take column numbers 1 to 6, and each controller row fills the same numbers in the
''' same order. SetWidth depends on that match when it sizes the columns after all rows exist.
''' </summary>
Private Sub PopulateControllerMainTab(ByRef tab As XmlNode)
  Dim rowData As XmlNode
  Dim newItem
  Dim newTable As XmlNode
  Dim newtr As XmlNode
  Dim units As String
  Dim strEval As String
  Dim aCont As String

  Dim conts = ControlContext.Controllers.value
  newTable = BuildTable("Controller Results")
  tab.AppendChild(newTable)
  newtr = BuildTableHeaderRow()
  newTable.AppendChild(newtr)
  rowData = BuildRowDataElement(1, "", "HeaderCol")
  newtr.AppendChild(rowData)
  rowData = BuildRowDataElement(2, "SP", "SetPoint")
  newtr.AppendChild(rowData)
  rowData = BuildRowDataElement(3, "PV", "PV")
  newtr.AppendChild(rowData)
  rowData = BuildRowDataElement(4, "SP/PV Units", "SPPVUnits")
  newtr.AppendChild(rowData)
  rowData = BuildRowDataElement(5, "OP", "OP")
  newtr.AppendChild(rowData)
  rowData = BuildRowDataElement(6, "OP Units", "OPUnits")
  newtr.AppendChild(rowData)

  For Each aCont In conts
    newtr = xDoc.CreateElement("Row")
    newTable.AppendChild(newtr)

    rowData = BuildRowDataElement(1, aCont, "")
    newtr.AppendChild(rowData)

    ' The doubled quotes put the name inside quotes in the expression, so controller TC1 gives
    ' Cont("TC1"). The same string is then resolved once each for SP, PV and OP.
    strEval = "Cont(""" & aCont & """)"

    newItem = ControlContext.resolve(strEval).SP
    rowData = BuildRowDataElement(2, FormatValue(newItem.value("CurrentUnits")), "")
    newtr.AppendChild(rowData)

    newItem = ControlContext.resolve(strEval).PV
    rowData = BuildRowDataElement(3, FormatValue(newItem.value("CurrentUnits")), "")
    newtr.AppendChild(rowData)
    units = newItem.units("CurrentUnits")
    rowData = BuildRowDataElement(4, units, "")
    newtr.AppendChild(rowData)

    newItem = ControlContext.resolve(strEval).OP
    rowData = BuildRowDataElement(5, FormatValue(newItem.value("CurrentUnits")), "")
    newtr.AppendChild(rowData)
    units = newItem.units("CurrentUnits")
    rowData = BuildRowDataElement(6, units, "")
    newtr.AppendChild(rowData)
  Next
  SetWidth(newTable)
End Sub


''' <summary>
''' Returns Nothing when there are no operating steps, so no empty form is built. Otherwise the form
''' gets one Main tab.
''' </summary>
Private Function BuildOpStepResults() As XmlNode
    Dim newChild As XmlNode

    If ControlContext.OpSteps.value.count = 0 Then
      Return Nothing
  End If

  BuildOpStepResults = BuildResultsForm("Operating Step Results")
  newChild = BuildTab("Main")
  BuildOpStepResults.AppendChild(newChild)

  PopulateOpStepsMainTab(newChild)
  End Function

Private Sub PopulateOpStepsMainTab(ByRef tab As XmlNode)

  Dim rowData As XmlNode
  Dim newItem As Object
  Dim strKey As String
  Dim newTable As XmlNode
  Dim newtr As XmlNode
  Dim strEval As String
  Dim items = ControlContext.OpSteps.value
  Dim strEnd As String
  Dim ordKey As Integer
  Dim i As Integer
  Dim strList As New SortedList
  Dim eval As String
  ' Only the exact string "Yes" selects the OpStepModel expressions. Any other value uses OpStep.
  Dim usesModelPath As Boolean = (ControlContext.resolve("SUPPORTMULTIPLETRIGGERS").value = "Yes")

  newTable = BuildTable("Operating Step Results")
  tab.AppendChild(newTable)
  newtr = BuildTableHeaderRow()
  newTable.AppendChild(newtr)
  rowData = BuildRowDataElement(1, "Step", "HeaderCol")
  newtr.AppendChild(rowData)
  rowData = BuildRowDataElement(2, "Step End Time", "EndTime")
  newtr.AppendChild(rowData)
  rowData = BuildRowDataElement(3, "Units", "Units")
  newtr.AppendChild(rowData)

  'find all active triggers and their index#...sort by index

  For i = 1 To items.count
    If usesModelPath Then
      strEval = "OpStepModel(""" & items(i) & """)"
    Else
      strEval = "OpStep(""" & items(i) & """)"
    End If
    eval = "OpStepsValid(""" & items(i) & """)"
    If ControlContext.resolve(strEval).Active.value Then
      If CBool(ControlContext.resolve(eval).value) Then
        ordKey = CInt(ControlContext.resolve(strEval).Index.value)
        strList.Add(ordKey, items(i))
      End If
    End If
  Next

  ' Keys come out in ascending order, whatever the order of the steps in the source list. For
  ' example, steps with indices 3 and 1 produce the row for 1 first.
  For Each ordKey In strList.Keys
    strKey = strList(ordKey)
    newtr = xDoc.CreateElement("Row")
    newTable.AppendChild(newtr)

    rowData = BuildRowDataElement(1, strKey, "")
    newtr.AppendChild(rowData)

    ' This choice must repeat the one made in the collecting loop so that the end time is read
    ' from the same object that was checked for Active.
    If usesModelPath Then
      strEval = "OpStepModel(""" & strKey & """)"
    Else
      strEval = "OpStep(""" & strKey & """)"
    End If

    newItem = ControlContext.resolve(strEval).EndTime
    rowData = BuildRowDataElement(2, FormatValue(newItem.value("CurrentUnits")), "")
    newtr.AppendChild(rowData)
    strEnd = newItem.units("CurrentUnits")
    rowData = BuildRowDataElement(3, strEnd, "")
    newtr.AppendChild(rowData)
  Next
  SetWidth(newTable)
End Sub

  ''' <summary>
  ''' Unlike BuildOpStepResults, this always returns a form, even before any batch has run.
  ''' </summary>
  Private Function BuildMultipleBatchResults() As XmlNode
      Dim newChild As XmlNode
      BuildMultipleBatchResults = BuildResultsForm("Multiple Batch Results")
      newChild = BuildTab("Main")
      BuildMultipleBatchResults.AppendChild(newChild)

      PopulateBatchResultsMainTab(newChild)
  End Function

  Private Sub PopulateBatchResultsMainTab(ByRef tab As XmlNode)
    Dim newItem As Object
    Dim d As Double
    Dim u As String
    Dim newData As XmlNode

    newItem = ControlContext.BatchNumber
    newData = BuildDataElement("Batch number", newItem, False)
    tab.AppendChild(newData)

    ' Only this exact end condition shows the fixed count. Any other value shows the maximum
    ' count.
    If ControlContext.EndCondition.value = "Fixed number of batches" Then
      newItem = ControlContext.NumberOfBatches
    Else
      newItem = ControlContext.MaxNumberOfBatches
    End If

  newData = BuildDataElement("Number of batches", newItem, False)
  tab.AppendChild(newData)

    ' With ACMObject set, the time since the batch started is taken from the simulation's display
    ' time and its experiment unit. Otherwise it is taken from CurrentTime.
    If Not ACMObject Is Nothing Then
      d = ACMObject.Simulation.DisplayTime
      u = ACMObject.Simulation.ExperimentTimeUnit
    Else
      d = ControlContext.CurrentTime.value("CurrentUnits")
      u = ControlContext.CurrentTime.units("CurrentUnits")
    End If
    newData = BuildDataElement("Time from start of batch", FormatValue(d), u)
    tab.AppendChild(newData)

    d = ControlContext.CurrentTotalTime.value("CurrentUnits")
    u = ControlContext.CurrentTotalTime.units("CurrentUnits")
    newData = BuildDataElement("Time from start of first batch", FormatValue(d), u)
    tab.AppendChild(newData)

  End Sub

''' <summary>
''' First rounds the value to SigFig significant digits by formatting it in exponent form and
''' parsing the result back. It then picks a pattern by magnitude so that the integer digits plus
''' the decimals come to about SigFig. For example, with SigFig 4, 12.3456 becomes "1.235e+001",
''' which parses to 12.35, and the "##.##" pattern then gives "12.35".
''' </summary>
Private Function FormatValue(ByVal value As Double) As String
    Dim d As Double
    Dim p As String

    p = "#." & New String("#"c, Math.Max(SigFig - 1, 0)) & "e+000"
    d = Convert.ToDouble(Format(value, p))

    ' Magnitudes below 1e-9 are shown as "0" rather than as a tiny exponent.
    If Math.Abs(d) < 0.000000001 Then Return "0"
    Select Case Math.Abs(d)
      Case 0
        Return Format(d, "0.0")
      ' Values below 0.001 and from 100000 upward use exponent form with at least two exponent
      ' digits.
      Case Is < 0.001
        Return Format(d, "#." & New String("#"c, Math.Max(SigFig - 1, 0)) & "e+00")
      Case Is < 1
        Return Format(d, "0." & New String("#"c, SigFig))
      Case Is < 10
        Return Format(d, "#." & New String("#"c, Math.Max(SigFig - 1, 0)))
      Case Is < 100
        Return Format(d, "##." & New String("#"c, Math.Max(SigFig - 2, 0)))
      Case Is < 1000
        Return Format(d, "###." & New String("#"c, Math.Max(SigFig - 3, 0)))
      Case Is < 10000
        Return Format(d, "####." & New String("#"c, Math.Max(SigFig - 4, 0)))
      Case Is < 100000
        Return Format(d, "#####." & New String("#"c, Math.Max(SigFig - 5, 0)))
      Case Else
        Return Format(d, "#." & New String("#"c, Math.Max(SigFig - 1, 0)) & "e+00")
    End Select
  End Function

  ''' <summary>
  ''' Leaves SigFig unchanged when ACMObject is Nothing. The registry key is built from the first
  ''' two dot-separated parts of the application version.
  ''' </summary>
  Private Sub CacheSigFig()
    Dim reg As Microsoft.Win32.RegistryKey
    Dim ver() As String

    If ACMObject Is Nothing Then Exit Sub
    Try
      ver = System.Text.RegularExpressions.Regex.Split(ControlContext.Application.Version, "\.")
      reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\AspenTech\AMSystem\" & ver(0) & "." & ver(1) & "\Settings\Preferences", False)
      ' The value is clamped to at least 1 here, but the next check replaces any stored value
      ' below 1 with 6, so a stored 0 ends up as 6.
      SigFig = Math.Max(CInt(reg.GetValue("SigFig")), 1)

      If CInt(reg.GetValue("SigFig")) < 1 Then
        SigFig = 6
      End If
      reg.Close()

    Catch ex As Exception
      SigFig = 6
    End Try
  End Sub

  ''' <summary>
  ''' For each column number from 1 to the header cell count, this gathers that column's cells from
  ''' every child row, header included. It then writes two attributes on the header cell: the
  ''' longest text length in characters as Width, and the widest measured text in twips as
  ''' TwipWidth.
  ''' </summary>
  Private Sub SetWidth(table As XmlNode)
      Dim nodes As XmlNodeList
      Dim txt As String
      Dim targetNode As XmlNode
      Dim newAttr As XmlAttribute
      Dim newWidth As Integer
      Dim newTwipWidth As Integer
      Dim j As Integer
      Dim i As Integer

      'adds a width to the datarowelement header nodes... applies width to cells, if widths are not included, IE uses some default

      i = table.SelectNodes("HeaderRow/RowDataElement").Count
      If i = 0 Then Exit Sub

      For j = 1 To i
          txt = "*/RowDataElement[@ColNumber='" & j & "']"
          nodes = table.SelectNodes(txt)
          If nodes.Count <> 0 Then
              newWidth = FindLongestValue(nodes)

              newTwipWidth = FindTwipLength(nodes)

              txt = "HeaderRow/RowDataElement[@ColNumber='" & j & "']"
              targetNode = table.SelectSingleNode(txt)
              newAttr = xDoc.CreateAttribute("Width")
              newAttr.InnerText = newWidth.ToString
              targetNode.Attributes.Append(newAttr)

              'generates the Twipwidth for resizing the cells
              newAttr = xDoc.CreateAttribute("TwipWidth")
              newAttr.InnerText = newTwipWidth.ToString
              targetNode.Attributes.Append(newAttr)
          End If
      Next
  End Sub

  ''' <summary>
  ''' The resolution is read from a Graphics for the whole screen (a null window handle). As a side
  ''' effect, it is stored in the shared PixelsPerInch field.
  ''' </summary>
  Private Function TwipsToPixels(ByVal Twips As Integer, ByVal IsHorizontal As Boolean) As Integer

      Dim g As Graphics
      Dim dc As IntPtr

      g = Graphics.FromHwnd(IntPtr.Zero)
      dc = g.GetHdc()
      ' The Graphics is busy while its device context is held, so it is released before the
      ' resolution is read.
      g.ReleaseHdc(dc)

      If IsHorizontal = True Then
          PixelsPerInch = g.DpiX
      Else
          PixelsPerInch = g.DpiY
      End If
      g.Dispose()

      Return CInt(Twips / TwipsPerInch * PixelsPerInch)

  End Function
  Private Function PixelsToTwips(ByVal Pixels As Integer, ByVal IsHorizontal As Boolean) As Integer
      Dim g As Graphics
      Dim dc As IntPtr
      Dim inches As Double

      g = Graphics.FromHwnd(IntPtr.Zero)
      dc = g.GetHdc()
      ' The Graphics is busy while its device context is held, so it is released before the
      ' resolution is read.
      g.ReleaseHdc(dc)

      If IsHorizontal = True Then
          PixelsPerInch = g.DpiX
      Else
          PixelsPerInch = g.DpiY
      End If
      g.Dispose()

      ' Pixels are converted to inches at the current screen resolution and then scaled by
      ' TwipsPerInch.
      inches = Pixels / PixelsPerInch
      Return CInt(inches * TwipsPerInch)

  End Function
  ''' <summary>
  ''' Each cell's text is measured with an extra "X" as padding, using theFont on a graphics from
  ''' the measuring form. The largest pixel width is kept and then converted to twips horizontally.
  ''' </summary>
  Private Function FindTwipLength(nodes As XmlNodeList) As Integer
      Dim newItem As XmlNode
      Dim newLength As Integer = 0

      Dim aFrm As New dlgFontMeasure()

      Dim aGraphics As Graphics = aFrm.CreateGraphics
      For Each newItem In nodes
          ' MeasureString returns a fractional width, which is rounded to an Integer when it is
          ' stored in newLength.
          newLength = Math.Max(newLength, aGraphics.MeasureString(newItem.InnerText + "X", theFont).Width)
      Next

      newLength = PixelsToTwips(newLength, True)
      aFrm.Dispose()
      aGraphics.Dispose()

      Return newLength
  End Function

  ''' <summary>
  ''' Counts characters rather than rendered width. An empty node list gives 0.
  ''' </summary>
  Private Function FindLongestValue(nodes As XmlNodeList) As Integer
    Dim newItem As XmlNode
    Dim newLength As Integer = 0

    For Each newItem In nodes
      newLength = Math.Max(newLength, newItem.InnerText.Length)
    Next

    Return newLength
  End Function

End Class
