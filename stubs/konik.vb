' Stand-in for the Java library Konik (io.konik), with only the members that the program calls.
' It reads and writes ZUGFeRD 1.0 invoice XML and hands the PDF work to PDFsharp.
Imports java.io
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Advanced
Imports PdfSharp.Pdf.IO

Namespace io.konik.zugferd

  ''' <summary>The invoice that InvoiceTransformer.toModel read, kept as its XML document.</summary>
  Public Class Invoice
    Friend Const Namespace_Rsm As String = "urn:ferd:CrossIndustryDocument:invoice:1p0"
    Friend ReadOnly Xml As XDocument

    Friend Sub New(ByVal xml As XDocument)
      Me.Xml = xml
    End Sub
  End Class

End Namespace

Namespace io.konik

  Public Class InvoiceTransformer

    ''' <summary>Throws for malformed XML or a root other than rsm:CrossIndustryDocument.</summary>
    Public Function toModel(ByVal input As InputStream) As zugferd.Invoice
      Dim xml As XDocument = XDocument.Load(New MemoryStream(input.Data), LoadOptions.PreserveWhitespace)
      If xml.Root.Name <> XName.Get("CrossIndustryDocument", zugferd.Invoice.Namespace_Rsm) Then
        Throw New InvalidDataException("Root element " & xml.Root.Name.ToString() & " is not a ZUGFeRD 1.0 invoice")
      End If
      Return New zugferd.Invoice(xml)
    End Function

    Public Sub fromModel(ByVal invoice As zugferd.Invoice, ByVal output As OutputStream)
      Dim buffer As New MemoryStream()
      invoice.Xml.Save(buffer)
      output.write(buffer.ToArray())
    End Sub
  End Class

  ''' <summary>
  ''' Attaches the invoice as the associated file ZUGFeRD-invoice.xml: an embedded file in the
  ''' EmbeddedFiles name tree whose file specification, with /AFRelationship /Alternative, also
  ''' stands in the catalog's /AF array.
  ''' </summary>
  Public Class PdfHandler
    Private Const FileName As String = "ZUGFeRD-invoice.xml"

    Public Sub appendInvoice(ByVal invoice As zugferd.Invoice, ByVal inputPdf As InputStream, ByVal outputPdf As OutputStream)
      Dim document As PdfDocument = PdfReader.Open(New MemoryStream(inputPdf.Data), PdfDocumentOpenMode.Modify)
      Dim xml As New MemoryStream()
      invoice.Xml.Save(xml)
      xml.Position = 0
      document.AddEmbeddedFile(FileName, xml)
      Dim catalog As PdfDictionary = document.Internals.Catalog
      Dim names As PdfArray = catalog.Elements.GetDictionary("/Names").Elements.GetDictionary("/EmbeddedFiles").Elements.GetArray("/Names")
      Dim index As Integer = 0
      Do Until names.Elements.GetString(index) = FileName
        index += 2
      Loop
      Dim specification As PdfDictionary = names.Elements.GetDictionary(index + 1)
      specification.Elements.GetDictionary("/EF").Elements.GetDictionary("/F").Elements.SetName("/Subtype", "/text/xml")
      specification.Elements.SetName("/AFRelationship", "/Alternative")
      catalog.Elements("/AF") = New PdfArray(document, specification.Reference)
      Dim result As New MemoryStream()
      document.Save(result)
      outputPdf.write(result.ToArray())
    End Sub

    ''' <summary>Throws when no file specification in the catalog's /AF array names ZUGFeRD-invoice.xml.</summary>
    Public Function extractInvoice(ByVal inputPdf As InputStream) As zugferd.Invoice
      Dim document As PdfDocument = PdfReader.Open(New MemoryStream(inputPdf.Data), PdfDocumentOpenMode.Import)
      Dim associated As PdfArray = document.Internals.Catalog.Elements.GetArray("/AF")
      If associated IsNot Nothing Then
        For Each item As PdfItem In associated.Elements
          Dim specification As PdfDictionary = CType(CType(item, PdfReference).Value, PdfDictionary)
          If specification.Elements.GetString("/F") = FileName Then
            Dim stream As PdfDictionary = specification.Elements.GetDictionary("/EF").Elements.GetDictionary("/F")
            Return New InvoiceTransformer().toModel(New InputStream(stream.Stream.UnfilteredValue))
          End If
        Next
      End If
      Throw New InvalidDataException("The PDF holds no attached " & FileName)
    End Function
  End Class

End Namespace

Namespace io.konik.validation

  Public Class InvoiceValidator
    Private Shared ReadOnly RequiredPaths As String() = {
      "SpecifiedExchangedDocumentContext/GuidelineSpecifiedDocumentContextParameter/ID",
      "HeaderExchangedDocument/ID", "HeaderExchangedDocument/TypeCode", "HeaderExchangedDocument/IssueDateTime"}

    ''' <summary>One violation for each required element that is missing or empty.</summary>
    Public Function validate(ByVal invoice As zugferd.Invoice) As java.util.Set
      Dim violations As New java.util.Set()
      For Each path As String In RequiredPaths
        Dim found As IEnumerable(Of XElement) = {invoice.Xml.Root}
        For Each part As String In path.Split("/"c)
          found = found.Elements().Where(Function(element) element.Name.LocalName = part).ToList()
        Next
        If Not found.Any(Function(element) element.Value.Trim() <> "") Then
          violations.Items.Add(New javax.validation.ConstraintViolation(path, "may not be empty"))
        End If
      Next
      Return violations
    End Function
  End Class

End Namespace
