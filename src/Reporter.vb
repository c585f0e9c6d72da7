Imports System.Xml
Imports System.Drawing.Printing
Imports AspenCustomModelerLibrary

Partial Friend Class Reporter
   Implements IDisposable
   Private is_disposed As Boolean = False

#Region " Declares "

   '' Common
   Private mCC As Object
   '' BatchAModeler specific
   Private mACMObject As AspenCustomModeler
   Private sXMLfile As String = ""
   '' DICE Modeler(or Standalone) specific
   Private mDocument As XmlDocument
   Private mSigFig As Integer = 6
   Private mFont As Drawing.Font = New Drawing.Font("Arial", 10)
   Private sXSLLocation As String = ""
   Private sTXTFile As String = ""
   Private sRTFFile As String = ""
   Private sCSVFile As String = ""
   Private sHTMLFile As String = ""
   Private sSchemaFile As String = ""

   '' Derived
   Private bReportEnabled As Boolean = False
   Private bReportInputs As Boolean = False
   Private bReportResults As Boolean = False
   Private sReportFile As String = ""
   Private sReportPath As String = ""
   Private sReportFormat As String = ""
   Private bReportStart As Boolean = False
   Private bReportEnd As Boolean = False
   Private bReportBatch As Boolean = False
   Private bReportOpStep As Boolean = False

   '' XML Doc Variables
   Private sATProductVersion As String = ""
   Private bDocCreated As Boolean = False
   Private bHeaderAdded As Boolean = False
   Private bInputsAdded As Boolean = False
   Private fsReport As IO.FileStream
   Private fsXML As IO.FileStream

   '' API Functions
   Public Declare Function GetDeviceCaps Lib "gdi32" _
               (ByVal hdc As Integer, _
                ByVal nIndex As Integer) As Integer
   Private Const WU_LOGPIXELSX As Integer = 88  ' CONSTANT TO OBTAIN THE HORIZONTAL PIXELS PER INCH',
   Private Const WU_LOGPIXELSY As Integer = 90  ' CONSTANT TO OBTAIN THE VERTICAL PIXELS PER INCH
   Private Const TwipsPerInch As Integer = 1440 'CONSTANT TO CONVERT TWIPS TO INCHES
   Private PixelsPerInch As Integer
   Private Const TPSR_RMISS As Double = 1.0E+35 'Missing Value Code based on VB MaxDouble constant
#End Region

