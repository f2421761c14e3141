Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

''' <summary>Runs Export and Import through frmZugferd.Start_Zugferd, as the program's worker does.</summary>
Public Class ZugferdTests
  ''' <summary>
  ''' Each instance makes its own randomly named folder under the temp path, so the file paths below
  ''' are never shared between instances.
  ''' </summary>
  Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
  Private ReadOnly inputPdf As String = Path.Combine(folder, "in.pdf")
  Private ReadOnly invoiceXml As String = Path.Combine(folder, "inv.xml")
  Private ReadOnly outputPdf As String = Path.Combine(folder, "out.pdf")

  ''' <summary>
  ''' The page gives Export a real PDF to attach to; the XML has the rsm:CrossIndustryDocument root
  ''' that InvoiceTransformer.toModel checks for, with only the header ID and TypeCode filled in.
  ''' </summary>
  Public Sub New()
    Dim document As New PdfDocument()
    document.AddPage()
    document.Save(inputPdf)
    File.WriteAllText(invoiceXml,
      "<rsm:CrossIndustryDocument xmlns:rsm='urn:ferd:CrossIndustryDocument:invoice:1p0' xmlns:ram='urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:12'>" &
      "<rsm:HeaderExchangedDocument><ram:ID>RE-4711</ram:ID><ram:TypeCode>380</ram:TypeCode></rsm:HeaderExchangedDocument></rsm:CrossIndustryDocument>")
  End Sub

  Private Shared Function Run(ByVal action As String, Optional ByVal importPdf As String = "", Optional ByVal exportPdf As String = "",
                              Optional ByVal importXml As String = "", Optional ByVal exportXml As String = "", Optional ByVal exportPdfWithXml As String = "") As String
    ' The worker reports through shared fields of frmZugferd, so each one is reset first, and
    ' ErrorText is cleared so a message left by an earlier run is not read back; an empty result
    ' means no error was recorded.
    frmZugferd.ErrorText = ""
    frmZugferd.Action = action
    frmZugferd.ImportPDF_File = importPdf
    frmZugferd.ExportPDF_File = exportPdf
    frmZugferd.ImportXML_File = importXml
    frmZugferd.ExportXML_File = exportXml
    frmZugferd.ExportPDFWithXML_File = exportPdfWithXml
    Using form As New frmZugferd()
      form.Start_Zugferd()
    End Using
    Return frmZugferd.ErrorText
  End Function

  ''' <summary>
  ''' The PDF named as the export PDF is the one the invoice is attached to; outputPdf receives the
  ''' result.
  ''' </summary>
  Private Function Export() As String
    Return Run("Export", exportPdf:=inputPdf, exportXml:=invoiceXml, exportPdfWithXml:=outputPdf)
  End Function

  <Fact>
  Public Sub Export_AttachesTheInvoiceToTheInputPages()
    Assert.Equal("", Export())
    ' A page count of 1 shows the blank input page was carried into the output rather than a new
    ' document being written.
    Dim document As PdfDocument = PdfReader.Open(outputPdf, PdfDocumentOpenMode.Import)
    Assert.Equal(1, document.PageCount)
    ' The first /AF entry is an indirect reference, whose value is the file specification that
    ' PdfHandler.appendInvoice added.
    Dim specification As PdfDictionary = CType(CType(document.Internals.Catalog.Elements.GetArray("/AF").Elements(0), PdfSharp.Pdf.Advanced.PdfReference).Value, PdfDictionary)
    Assert.Equal("ZUGFeRD-invoice.xml", specification.Elements.GetString("/F"))
    Assert.Equal("/Alternative", specification.Elements.GetName("/AFRelationship"))
  End Sub

  <Fact>
  Public Sub Import_WritesTheInvoiceThatExportAttached()
    ' Import needs a PDF with the invoice attached, so Export runs first; its error text is not
    ' checked here.
    Export()
    Dim backXml As String = Path.Combine(folder, "back.xml")
    Assert.Equal("", Run("Import", importPdf:=outputPdf, importXml:=backXml))
    Assert.True(XNode.DeepEquals(XDocument.Load(invoiceXml), XDocument.Load(backXml)))
  End Sub

  <Fact>
  Public Sub Export_StopsOnMissingOrUnusableInput()
    Dim missing As String = Path.Combine(folder, "missing")
    Assert.Contains("Export-PDF Datei " & missing & " wurde nicht gefunden", Run("Export", exportPdf:=missing, exportXml:=invoiceXml, exportPdfWithXml:=outputPdf))
    Assert.Contains("Export-XML Datei " & missing & " wurde nicht gefunden", Run("Export", exportPdf:=inputPdf, exportXml:=missing, exportPdfWithXml:=outputPdf))
    ' A truncated tag makes XDocument.Load throw, and <Invoice/> loads but fails the root check,
    ' so both count as faulty XML and neither may leave an output PDF.
    For Each xml As String In {"<rsm:CrossIndustryDocument", "<Invoice/>"}
      File.WriteAllText(invoiceXml, xml)
      Assert.Contains("Die Datei " & invoiceXml & " ist fehlerhaft", Export())
      Assert.False(File.Exists(outputPdf))
    Next
  End Sub

  <Fact>
  Public Sub Export_StopsWhenTheOutputPdfIsOpen()
    ' FileShare.None keeps the output file locked, so the export cannot replace it while this
    ' stream stays open.
    Using held As New FileStream(outputPdf, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
      Assert.Contains("Die Datei " & outputPdf & " ist bereits vorhanden und geöffnet", Export())
    End Using
  End Sub

  <Fact>
  Public Sub Program_LogsAFailedJobBesideItself()
    Dim program As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zugferd.exe")
    Dim missing As String = Path.Combine(folder, "missing.pdf")
    ' The whole job is one argument of pipe-separated fields: the action, the missing import PDF,
    ' an empty field, back.xml and two empty fields; the test waits at most 60 seconds for the
    ' process to end.
    Using started As Diagnostics.Process = Diagnostics.Process.Start("mono", """" & program & """ ""Import|" & missing & "||back.xml||""")
      Assert.True(started.WaitForExit(60000))
    End Using
    Assert.Contains("Import-PDF Datei " & missing & " wurde nicht gefunden", File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZugFerdError.txt")))
  End Sub

  <Fact>
  Public Sub Import_FailsWithoutPdfOrAttachedInvoice()
    Dim missing As String = Path.Combine(folder, "missing.pdf")
    Assert.Contains("Import-PDF Datei " & missing & " wurde nicht gefunden", Run("Import", importPdf:=missing, importXml:=Path.Combine(folder, "back.xml")))
    ' in.pdf opens as a PDF but has no /AF array, so the error comes from extractInvoice and names
    ' the file it looked for.
    Assert.Contains("ZUGFeRD-invoice.xml", Run("Import", importPdf:=inputPdf, importXml:=Path.Combine(folder, "back.xml")))
  End Sub
End Class
