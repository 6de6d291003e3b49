' Stand-in for Syncfusion's PDF library (see README): new documents, pages and page import,
' handed on to PDFsharp.
Imports Syncfusion.Pdf.Graphics
Imports Syncfusion.Pdf.Parsing

Namespace Syncfusion.Pdf

    Public Enum PdfCompressionLevel
        BestSpeed = 1
        Normal = 5
    End Enum

    Public Enum PdfVersion
        Version1_4 = 14
        Version1_7 = 17
    End Enum

    ''' <summary>
    ''' How a loaded document would be compressed when it is saved itself; the programs only import
    ''' its pages, so the options are kept as they are set.
    ''' </summary>
    Public Class PdfCompressionOptions
        Public Property CompressImages As Boolean
        Public Property ImageQuality As Integer
        Public Property OptimizeFont As Boolean
        Public Property OptimizePageContents As Boolean
    End Class

    Public Class PdfFileStructure
        ''' <summary>The stand-in always writes a whole file, so this is only kept.</summary>
        Public Property IncrementalUpdate As Boolean = True
        Public Property Version As PdfVersion = PdfVersion.Version1_4
    End Class

    Public Class PdfDocument
        Implements IDisposable

        Friend ReadOnly Document As New PdfSharp.Pdf.PdfDocument()

        Public Sub New()
            Pages = New PdfDocumentPageCollection(Me)
        End Sub

        Public ReadOnly Property Pages As PdfDocumentPageCollection
        Public ReadOnly Property FileStructure As New PdfFileStructure()
        ''' <summary>A memory hint only: PDFsharp holds the document in memory either way.</summary>
        Public Property EnableMemoryOptimization As Boolean

        Public WriteOnly Property Compression As PdfCompressionLevel
            Set(value As PdfCompressionLevel)
                Document.Options.CompressContentStreams = True
                Document.Options.FlateEncodeMode = If(value = PdfCompressionLevel.BestSpeed, PdfSharp.Pdf.PdfFlateEncodeMode.BestSpeed, PdfSharp.Pdf.PdfFlateEncodeMode.Default)
            End Set
        End Property

        ''' <summary>
        ''' Appends the pages first to last (both included) of the loaded document, with its marked
        ''' fields and annotations flattened; the fields left unmarked stay fillable here.
        ''' </summary>
        Public Sub ImportPageRange(loadedDocument As PdfLoadedDocument, startIndex As Integer, endIndex As Integer)
            Using source = PdfReader.Open(New MemoryStream(loadedDocument.Flattened()), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                For index As Integer = startIndex To endIndex
                    KeepFields(Document.AddPage(source.Pages(index)))
                Next
            End Using
        End Sub

        ''' <summary>Lists the fields of the imported page's widgets in this document's form.</summary>
        Private Sub KeepFields(page As PdfSharp.Pdf.PdfPage)
            Dim annotations = page.Elements.GetArray("/Annots")
            If annotations Is Nothing Then Return
            For index As Integer = 0 To annotations.Elements.Count - 1
                Dim field = annotations.Elements.GetDictionary(index)
                If field Is Nothing OrElse field.Elements.GetName("/Subtype") <> "/Widget" Then Continue For
                While field.Elements.GetDictionary("/Parent") IsNot Nothing
                    field = field.Elements.GetDictionary("/Parent")
                End While
                Dim catalog = Document.Internals.Catalog
                Dim form = catalog.Elements.GetDictionary("/AcroForm")
                If form Is Nothing Then
                    form = New PdfSharp.Pdf.PdfDictionary(Document)
                    form.Elements("/Fields") = New PdfSharp.Pdf.PdfArray(Document)
                    catalog.Elements("/AcroForm") = form
                End If
                Dim fields = form.Elements.GetArray("/Fields")
                If Not fields.Elements.Contains(field.Reference) Then fields.Elements.Add(field.Reference)
            Next
        End Sub

        Public Sub Save(stream As Stream)
            Pages.CloseGraphics()
            Document.Version = FileStructure.Version
            Document.Save(stream, False)
        End Sub

        Public Sub Save(fileName As String)
            Using stream As New FileStream(fileName, FileMode.Create, FileAccess.ReadWrite)
                Save(stream)
            End Using
        End Sub

        Public Sub Close(completely As Boolean)
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Document.Dispose()
        End Sub

    End Class

    Public Class PdfDocumentPageCollection

        Private ReadOnly _owner As PdfDocument
        Private ReadOnly _added As New List(Of PdfPage)

        Friend Sub New(owner As PdfDocument)
            _owner = owner
        End Sub

        ''' <summary>All pages, the imported ones included.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return _owner.Document.PageCount
            End Get
        End Property

        ''' <summary>Adds an A4 page with 40-point margins.</summary>
        Public Function Add() As PdfPage
            Dim page = _owner.Document.AddPage()
            page.Size = PdfSharp.PageSize.A4
            Dim added As New PdfPage(page)
            _added.Add(added)
            Return added
        End Function

        Friend Sub CloseGraphics()
            For Each page In _added
                page.CloseGraphics()
            Next
        End Sub

    End Class

    Public Class PdfPage

        Friend Const Margin As Single = 40
        Private ReadOnly _page As PdfSharp.Pdf.PdfPage
        Private _graphics As PdfGraphics

        Friend Sub New(page As PdfSharp.Pdf.PdfPage)
            _page = page
        End Sub

        ''' <summary>Draws on the page; its origin is at the top-left margin.</summary>
        Public ReadOnly Property Graphics As PdfGraphics
            Get
                If _graphics Is Nothing Then
                    Dim target = XGraphics.FromPdfPage(_page, XGraphicsPdfPageOptions.Append)
                    target.TranslateTransform(Margin, Margin)
                    _graphics = New PdfGraphics(target)
                End If
                Return _graphics
            End Get
        End Property

        ''' <summary>The page's size within its margins.</summary>
        Public Function GetClientSize() As SizeF
            Return New SizeF(CSng(_page.Width.Point) - 2 * Margin, CSng(_page.Height.Point) - 2 * Margin)
        End Function

        Friend Sub CloseGraphics()
            If _graphics Is Nothing Then Return
            _graphics.Target.Dispose()
            _graphics = Nothing
        End Sub

    End Class

End Namespace
