Imports System.IO

Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.DateAndTime

Imports io.konik
Imports io.konik.validation
Imports io.konik.zugferd

Imports java.io
Imports javax.validation


Public Class frmZugferd

  ''' <summary>
  ''' ErrorText stays empty on success. The path fields are set from the command line before the
  ''' worker starts and are read on the worker thread.
  ''' </summary>
  Public Shared ErrorText As String = ""
  Public Shared ExportPDF_File As String = ""
  Public Shared ImportPDF_File As String = ""
  Public Shared Action As String = ""
  Public Shared ImportXML_File As String = ""
  Public Shared ExportXML_File As String = ""
  Public Shared ExportPDFWithXML_File As String = ""

  Public Sub Start_Zugferd()
    'Die Anmerkungen in Quotes sind von Konik Software-Dokumentation entnommen !!!
    Try
      'The ZUGFeRD invoices are made of a  link regular  PDF file containing a XML document. 
      'The XML document contains structured information about the sold items, the vat rates, 
      'customer data, and more. To allow both the human reader and computers to understand 
      'the document, it is common practice to add a
      '  link HTML based visual representation of the content to the PDF file. 
      'This is a applicable excerpt from the invoice document rendered using CSS and HTML:  link 
      'I’m sure its clear to every reader what is going on in this invoice. Regarding the design and text, 
      'you can be as creative as you want. We at Konik like to use Bootstrap.
      'If you do not like HTML and rendering, you can use also plain text.

      ' <-- generating PDF version -->

      'ZUGFeRD uses the PDFA (see link PDF/A  this section ) which is a standardization of the regular PDF standard. 
      'The main whish for this version was to make the document viewable in the future even if some proprietary font 
      '  is not longer used.  link https://www.openhtmltopdf.com/ is based on PDFBox which handles PDFA out of the box.

      'Again there are other alternatives not discussed here.

      'Note: for this feature the dependency openhtmltopdf must be loaded. 
      'See documentation of your build tool of choice to find out how to add this dependency.


      ' <-- adding XML to PDF -->

      'The ZugFerd PDF is based on the PDFA specification. This means it can contain 
      'embedded files in the document structure. The problem here is that the XML is not added as embedded file, 
      'but as a so called associated file as required by the specification.  link Both handlers of open 
      'source PDFBox and iText do not support this feature, so if you search for a way to add an xml file 
      'to an PDFA document you will face some developers despairing.
      ' Fortunately, ZugFerd offers a nice class - the PdfHandler to add an invoice to a PDF file as an associated 
      'file. (ZugFerd objektorientiert mit der Klasse PdfHandler jedoch wesentlich besser)
      '
      ' Also tried to validate the PDFA, but not enough space in PDFA for validation on the disk C - no success 
      '  link PDFA Validation 

      Select Case Action
        ' Action is compared exactly and case-sensitively. Any other value does nothing and leaves
        ' ErrorText empty, which is reported as success.
        Case "Export"
          ' Export Processing
          Dim fi_PDF As New System.IO.FileInfo(ExportPDF_File)
          If Not (fi_PDF.Exists) Then
            ErrorText = "Export-PDF Datei " + ExportPDF_File + " wurde nicht gefunden"
            WriteErrorLog(ErrorText)
            Exit Sub
          End If
          Dim fi_XML As New System.IO.FileInfo(ExportXML_File)
          If Not (fi_XML.Exists) Then
            ErrorText = "Export-XML Datei " + ExportXML_File + " wurde nicht gefunden"
            WriteErrorLog(ErrorText)
            Exit Sub
          End If
          ' Only an existing output file that cannot be opened exclusively stops the export. A
          ' missing output file passes this check.
          If IsFileInUse(ExportPDFWithXML_File) Then
            ErrorText = ErrorText + "Die Datei " + ExportPDFWithXML_File + " ist bereits vorhanden und geöffnet. ZugFerd-Export wird abgebrochen"
            WriteErrorLog("Die Datei " + ExportPDFWithXML_File + " ist bereits vorhanden und geöffnet. ZugFerd-Export wird abgebrochen")
            Exit Sub
          End If

          Dim it As New io.konik.InvoiceTransformer
          ' If you want to create xml from the model you can use the InvoiceTransformer.
          ' [You can also load the model from a file:
          Dim in_Stream As FileInputStream = New FileInputStream(ExportXML_File)
          Dim invoice As Invoice = Nothing
          Try
            ' A parse failure stops the export before any output PDF is opened.
            invoice = it.toModel(in_Stream)
          Catch ex As Exception
            ErrorText = ErrorText + "Die Datei " + ExportXML_File + " ist fehlerhaft. ZugFerd-Export wird abgebrochen"
            WriteErrorLog("Die Datei " + ExportXML_File + " ist fehlerhaft. ZugFerd-Export wird abgebrochen")
            Exit Sub
          Finally
            in_Stream.close()
          End Try

          ' Failures inside the helper are logged and appended to ErrorText rather than rethrown.
          attachInvoiceToPdf(invoice, ExportPDF_File, ExportPDFWithXML_File)

        Case "Import"
          ' Import Processing
          Dim fiPDF As New System.IO.FileInfo(ImportPDF_File)
          If Not (fiPDF.Exists) Then
            ErrorText = "Import-PDF Datei " + ImportPDF_File + " wurde nicht gefunden"
            WriteErrorLog(ErrorText)
            Exit Sub
          End If

          extractInvoiceFromPdf(ImportPDF_File, ImportXML_File)
      End Select

    Catch ex As Exception
      ' here we should properly handle the exception...
      WriteErrorLog(ex.Message & " " & ex.StackTrace)
      ' Appending here, instead of assigning, keeps any message already recorded before the
      ' exception.
      ErrorText = ErrorText & ex.Message & " " & ex.StackTrace
    End Try

  End Sub

  ''' <summary>
  ''' Treats the file as in use when an exclusive read/write open fails. A file that does not exist,
  ''' or that opens successfully, yields the default False.
  ''' </summary>
  Public Shared Function IsFileInUse(fullFilePath As String) As Boolean

    Dim fileNumber As Integer = FreeFile()   ' ' standard Microsoft function to find next file in sequence...

    If System.IO.File.Exists(fullFilePath) Then

      Try
        FileOpen(fileNumber, fullFilePath, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
      Catch
        Return True       ' ' if file is locked... return TRUE...
      Finally
        ' Finally also runs after Return True, so the file number from FreeFile is released on
        ' both paths.
        FileClose(fileNumber)   ' ' close the file after FileOpen command is executed...
      End Try
    End If

  End Function

  ''' <summary>
  ''' Reads the source PDF and writes a new PDF with the invoice attached through the Konik
  ''' PdfHandler. The output path is opened with FileOutputStream, which creates or truncates it.
  ''' </summary>
  Private Shared Sub attachInvoiceToPdf(ByVal invoice As Invoice, ByVal InputPDF_Path As String, ByVal OutputPDF_Path As String)
    Dim in_Stream As java.io.InputStream = Nothing
    Dim out_Stream As java.io.OutputStream = Nothing
    Try
      'The xml generation is triggered by creating the PdfHandler and then calling the appendInvoice method.
      'This method needs three things,
      '  link java.io.InputStream inputPdf,  link java.io.OutputStream outputPdf

      Dim handler As New io.konik.PdfHandler
      ' now we need the pdf to attach.]
      in_Stream = New java.io.FileInputStream(InputPDF_Path)
      ' the output stream to write to.
      out_Stream = New java.io.FileOutputStream(OutputPDF_Path)
      ' Finally we can invoke the appendInvoice operation.
      handler.appendInvoice(invoice, in_Stream, out_Stream)

      ' here we should properly handle the exception...
    Catch ex As Exception
      WriteErrorLog(ex.Message & " " & ex.StackTrace)
      ErrorText = ErrorText & ex.Message & " " & ex.StackTrace
    Finally
      If in_Stream IsNot Nothing Then in_Stream.close()
      If out_Stream IsNot Nothing Then out_Stream.close()
    End Try

  End Sub

  ''' <summary>
  ''' Writes the invoice found in PDF_File to XML_File, replacing any existing file. Exceptions are
  ''' logged and appended to ErrorText.
  ''' </summary>
  Private Sub extractInvoiceFromPdf(ByVal PDF_File As String, ByVal XML_File As String)

    Dim in_Stream As java.io.InputStream = Nothing
    Dim out_Stream As java.io.FileOutputStream = Nothing
    Try
      'We have at hand an ZugFerd invoice document and we want to extract the underlaying invoice 
      'xml or domain model. The only thing we need is the PdfHandler class. Let's have a look at the code.
      Dim handler As New io.konik.PdfHandler
      ' To allow the processing of the document by the handler, we simply read the
      ' pdf into memory or transform the file into a stream if its to big.
      If System.IO.File.Exists(PDF_File) Then
        in_Stream = New java.io.FileInputStream(PDF_File)
        ' Now we perform the extraction.
        Dim invoice As io.konik.zugferd.Invoice = handler.extractInvoice(in_Stream)
        'Now you have the model or domain object from which you can use getters to access the information from the invoice. 
        'To write the invoice as xml file you can simply use the invoice transformer. Stream should be used to keep the 
        'memory consumption low. So,

        Dim it As New io.konik.InvoiceTransformer
        out_Stream = New java.io.FileOutputStream(XML_File)
        it.fromModel(invoice, out_Stream)
      End If
    Catch ex As Exception
      ' here we should properly handle the exception...
      WriteErrorLog(ex.Message & " " & ex.StackTrace)
      ErrorText = ErrorText & ex.Message & " " & ex.StackTrace
    Finally
      If in_Stream IsNot Nothing Then in_Stream.close()
      If out_Stream IsNot Nothing Then out_Stream.close()
    End Try
  End Sub

  Private Shared Sub Validate(ByVal invoice As Invoice)
    Try
      'When you build the invoice document, you should also validate it to be in the scope of the standard. 
      'The standard sees two kinds of validations:

      'Does the invoice has the right format?
      'Does the invoice comply with the legal validations?
      'With Konik ZugFerd you can easily perform the first validation. For legal validations, 
      'please contact your auditor or tax specialist to find out what laws should be considered.

      Dim validString As String = ""
      ' In order to perform full standard validation you need
      ' the invoice validator.
      Dim iv As New io.konik.validation.InvoiceValidator()
      ' Next the validation process is executed and an set of
      ' violations is returned.
      Dim violations As java.util.Set = iv.validate(invoice)
      ' Based on the number of violations we can determine 
      ' if we want to show or hide them.
      If (violations.size() > 0) Then
        ' For two violations the text reads "Rechnung hat (2) Verstöße." followed by one line per
        ' violation with its property path and message.
        Dim violationNumber As Integer = violations.size()
        validString = "Rechnung hat (" & violationNumber & ") Verstöße."
        Dim violationArray As Object() = violations.toArray()
        For Each violation As ConstraintViolation In violationArray
          validString += String.Concat(vbNewLine, violation.getPropertyPath().ToString(), " ", violation.getMessage())
        Next
        ' Only a non-empty violation list reaches ErrorText. The no-violation text stays local.
        ErrorText = ErrorText + validString
      Else
        validString = "Keine Verstöße in der Rechnung gefunden."
      End If
    Catch ex As Exception
      WriteErrorLog(ex.Message & " " & ex.StackTrace)
      ErrorText = ErrorText & ex.Message & " " & ex.StackTrace
    End Try
  End Sub

  Private Sub frmZugferd_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    If GetCommandLines() Then
      ProgressBar1.Visible = True
      ProgressBar1.Style = ProgressBarStyle.Marquee
      ProgressBar1.MarqueeAnimationSpeed = 30
      ProgressBar1.Refresh()

      RichTextBox1.Text = RichTextBox1.Text + "ZugFerd - " + Action + " wird initialisiert ... "

      BackgroundWorker1.RunWorkerAsync()
    Else
      ' Without usable arguments, nothing is processed and no result is shown.
      Application.Exit()
    End If
  End Sub

  ''' <summary>
  ''' Runs on a worker thread, so Start_Zugferd reports only through the shared fields.
  ''' RunWorkerCompleted reads them back on the UI thread.
  ''' </summary>
  Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
    Start_Zugferd()
  End Sub

  Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
    ProgressBar1.MarqueeAnimationSpeed = 0
    ProgressBar1.Value = 0
    ProgressBar1.Refresh()
    ' ErrorText is the only success signal. Any text appended by the worker, including exception
    ' details, makes the run count as failed.
    If ErrorText = "" Then
      RichTextBox1.Text = RichTextBox1.Text + vbCrLf + "ZugFerd - " + Action + " erfolgreich abgeschlossen ... "
    Else
      RichTextBox1.Text = RichTextBox1.Text + vbCrLf + ErrorText
      RichTextBox1.Text = RichTextBox1.Text + vbCrLf + "ZugFerd - " + Action + " war nicht erfolgreich ... "
      WriteErrorLog(ErrorText)
    End If
    ' Success stays visible for 5 seconds and failure for 10 before the program exits.
    If ErrorText = "" Then
      Delay(5)
    Else
      Delay(10)
    End If
    Application.Exit()
  End Sub

  Private Sub Delay(ByVal dblSecs As Double)
    Const conOneSecond As Double = 1 / 86400
    ' conOneSecond is 1/86400 of a second, about 0.0000116 s, so the wait is effectively dblSecs.
    Dim dblWaitTil As Date = Now.AddSeconds(conOneSecond).AddSeconds(dblSecs)
    ' Busy-waits while pumping window messages so the form keeps repainting during the pause.
    Do Until Now > dblWaitTil
      Application.DoEvents() ' Allow windows messages to be processed
    Loop

  End Sub

  Private Function GetCommandLines() As Boolean
    ' get the CommandLines

    Try
      If Not Environment.GetCommandLineArgs.Count = 1 Then
        Dim i As Integer
        For Each argument As String In Environment.GetCommandLineArgs
          ' Index 0 is the program path. Only index 1 is read, and any later arguments are
          ' ignored.
          Select Case i
            Case 1
              ' The single argument is split on "|" into six fields in this order: action, import
              ' PDF, export PDF, import XML, export XML, export PDF with XML. For example,
              ' "Export||in.pdf||inv.xml|out.pdf" fills the three export paths and leaves the
              ' import fields empty. Split never returns Nothing elements, so these checks always
              ' pass. With fewer than six fields, indexing throws, the exception is logged and the
              ' function returns False.
              Dim zugdata() As String = argument.Split("|"c)
              If Not (zugdata(0) Is Nothing) Then
                Action = zugdata(0)
              End If
              If Not (zugdata(1) Is Nothing) Then
                ImportPDF_File = zugdata(1)
              End If
              If Not (zugdata(2) Is Nothing) Then
                ExportPDF_File = zugdata(2)
              End If
              If Not (zugdata(3) Is Nothing) Then
                ImportXML_File = zugdata(3)
              End If
              If Not (zugdata(4) Is Nothing) Then
                ExportXML_File = zugdata(4)
              End If
              If Not (zugdata(5) Is Nothing) Then
                ExportPDFWithXML_File = zugdata(5)
              End If
          End Select
          i = i + 1
        Next argument
      Else
        Application.Exit()
        Return False
      End If
      Return True
    Catch ex As Exception
      WriteErrorLog(ex.Message & " " & ex.StackTrace)
      Return False
    End Try
  End Function

  Private Shared Function ApplicationPath() As String
    ' Returns the ApplicationPath-Directory
    Return System.IO.Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly.Location)
  End Function

  ''' <summary>
  ''' Every exception here is swallowed, so logging can never abort the caller.
  ''' </summary>
  Public Shared Sub WriteErrorLog(ByVal ErrorMessage As String)
    ' This procedure writes an entry in the ZugFerdError.txt in the ApplicationPath-Directory
    Try
      Dim ErrFileName As String = ApplicationPath() & "\ZugFerdError.txt"
      If Not ErrFileName = "" Then
        Dim fiErr As New FileInfo(ErrFileName)
        If fiErr.Exists Then
          ' 2097152 bytes is 2 MiB. Above that, the log is renamed with a "yyyy-MM-dd_" prefix and
          ' a new file starts.
          If fiErr.Length > 2097152 Then
            'Protokolldatei muss archiviert werden
            Dim newName As String = fiErr.DirectoryName & "\" & Format(Now, "yyyy-MM-dd") & "_" & fiErr.Name
            fiErr.MoveTo(newName)
          End If
        End If
        Dim fs As New FileStream(ErrFileName, FileMode.OpenOrCreate, FileAccess.Write)
        Dim sw As New StreamWriter(fs)
        ' OpenOrCreate does not truncate, so seeking to the end appends each entry after the
        ' existing text.
        sw.BaseStream.Seek(0, SeekOrigin.End)
        sw.WriteLine()
        sw.Write(Now()) ' Get the timestamp-date/time
        sw.Write(" " & ErrorMessage & vbCrLf & "---------------------------------------------------------------------------------------------------------------------------------")
        sw.Close()
        fs.Close()
      End If
    Catch ex As Exception

    End Try
  End Sub


End Class
