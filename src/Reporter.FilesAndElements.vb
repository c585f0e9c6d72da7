' Writes batch reports to disk and builds the XML elements that fill them. ClaimFile opens the
' output stream, falling back to the application's working folder if it has to, and ReleaseFile
' closes the shared fsReport stream. CacheXSLData reads the registry for the stylesheet folder and
' file names. TransformFile needs those values: it runs the stylesheet for sReportFormat over the
' shared xDoc and writes the result into fsReport. The Build* helpers create detached nodes on
' xDoc, and BuildNodes uses them to list collection items in index order with their status.
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports AspenCustomModelerLibrary
Partial Friend Class Reporter

    '--------------------------File Catch ----------------------------------
    Private Function ClaimFile(ByVal fName As String) As FileStream
        ' FileMode.Create truncates an existing report, and FileShare.Read lets other programs
        ' read it while it is being written. Every failure path returns Nothing, so callers must
        ' check the result before writing.
        Try
            Return File.Open(fName, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
        Catch exc As DirectoryNotFoundException
            ' A missing folder is reported to the user and the running simulation is interrupted.
            MsgBox("The directory for file " & fName & " does not exist" & vbCrLf &
                    "Please select another location for this file and try again.",
                    MsgBoxStyle.Critical, "Reporting Error")
            ACMObject.Simulation.Interrupt(False)
            Return Nothing
        Catch exc As IOException
            ' DirectoryNotFoundException derives from IOException, so it must stay above this
            ' handler or it would be caught here. Any remaining IOException, such as a sharing
            ' violation, is reported as the file being in use.
            MsgBox("The file " & fName & " is in use by another process" & vbCrLf &
                "Please close this file and try again. (ClaimFile).",
                MsgBoxStyle.Critical, "Reporting Error")
            ACMObject.Simulation.Interrupt(False)
            Return Nothing
        Catch exc As Exception
            ' Other errors, such as an access denial, trigger a retry with the same file name in
            ' the working folder. For example, "C:\Locked\run.txt" with working folder "D:\Work"
            ' becomes "D:\Work\run.txt".
            Try
                Dim sFname As String = IO.Path.GetFileName(fName)
                Dim DPath As String = ControlContext.Application.WorkingFolder
                Dim fs = File.Open(Path.Combine(DPath, sFname), FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
                ControlContext.Application.Msg("  ")
                ControlContext.Application.Msg("WARNING:")
                ' The warning uses sReportPath before it is reassigned below, so it names the
                ' location that failed.
                ControlContext.Application.Msg("Unable to create report in " & sReportPath & ".")
                ControlContext.Application.Msg("Report will be created in " & DPath & ".")
                ' Updating sReportPath sends later references to the folder where the report was
                ' actually created.
                sReportPath = DPath
                Return fs
            Catch exc2 As Exception
                ' If the fallback also fails, the error is only logged and the simulation is not
                ' interrupted.
                ControlContext.Application.Msg("Exception")
                ControlContext.Application.Msg("Unhandled Error in Reporting (ClaimFile): " & exc2.Message)
                ControlContext.Application.Msg("                             " & exc2.StackTrace)
                Return Nothing
            End Try

        End Try
    End Function
    ''' <summary>
    ''' The fname argument is not used; only the shared fsReport stream is closed. The result is
    ''' True if a stream was open, so a second call returns False.
    ''' </summary>
    Private Function ReleaseFile(ByVal fname As String) As Boolean
        If fsReport IsNot Nothing Then

            fsReport.Close()
            fsReport = Nothing

            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The header and inputs flags are cleared only when the batch number is 1; for other batches
    ''' the flags keep their values.
    ''' </summary>
    Public Sub Restart()
        ReleaseXMLFile()
        If ControlContext.BatchNumber.value = 1 Then
            bHeaderAdded = False
            bInputsAdded = False
        End If
    End Sub

    ''' <summary>
    ''' The in-memory xDoc is read through an XmlNodeReader and the transformed output goes to
    ''' fsReport. Passing Nothing as the encoding makes XmlTextWriter write UTF-8.
    ''' </summary>
    Private Sub TransformFile()
        Dim writer As XmlTextWriter
        Dim xslResolver As XmlUrlResolver
        Dim xslComp As XslCompiledTransform
        Dim xsrtOutput As XmlNodeReader
        Dim fName As String
        'Create the XslCompiledTransform and load the Xml file into memory.
        xslResolver = New XmlUrlResolver()
        xslComp = New XslCompiledTransform()
        xsrtOutput = New XmlNodeReader(xDoc)
        Try
            ' The four cases differ only in the stylesheet file. Any other sReportFormat value,
            ' including lower case, writes nothing and logs nothing. If CacheXSLData failed, every
            ' name is empty, the path becomes "\", and Load throws into the general handler below.
            Select Case sReportFormat
                Case "TXT"
                    writer = New XmlTextWriter(fsReport, Nothing)
                    fName = sXSLLocation & "\" & sTXTFile
                    xslComp.Load(fName)
                    xslComp.Transform(xsrtOutput, Nothing, writer, xslResolver)
                    ' XmlTextWriter.Close also closes the underlying fsReport stream. The field is
                    ' left non-null, and closing it again in ReleaseFile does not throw.
                    writer.Close()
                Case "RTF"
                    writer = New XmlTextWriter(fsReport, Nothing)
                    fName = sXSLLocation & "\" & sRTFFile
                    xslComp.Load(fName)
                    xslComp.Transform(xsrtOutput, Nothing, writer, xslResolver)
                    writer.Close()
                Case "CSV"
                    writer = New XmlTextWriter(fsReport, Nothing)
                    fName = sXSLLocation & "\" & sCSVFile
                    xslComp.Load(fName)
                    xslComp.Transform(xsrtOutput, Nothing, writer, xslResolver)
                    writer.Close()
                Case "HTML"
                    writer = New XmlTextWriter(fsReport, Nothing)
                    fName = sXSLLocation & "\" & sHTMLFile
                    xslComp.Load(fName)
                    xslComp.Transform(xsrtOutput, Nothing, writer, xslResolver)
                    writer.Close()
            End Select
        Catch exc1 As IOException
            ControlContext.Application.Msg("IO Exception")
            ControlContext.Application.Msg("Error in Reporting (TransformFile): " & exc1.Message)
            ControlContext.Application.Msg("                                    " & exc1.StackTrace)

        Catch exc2 As XsltException
            ControlContext.Application.Msg("XSLT Exception")
            ControlContext.Application.Msg("Error in Reporting (TransformFile): " & exc2.Message)
            ControlContext.Application.Msg("                                    " & exc2.StackTrace)

        Catch exc As Exception
            ControlContext.Application.Msg("Error in Reporting (TransformFile): " & exc.Message)
            ControlContext.Application.Msg("                                    " & exc.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' The application version is split on dots, and its first two parts pick the registry keys. A
    ''' version "A.B.C" gives "...\AMSystem\A.B\Dir" and "...\Products\BSPAB". A version with fewer
    ''' than two parts throws IndexOutOfRangeException, which the outer handler catches.
    ''' </summary>
    Private Sub CacheXSLData()
        Try
            Dim ver() As String
            Dim rkey As RegistryKey

            ver = Regex.Split(ControlContext.Application.Version, "\.")
            rkey = Registry.LocalMachine.OpenSubKey("Software\AspenTech\AMSystem\" & ver(0) & "." & ver(1) & "\Dir", False)
            ' OpenSubKey returns Nothing for a missing key, and the NullReferenceException that
            ' follows lands in the outer handler, which clears every name.
            sXSLLocation = rkey.GetValue("Bin")
            rkey.Close()
            ' The product version is optional; if its key or value cannot be read, the application
            ' version string is used instead.
            Try
                rkey = Registry.LocalMachine.OpenSubKey("Software\Aspentech\Setup\Products\BSP" & ver(0) & ver(1))
                sATProductVersion = rkey.GetValue("ATProductVersion")
                rkey.Close()
            Catch ex As Exception
                sATProductVersion = ControlContext.Application.Version
            End Try

            ' The file names are set only after the Bin folder is read, so TransformFile combines
            ' them with sXSLLocation.
            sTXTFile = "ReportToTxt.xslt"
            sRTFFile = "ReportToRTF.xslt"
            sCSVFile = "ReportToCSV.xslt"
            sHTMLFile = "ReportToHtml.xslt"
            sSchemaFile = "ReportSchema.xsd"
        Catch exc As Exception
            ControlContext.Application.Msg("There has been an problem reading values from the registry")
            ControlContext.Application.Msg("Please contact Customer Support")
            ControlContext.Application.Msg("Exception in reading HKLM Dir registry setting")
            ControlContext.Application.Msg("Exception: " & exc.Message & vbCrLf & exc.StackTrace)
            ControlContext.Application.Msg("It will not be possible to produce reports")
            ' Empty names make any later transform fail inside TransformFile's handlers instead of
            ' here.
            sXSLLocation = ""
            sTXTFile = ""
            sRTFFile = ""
            sCSVFile = ""
            sHTMLFile = ""
            sSchemaFile = ""
        End Try
    End Sub
    ''' <summary>
    ''' The root is created but not appended; the caller must attach it to xDoc. The attribute is
    ''' placed in the reserved xmlns namespace, so it declares the xsi prefix for schema-instance
    ''' attributes.
    ''' </summary>
    Private Function BuildRoot() As XmlNode
        Dim root As XmlNode
        Dim att As XmlAttribute

        root = xDoc.CreateElement("BatchSepReportDocument")
        att = xDoc.CreateAttribute("xmlns", "xsi", "http://www.w3.org/2000/xmlns/")
        att.InnerText = "http://www.w3.org/2001/XMLSchema-instance"
        root.Attributes.Append(att)
        Return root
    End Function

    ''' <summary>
    ''' NodeType is added only when it is non-empty, so callers that omit it get a Name attribute
    ''' alone.
    ''' </summary>
    Private Function BuildInputForm(ByVal name As String, Optional ByVal nodeType As String = "") As XmlNode
        Dim NameAtt As XmlAttribute
        Dim inputFormNode As XmlNode
        inputFormNode = xDoc.CreateElement("InputForm")
        NameAtt = xDoc.CreateAttribute("Name")
        NameAtt.InnerText = name
        inputFormNode.Attributes.Append(NameAtt)
        If nodeType <> "" Then
            NameAtt = xDoc.CreateAttribute("NodeType")
            NameAtt.InnerText = nodeType
            inputFormNode.Attributes.Append(NameAtt)
        End If
        Return inputFormNode
    End Function

    ''' <summary>
    ''' Like the other Build helpers, this returns a detached node that the caller must append.
    ''' </summary>
    Private Function BuildResultsForm(ByVal name As String) As XmlNode
        Dim NameAtt As XmlAttribute
        Dim resultsFormNode As XmlNode
        resultsFormNode = xDoc.CreateElement("ResultsForm")
        NameAtt = xDoc.CreateAttribute("Name")
        NameAtt.InnerText = name
        resultsFormNode.Attributes.Append(NameAtt)
        Return resultsFormNode
    End Function

    Private Function BuildTab(ByVal name As String) As XmlNode
        Dim NameAtt As XmlAttribute
        Dim tabNode As XmlNode
        tabNode = xDoc.CreateElement("Tab")
        NameAtt = xDoc.CreateAttribute("Name")
        NameAtt.InnerText = name
        tabNode.Attributes.Append(NameAtt)
        Return tabNode
    End Function
    ''' <summary>
    ''' Produces a Table element identified only by its Name attribute; rows are appended by
    ''' callers.
    ''' </summary>
    Private Function BuildTable(ByVal Name As String) As XmlNode
        Dim tableNode As XmlNode
        Dim NameAtt As XmlAttribute
        tableNode = xDoc.CreateElement("Table")
        NameAtt = xDoc.CreateAttribute("Name")
        NameAtt.InnerText = Name
        tableNode.Attributes.Append(NameAtt)
        Return tableNode
    End Function

    Private Function BuildTableHeaderRow() As XmlNode
        Dim headerRowNode As XmlNode
        headerRowNode = xDoc.CreateElement("HeaderRow")
        Return headerRowNode
    End Function

    ''' <summary>
    ''' att is late bound. With units True it reads att.value("CurrentUnits") and att.units;
    ''' otherwise only Double values go through FormatValue and anything else is assigned as text.
    ''' No CDATA section is created here; InnerText escapes markup.
    ''' </summary>
    Private Function BuildDataElement(ByVal text As String, ByVal att As Object, ByVal Optional units As Boolean = False) As XmlNode
        'Build XmlNode with CDATA section
        Dim DataElementNode As XmlNode
        Dim textNode As XmlNode
        Dim valueNode As XmlNode
        Dim unitNode As XmlNode

        DataElementNode = xDoc.CreateElement("DataElement")
        textNode = xDoc.CreateElement("Text")
        valueNode = xDoc.CreateElement("Value")
        unitNode = xDoc.CreateElement("Units")

        textNode.InnerText = text
        DataElementNode.AppendChild(textNode)

        ' A Units element is appended only in this branch, so unit-less data elements have just
        ' Text and Value.
        If units Then
            valueNode.InnerText = FormatValue(att.value("CurrentUnits"))
            DataElementNode.AppendChild(valueNode)
            unitNode.InnerText = att.units
            DataElementNode.AppendChild(unitNode)
        Else
            If TypeOf att.value Is Double Then
                valueNode.InnerText = FormatValue(att.value)
                DataElementNode.AppendChild(valueNode)
            Else
                valueNode.InnerText = att.value
                DataElementNode.AppendChild(valueNode)
            End If
        End If
        Return DataElementNode
    End Function

    ''' <summary>
    ''' A Double argument selects this overload over the Object and String ones. The value is always
    ''' formatted, and Units is added only for a non-empty unit string.
    ''' </summary>
    Private Function BuildDataElement(ByVal text As String, ByVal val As Double, Optional ByVal units As String = "") As XmlNode
        'Build XmlNode with CDATA section
        Dim DataElementNode As XmlNode
        Dim textNode As XmlNode
        Dim valueNode As XmlNode
        Dim unitNode As XmlNode

        DataElementNode = xDoc.CreateElement("DataElement")
        textNode = xDoc.CreateElement("Text")
        valueNode = xDoc.CreateElement("Value")
        unitNode = xDoc.CreateElement("Units")

        textNode.InnerText = text
        DataElementNode.AppendChild(textNode)

        valueNode.InnerText = FormatValue(val)
        DataElementNode.AppendChild(valueNode)
        If units <> "" Then
            unitNode.InnerText = units
            DataElementNode.AppendChild(unitNode)
        End If
        Return DataElementNode
    End Function

    ''' <summary>
    ''' The String overload stores value unformatted, so callers pass already-formatted text.
    ''' </summary>
    Private Function BuildDataElement(ByVal text As String, ByVal value As String, Optional ByVal units As String = "") As XmlNode
        'Build XmlNode with CDATA section
        Dim DataElementNode As XmlNode
        Dim textNode As XmlNode
        Dim valueNode As XmlNode
        Dim unitNode As XmlNode

        DataElementNode = xDoc.CreateElement("DataElement")
        textNode = xDoc.CreateElement("Text")
        valueNode = xDoc.CreateElement("Value")
        unitNode = xDoc.CreateElement("Units")

        textNode.InnerText = text
        DataElementNode.AppendChild(textNode)

        valueNode.InnerText = value
        DataElementNode.AppendChild(valueNode)
        If units <> "" Then
            unitNode.InnerText = units
            DataElementNode.AppendChild(unitNode)
        End If
        Return DataElementNode
    End Function
    ''' <summary>
    ''' The value goes inside a CDATA section, so markup characters are kept verbatim. For example,
    ''' "a&lt;b" is stored raw rather than as "a&amp;lt;b".
    ''' </summary>
    Private Function BuildDataElementCData(ByVal text As String, ByVal value As String, Optional ByVal units As String = "") As XmlNode
        'Build XmlNode with CDATA section
        Dim DataElementNode As XmlNode
        Dim textNode As XmlNode
        Dim valueNode As XmlNode
        Dim unitNode As XmlNode
        Dim cData As XmlCDataSection

        DataElementNode = xDoc.CreateElement("DataElement")
        textNode = xDoc.CreateElement("Text")
        cData = xDoc.CreateCDataSection(value)
        valueNode = xDoc.CreateElement("Value")
        unitNode = xDoc.CreateElement("Units")

        textNode.InnerText = text
        DataElementNode.AppendChild(textNode)

        valueNode.AppendChild(cData)
        DataElementNode.AppendChild(valueNode)
        If units <> "" Then
            unitNode.InnerText = units
            DataElementNode.AppendChild(unitNode)
        End If
        Return DataElementNode
    End Function

    ''' <summary>
    ''' An empty value leaves the element empty. ColNumber is converted implicitly to its decimal
    ''' text, and ColID is always written, even when empty.
    ''' </summary>
    Private Function BuildRowDataElement(ByVal ColNum As Integer, ByVal value As String, Optional ByVal colID As String = "") As XmlNode
        Dim RowDataElementNode As XmlNode
        RowDataElementNode = xDoc.CreateElement("RowDataElement")
        If value <> "" Then RowDataElementNode.InnerText = value

        Dim colNumAtt As XmlAttribute
        colNumAtt = xDoc.CreateAttribute("ColNumber")
        colNumAtt.InnerText = ColNum
        RowDataElementNode.Attributes.Append(colNumAtt)

        colNumAtt = xDoc.CreateAttribute("ColID")
        colNumAtt.InnerText = colID
        RowDataElementNode.Attributes.Append(colNumAtt)
        Return RowDataElementNode
    End Function
    ''' <summary>
    ''' Items of the collection named setName are appended under head as InputForm nodes. For
    ''' "OpSteps" they are ordered by each step's Index; otherwise they keep collection order. For
    ''' example, steps "Fill" (Index 2) and "Drain" (Index 1) come out Drain, Fill. SortedList.Add
    ''' throws on a duplicate key, so two steps sharing an Index raise an exception that is not
    ''' caught here.
    ''' </summary>
    Private Sub BuildNodes(ByRef head As XmlNode,
                           ByVal setName As String,
                           ByVal nodeType As String,
                           ByVal validName As String,
                           Optional ByVal bActive As Boolean = False)
        Dim newNode As XmlNode
        Dim statusNode As XmlNode
        Dim objList As Object
        Dim objSortedList As SortedList
        Dim sName As String
        Dim sKey As String
        Dim objIndex As Integer
        Dim nIndex As Integer
        Dim bSupportMultipleTriggers As Boolean

        objList = ControlContext.resolve(setName).value
        objSortedList = New SortedList
        ' This flag selects whether steps are looked up as OpStepModel or as OpStep, both for
        ' ordering and for the Active value.
        bSupportMultipleTriggers = (ControlContext.resolve("SUPPORTMULTIPLETRIGGERS").value = "Yes")
        ' The resolved collection is indexed from 1, unlike SortedList below.
        For objIndex = 1 To objList.count
            If setName = "OpSteps" Then
                If bSupportMultipleTriggers Then
                    sKey = "OpStepModel(""" & objList(objIndex) & """)"
                Else
                    sKey = "OpStep(""" & objList(objIndex) & """)"
                End If
                nIndex = ControlContext.resolve(sKey).Index.value
            Else
                nIndex = objIndex
            End If
            objSortedList.Add(nIndex, objList(objIndex))

        Next

        ' GetByIndex is zero-based and walks the entries in ascending key order.
        For objIndex = 0 To objSortedList.Keys.Count - 1 'Sorted (by index) list traspoed in object list of sname
            sName = objSortedList.GetByIndex(objIndex)
            newNode = BuildInputForm(sName, nodeType)
            head.AppendChild(newNode)
            sKey = validName & "(""" & sName & """)"
            statusNode = xDoc.CreateElement("Status")
            ' The validName entry for each item is read as a Boolean; True gives "Complete" and
            ' anything else "Incomplete".
            If ControlContext.resolve(sKey).value Then
                statusNode.InnerText = "Complete"
            Else
                statusNode.InnerText = "Incomplete"
            End If
            newNode.AppendChild(statusNode)
            ' When bActive is set, the key is always built as an op step whatever setName is, so
            ' the option fits calls that list op steps.
            If bActive Then
                If bSupportMultipleTriggers Then
                    sKey = "OpStepModel(""" & sName & """)"
                Else
                    sKey = "OpStep(""" & sName & """)"
                End If

                statusNode = xDoc.CreateElement("Active")
                statusNode.InnerText = ControlContext.resolve(sKey).Active.value
                newNode.AppendChild(statusNode)
            End If
        Next
    End Sub

End Class