#Region " Properties "
   Public Property ControlContext() As [Object]
       Get
           Return mCC
       End Get
       Set(ByVal value As [Object])
           ' Setting this to Nothing, as Dispose does, skips the reload. InitialiseSettings reads
           ' ACMObject, so ACMObject must be set first for the active-document paths to be used.
           mCC = value
           If Not (mCC Is Nothing) Then
               '' Initialise Settings
               InitialiseSettings()
               '' Cache XML file data 
               CacheXSLData()
               '' Cache current significant figures state
               CacheSigFig()
           End If
       End Set
   End Property

   Public Property ACMObject() As AspenCustomModeler
       Get
           Return mACMObject
       End Get
       Set(ByVal value As AspenCustomModeler)
           mACMObject = value
       End Set
   End Property

   Private Property xDoc() As XmlDocument
       Get
           Return mDocument
       End Get
       Set(ByVal value As XmlDocument)
           mDocument = value
       End Set
   End Property

   Private Property SigFig() As Integer
       Get
           Return mSigFig
       End Get
       Set(ByVal value As Integer)
           mSigFig = value
       End Set
   End Property

   Private ReadOnly Property theFont() As Drawing.Font
       Get
           Return mFont
       End Get
   End Property

   Public Property ReportEnabled() As Boolean
       Get
           Return bReportEnabled
       End Get
       Set(ByVal Value As Boolean)
           bReportEnabled = Value
       End Set
   End Property

   Public Property ReportInputs() As Boolean
       Get
           Return bReportInputs
       End Get
       Set(ByVal Value As Boolean)
           bReportInputs = Value
       End Set
   End Property

   Public Property ReportResults() As Boolean
       Get
           Return bReportResults
       End Get
       Set(ByVal Value As Boolean)
           bReportResults = Value
       End Set
   End Property

   Public Property ReportFile() As String
       Get
           Return sReportFile
       End Get
       Set(ByVal Value As String)
           ' ReleaseFile gets the old file name before it is replaced.
           ReleaseFile(sReportFile)
           sReportFile = Value
       End Set
   End Property

   Public Property ReportPath() As String
       Get
           Return sReportPath
       End Get
       Set(ByVal Value As String)
           sReportPath = Value
           Dim activeDocument
           ' This needs ACMObject to be set, because the active document is read even when the
           ' given path is valid.
           activeDocument = ACMObject.ActiveDocument
           ' An empty or missing folder falls back to the folder of the active document.
           If sReportPath = "" Or System.IO.Directory.Exists(sReportPath) = False Then sReportPath = activeDocument.Path   '' Establish value of current working folder
       End Set
   End Property

   Public Property ReportFormat() As String
       Get
           Return sReportFormat
       End Get
       Set(ByVal Value As String)
           sReportFormat = Value
       End Set
   End Property

   Public Property ReportStart() As Boolean
       Get
           Return bReportStart
       End Get
       Set(ByVal Value As Boolean)
           bReportStart = Value
       End Set
   End Property

   Public Property ReportEnd() As Boolean
       Get
           Return bReportEnd
       End Get
       Set(ByVal Value As Boolean)
           bReportEnd = Value
       End Set
   End Property

   Public Property ReportBatch() As Boolean
       Get
           Return bReportBatch
       End Get
       Set(ByVal Value As Boolean)
           bReportBatch = Value
       End Set
   End Property

   Public Property ReportStep() As Boolean
       Get
           Return bReportOpStep
       End Get
       Set(ByVal Value As Boolean)
           bReportOpStep = Value
       End Set
   End Property
#End Region

#Region "Public methods"
   Public Sub Dispose() Implements IDisposable.Dispose
       Dispose(True)
       GC.SuppressFinalize(Me)
   End Sub
   protected Sub Dispose(ByVal disposing As Boolean)
       ' A second call does nothing.
       If Not is_disposed Then
           Me.ControlContext = Nothing
           If Not mACMObject Is Nothing Then
               mACMObject = Nothing
           End If
           If Not fsXML Is Nothing Then
               ReleaseXMLFile()
           End If
           sXMLfile = ""
           sReportFile = ""
           sReportPath = ""
           xDoc = Nothing
           SigFig = 0
       End If
       is_disposed = True
   End Sub

   Public Sub ResetXmlfile(ByVal sFileName As String)
       Dim sPath As String
       sPath = CStr(ControlContext.Application.WorkingFolder)
       If ControlContext.Application.AppName <> "Aspen Plus" Then
           ' Only the base name of sFileName is kept. For example, C:\runs\Batch1.bsp becomes
           ' Batch1.xml in the temp folder, or in the working folder under Aspen Plus.
           sXMLfile = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetFileNameWithoutExtension(sFileName) & ".xml")
       Else
           sXMLfile = IO.Path.Combine(sPath, IO.Path.GetFileNameWithoutExtension(sFileName) & ".xml")
       End If
   End Sub

   Public Sub ResetReportFile()
       sReportFile = CStr(ControlContext.ReportFile.value)
   End Sub

   Private Sub InitialiseSettings()
       Dim activeDocument
       Dim wkFolder As String
       activeDocument = Nothing
       wkFolder = CStr(ControlContext.Application.WorkingFolder)
       If ControlContext.Application.AppName <> "Aspen Plus" And ACMObject IsNot Nothing Then
           activeDocument = ACMObject.ActiveDocument

           ' For example, a document named Column.acmf gives Column.xml in the temp folder.
           sXMLfile = IO.Path.Combine(IO.Path.GetTempPath, CStr(activeDocument.Name))
           sXMLfile = IO.Path.ChangeExtension(sXMLfile, "xml")
       Else
           sXMLfile = wkFolder
           sXMLfile = IO.Path.Combine(sXMLfile, CStr(ControlContext.ReportFile.Value))
           sXMLfile = IO.Path.ChangeExtension(sXMLfile, "xml")
       End If
       bReportEnabled = CBool(ControlContext.ReportEnabled.value)
       bReportInputs = CBool(ControlContext.ReportInputs.value)
       bReportResults = CBool(ControlContext.ReportResults.value)
       sReportFile = CStr(ControlContext.ReportFile.value)
       sReportPath = CStr(ControlContext.ReportFilePath.value)
       sReportFormat = CStr(ControlContext.ReportFormat.value)
       bReportStart = CBool(ControlContext.ReportStartofRun.value)
       bReportEnd = CBool(ControlContext.ReportEndofRun.value)
       bReportBatch = CBool(ControlContext.ReportBatchEnd.value)
       bReportOpStep = CBool(ControlContext.ReportStepEnd.value)

       '' If not running in Aspen Plus get the batch file directory for the pathname of the report's location
       If ControlContext.Application.AppName <> "Aspen Plus" And ACMObject IsNot Nothing Then
           ' The condition is repeated from above, so activeDocument has already been set to the
           ' active document here.
           If sReportPath = "" Or System.IO.Directory.Exists(sReportPath) = False Then sReportPath = CStr(activeDocument.Path)   '' Establish value of current working folder
       End If
   End Sub


   Private Function GetXMLDoc() As XmlDocument
       If fsXML Is Nothing Then ClaimXMLFile()
       If xDoc Is Nothing Then
           xDoc = New XmlDocument

           If bDocCreated Then  '' File already exists - load the existing XML file into xDoc
               ' Rewind before loading so the whole file is read. Rewind again afterwards so a
               ' later Save writes from the start of the file.
               fsXML.Position = 0
               xDoc.Load(fsXML)
               fsXML.Position = 0

           Else   '' File not yet created - Build the skeleton tree
               Dim NodeDeclaration As XmlDeclaration = xDoc.CreateXmlDeclaration("1.0", Nothing, Nothing)
               xDoc.AppendChild(NodeDeclaration)

               Dim NodeRoot As XmlNode = BuildRoot()
               xDoc.InsertAfter(NodeRoot, NodeDeclaration)

               ' The xsi prefix is bound to the XML Schema instance namespace. For example, a
               ' location of C:\xsl and a schema of Report.xsd give C:\xsl\Report.xsd.
               Dim schemaAttribute As XmlAttribute = xDoc.CreateAttribute("xsi", "noNamespaceSchemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
               Dim schemaRef As String = sXSLLocation & "\" & sSchemaFile
               schemaAttribute.InnerText = schemaRef
               ' The root built by BuildRoot must be named BatchSepReportDocument, or SchemaNode
               ' is Nothing and the append fails.
               Dim SchemaNode As XmlNode = xDoc.SelectSingleNode("BatchSepReportDocument")
               SchemaNode.Attributes.Append(schemaAttribute)

               ' From now on GetXMLDoc loads the stored file instead of building a new skeleton.
               bDocCreated = True
           End If
       End If
       GetXMLDoc = xDoc
   End Function


   ''' <summary>
   ''' rPoint is SoR, EoR, EoB or EoS. Any other value, including empty, always adds results when
   ''' ReportResults is set, and an empty value is reported even when reporting is disabled.
   ''' </summary>
   Public Sub Report(Optional ByVal rPoint As String = "")
       Dim NodeReport As XmlNode, NodeBatch As XmlNode, NodeHeader As XmlNode
       Dim bContentAdded As Boolean = False
       If ReportEnabled = False And rPoint <> "" Then Exit Sub '' No reporting enabled and not end of step report
       Try
           xDoc = GetXMLDoc()   '' Returns current xml document or sets up proposed skeleton
           '' Select the 'BatchSepReportDocument' node in the XML document
           NodeReport = xDoc.SelectSingleNode("BatchSepReportDocument")
           '' Header Node
           If bHeaderAdded = False Then
               NodeHeader = BuildHeader()
               NodeReport.AppendChild(NodeHeader)
               bContentAdded = True
           End If
           '' Inputs
           If bInputsAdded = False Then
               NodeBatch = BuildInputs()
               NodeHeader = NodeReport.SelectSingleNode("Header")
               If NodeBatch IsNot Nothing Then
                   ' Inputs go directly after the Header, so they come before every Results node
                   ' whatever order the calls arrive in.
                   NodeReport.InsertAfter(NodeBatch, NodeHeader)
                   bContentAdded = True
               End If
           End If
           '' Results Node
           If ReportResults = True Then
               Select Case rPoint
                   Case "SoR"
                       If ReportStart = True Then
                           NodeBatch = BuildResults(rPoint)
                           If NodeBatch IsNot Nothing Then NodeReport.AppendChild(NodeBatch)
                           ' The start-of-run flag is cleared only when a start-of-run report is
                           ' actually made.
                           ControlContext.AtStartOfRun.value = 0
                           bContentAdded = True
                       End If
                   Case "EoR"
                       If ReportEnd = True Then
                           NodeBatch = BuildResults(rPoint)
                           If NodeBatch IsNot Nothing Then
                               NodeReport.AppendChild(NodeBatch)
                               bContentAdded = True
                           End If
                       End If
                   Case "EoB"
                       If ReportStep = True Then  ''' Need to capture the final block results in the absence of a Step End
                           ' The step block is added before the batch block, so the document
                           ' keeps step results ahead of their batch.
                           NodeBatch = BuildResults("EoS")
                           If NodeBatch IsNot Nothing Then
                               NodeReport.AppendChild(NodeBatch)
                               bContentAdded = True
                           End If
                       End If
                       If ReportBatch = True Then
                           NodeBatch = BuildResults(rPoint)
                           If NodeBatch IsNot Nothing Then
                               NodeReport.AppendChild(NodeBatch)
                               bContentAdded = True
                           End If
                       End If
                   Case "EoS"
                       If ReportStep = True Then
                           NodeBatch = BuildResults(rPoint)
                           If NodeBatch IsNot Nothing Then
                               NodeReport.AppendChild(NodeBatch)
                               bContentAdded = True
                           End If
                       End If
                   Case Else
                       NodeBatch = BuildResults(rPoint)
                       If NodeBatch IsNot Nothing Then
                           NodeReport.AppendChild(NodeBatch)
                           bContentAdded = True
                       End If
               End Select

           End If

           '' Write to XML File
           If bContentAdded = True Then

               ' The report file is claimed, rewritten and closed on each call, while the XML
               ' stream stays open between calls. If the claim fails, the XML is still saved.
               fsReport = ClaimFile(System.IO.Path.Combine(sReportPath, sReportFile))
               If fsReport IsNot Nothing Then
                   TransformFile()
                   fsReport.Close()
                   fsReport = Nothing
               End If
               ' The stream is at position 0 here, either from GetXMLDoc or from a new file, so
               ' Save writes from the start.
               If fsXML IsNot Nothing Then xDoc.Save(fsXML)
           End If
           ' The document is dropped so the next call reloads it from the file.
           xDoc = Nothing
       Catch ioex As IO.IOException
           ControlContext.Application.Msg("IO Exception")
           ControlContext.Application.Msg("Error in Reporting (Report): " & ioex.Message)
           ControlContext.Application.Msg("                             " & ioex.StackTrace)
       Catch ex As Exception
           ControlContext.Application.Msg("Error in Reporting (Report): " & ex.Message)
           ControlContext.Application.Msg("                             " & ex.StackTrace)
       End Try
   End Sub

   Private Sub ClaimXMLFile()
       Dim nSimTime As Double
       Dim nBatchNumber As Integer
       If ACMObject IsNot Nothing Then
           nSimTime = CDbl(ACMObject.Simulation.Time)
       Else
           nSimTime = CDbl(ControlContext.CurrentTime.value)
       End If
       nBatchNumber = CInt(ControlContext.BatchNumber.value)

       If fsXML Is Nothing Then
           Try
               If IO.File.Exists(sXMLfile) Then       '' if file already exists - set xDoc based on it
                   ' Zero simulation time marks the start of a run. Batch 1 starts a fresh file,
                   ' and later batches drop only their own and later results. At any other time
                   ' the file is continued: its header and inputs stay, new results follow.
                   If nSimTime = 0 Then
                       If nBatchNumber = 1 Then      '' Delete the file
                           IO.File.Delete(sXMLfile)
                           bDocCreated = False
                           fsXML = IO.File.Open(sXMLfile, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.Read)
                       Else                        '' Delete results nodes from nBatchNumber
                           ' The existing file is loaded and pruned into xDoc before it is
                           ' deleted, and its header and inputs stay. xDoc stays in memory and is
                           ' written back to the new file below.
                           bDocCreated = True
                           bHeaderAdded = True
                           bInputsAdded = True
                           DeleteResultNodes(nBatchNumber)
                           IO.File.Delete(sXMLfile)      '' Delete the file
                           fsXML = IO.File.Open(sXMLfile, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.Read)
                           ' xDoc stays set after this, so the next GetXMLDoc returns it without
                           ' reloading the file; the stream is rewound so that the next Save
                           ' writes from the start.
                           xDoc.Save(fsXML)      '' Rewrite altered xml file
                           fsXML.Position = 0
                       End If
                   Else
                       fsXML = IO.File.Open(sXMLfile, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.Read)
                       bDocCreated = True
                       bHeaderAdded = True
                       bInputsAdded = True
                   End If
               Else            '' if file doesn't already exist - create it, GetXMLDoc builds the skeleton
                   ' and the next report adds the header and inputs.
                   fsXML = IO.File.Create(sXMLfile)
                   bDocCreated = False
                   bHeaderAdded = False
                   bInputsAdded = False
               End If
           Catch ioex As IO.IOException
               MsgBox("The file " & sXMLfile & " is in use by another process" & vbCrLf &
                   "Please close this file and try again. (ClaimXMLFile).", MsgBoxStyle.Critical, "Reporting Error")
               ' If the file is locked, the user is told and the batch run is halted.
               If ACMObject IsNot Nothing Then ACMObject.Simulation.Interrupt(False) '' Halt batch run
           Catch ex As Exception
               ControlContext.Application.Msg("Exception")
               ControlContext.Application.Msg("Error in Reporting (ClaimXMLFile): " & ex.Message)
               ControlContext.Application.Msg("                                   " & ex.StackTrace)
           End Try
       End If
   End Sub

   Private Sub DeleteResultNodes(ByVal batchNum As Integer)
       Dim BatchNode As XmlNode
       Dim ResultsList As XmlNodeList

       ' fsXML is opened here, before GetXMLDoc, so that GetXMLDoc does not call ClaimXMLFile,
       ' which is the caller of this method.
       fsXML = IO.File.Open(sXMLfile, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.Read)
       xDoc = GetXMLDoc()

       '' Select the 'BatchSepReportDocument' node in the XML document
       BatchNode = xDoc.SelectSingleNode("BatchSepReportDocument")
       '' Select all the nodes of type 'Results' in the XML document
       ResultsList = BatchNode.SelectNodes("Results")

       ' The list is copied first so that removing nodes does not change the collection being
       ' looped over.
       For Each InputNode As XmlNode In ResultsList.Cast(Of XmlNode)().ToList()
           '' Highest batchnumber not yet reported; note not in output
           If CDbl(InputNode.SelectSingleNode("ResultPoint/BatchNumber").InnerText) >= batchNum Then
               BatchNode.RemoveChild(InputNode)
           End If
       Next
       ' The stream is closed so the file can be deleted straight after. fsXML still holds the
       ' closed stream until it is reassigned to a newly opened one.
       fsXML.Close()
   End Sub

   Private Sub ReleaseXMLFile()
       If fsXML IsNot Nothing Then
           fsXML.Close()
       End If
       ' Clearing the field makes GetXMLDoc claim the file again on its next use.
       fsXML = Nothing
   End Sub

#End Region

End Class
