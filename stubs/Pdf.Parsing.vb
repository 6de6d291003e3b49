' Stand-in for Syncfusion's PDF parsing (see README): loaded documents, their form fields,
' annotations and embedded files, read and flattened with PDFsharp.
Imports System.Globalization
Imports System.Text
Imports PdfSharp.Pdf
Imports Syncfusion.Pdf.Interactive

Namespace Syncfusion.Pdf.Interactive

    Public Class PdfAttachment
        Public Property FileName As String
        Public Property Data As Byte()
    End Class

End Namespace

Namespace Syncfusion.Pdf.Parsing

    ''' <summary>Checks a file without loading it for work.</summary>
    Public Class PdfDocumentAnalyzer

        Private ReadOnly _fileName As String

        Public Sub New(fileName As String)
            _fileName = fileName
        End Sub

        ''' <summary>Lists what keeps the file from being read as a PDF; a damaged file is reported, not thrown.</summary>
        Public Function AnalyzeSyntax() As List(Of String)
            Dim problems As New List(Of String)
            Try
                PdfReader.Open(_fileName, PdfDocumentOpenMode.Import).Dispose()
            Catch ex As Exception
                problems.Add(ex.Message)
            End Try
            Return problems
        End Function

    End Class

    ''' <summary>
    ''' A PDF read for change. What is marked to be flattened is drawn into the pages when the pages
    ''' are imported into a new document.
    ''' </summary>
    Public Class PdfLoadedDocument
        Implements IDisposable

        Private ReadOnly _document As PdfSharp.Pdf.PdfDocument
        Private _flattened As Byte()

        Public Sub New(file As Byte(), openAndRepair As Boolean)
            Me.New(New MemoryStream(file))
        End Sub

        Public Sub New(file As Stream)
            _document = PdfReader.Open(file, PdfDocumentOpenMode.Modify)
            For Each page As PdfSharp.Pdf.PdfPage In _document.Pages
                Pages.Add(New PdfLoadedPage(page))
            Next
            Dim catalog = _document.Internals.Catalog
            Dim acroForm = catalog.Elements.GetDictionary("/AcroForm")
            If acroForm IsNot Nothing Then Form = New PdfLoadedForm(acroForm)
            IsPortfolio = catalog.Elements.ContainsKey("/Collection")
            Dim names = catalog.Elements.GetDictionary("/Names")
            If names IsNot Nothing Then ReadEmbeddedFiles(names.Elements.GetDictionary("/EmbeddedFiles"))
            Actions = New PdfDocumentActions(catalog)
        End Sub

        Public ReadOnly Property Pages As New List(Of PdfLoadedPage)
        ''' <summary>Nothing where the PDF has no form.</summary>
        Public ReadOnly Property Form As PdfLoadedForm
        Public ReadOnly Property Actions As PdfDocumentActions
        Public ReadOnly Property FileStructure As New PdfFileStructure()
        Public Property CompressionOptions As PdfCompressionOptions
        Public ReadOnly Property IsPortfolio As Boolean
        Public ReadOnly Property Attachments As New List(Of PdfAttachment)

        ''' <summary>Marks the annotations of every page to be flattened.</summary>
        Public Sub FlattenAnnotations()
            For Each page In Pages
                page.Annotations.Flatten = True
            Next
        End Sub

        ''' <summary>Reads the embedded files of a name tree, its kids included.</summary>
        Private Sub ReadEmbeddedFiles(tree As PdfDictionary)
            If tree Is Nothing Then Return
            Dim kids = tree.Elements.GetArray("/Kids")
            If kids IsNot Nothing Then
                For index As Integer = 0 To kids.Elements.Count - 1
                    ReadEmbeddedFiles(kids.Elements.GetDictionary(index))
                Next
            End If
            Dim names = tree.Elements.GetArray("/Names")
            If names Is Nothing Then Return
            For index As Integer = 1 To names.Elements.Count - 1 Step 2
                Dim fileSpec = names.Elements.GetDictionary(index)
                Dim stream = fileSpec?.Elements.GetDictionary("/EF")?.Elements.GetDictionary("/F")
                If stream Is Nothing Then Continue For
                Dim name = fileSpec.Elements.GetString("/UF")
                If name = "" Then name = fileSpec.Elements.GetString("/F")
                Attachments.Add(New PdfAttachment With {.FileName = name, .Data = stream.Stream.UnfilteredValue})
            Next
        End Sub

        ''' <summary>
        ''' The document with its marked fields and annotations drawn into the pages and removed,
        ''' saved once for the import.
        ''' </summary>
        Friend Function Flattened() As Byte()
            If _flattened IsNot Nothing Then Return _flattened
            Dim widgets As New HashSet(Of PdfDictionary)
            Dim flattenedWidgets As New HashSet(Of PdfDictionary)
            If Form IsNot Nothing Then
                For Each field In Form.Fields
                    Dim shown = field.Widgets()
                    widgets.UnionWith(shown)
                    If field.Flatten Then
                        flattenedWidgets.UnionWith(shown)
                        field.Remove()
                    End If
                Next
            End If
            For Each page In Pages
                page.Flatten(Function(annotation) If(widgets.Contains(annotation), flattenedWidgets.Contains(annotation), page.Annotations.Flatten))
            Next
            Using saved As New MemoryStream()
                _document.Save(saved, False)
                _flattened = saved.ToArray()
            End Using
            Return _flattened
        End Function

        Public Sub Close(completely As Boolean)
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _document.Dispose()
        End Sub

    End Class

    Public Class PdfDocumentActions

        Private ReadOnly _catalog As PdfDictionary

        Friend Sub New(catalog As PdfDictionary)
            _catalog = catalog
        End Sub

        ''' <summary>Set to Nothing, it removes the action that runs when the document opens.</summary>
        Public WriteOnly Property AfterOpen As Object
            Set(value As Object)
                If value Is Nothing Then _catalog.Elements.Remove("/OpenAction")
            End Set
        End Property

    End Class

    Public Class PdfLoadedAnnotationCollection
        ''' <summary>Marks the page's annotations, form widgets aside, to be flattened.</summary>
        Public Property Flatten As Boolean
    End Class

    Public Class PdfLoadedPage

        Private ReadOnly _page As PdfSharp.Pdf.PdfPage

        Friend Sub New(page As PdfSharp.Pdf.PdfPage)
            _page = page
        End Sub

        Public ReadOnly Property Annotations As New PdfLoadedAnnotationCollection()

        ''' <summary>
        ''' Draws the normal appearance of each annotation that is to be flattened into the page at
        ''' its rectangle and removes the annotation; what stays loses its link to the page, which
        ''' would carry the whole source document along into an import.
        ''' </summary>
        Friend Sub Flatten(toFlatten As Func(Of PdfDictionary, Boolean))
            Dim annotations = _page.Elements.GetArray("/Annots")
            If annotations Is Nothing Then Return
            Dim content As New StringBuilder()
            For index As Integer = annotations.Elements.Count - 1 To 0 Step -1
                Dim annotation = annotations.Elements.GetDictionary(index)
                If annotation Is Nothing Then Continue For
                If toFlatten(annotation) Then
                    content.Insert(0, DrawAppearance(annotation))
                    annotations.Elements.RemoveAt(index)
                Else
                    annotation.Elements.Remove("/P")
                End If
            Next
            If content.Length = 0 Then Return
            _page.Contents.PrependContent().CreateStream(Encoding.ASCII.GetBytes("q" & vbLf))
            _page.Contents.AppendContent().CreateStream(Encoding.ASCII.GetBytes("Q" & vbLf & content.ToString()))
        End Sub

        ''' <summary>
        ''' Names the annotation's appearance (the one its /AS state selects) among the page's
        ''' resources and returns the operators that draw it into the annotation's rectangle.
        ''' </summary>
        Private Function DrawAppearance(annotation As PdfDictionary) As String
            Dim appearance = annotation.Elements.GetDictionary("/AP")?.Elements.GetDictionary("/N")
            If appearance IsNot Nothing AndAlso appearance.Stream Is Nothing Then
                appearance = appearance.Elements.GetDictionary(annotation.Elements.GetName("/AS"))
            End If
            If appearance?.Reference Is Nothing OrElse (annotation.Elements.GetInteger("/F") And 2) <> 0 Then Return ""
            Dim box = Transformed(appearance.Elements.GetRectangle("/BBox"), appearance.Elements.GetArray("/Matrix"))
            Dim target = annotation.Elements.GetRectangle("/Rect")
            If box.Width = 0 OrElse box.Height = 0 Then Return ""
            appearance.Elements("/Type") = New PdfName("/XObject")
            appearance.Elements("/Subtype") = New PdfName("/Form")
            Dim resources = _page.Resources
            Dim xObjects = resources.Elements.GetDictionary("/XObject")
            If xObjects Is Nothing Then
                xObjects = New PdfDictionary(_page.Owner)
                resources.Elements("/XObject") = xObjects
            End If
            Dim name = "/Flat" & xObjects.Elements.Count
            While xObjects.Elements.ContainsKey(name)
                name &= "x"
            End While
            xObjects.Elements(name) = appearance.Reference
            Dim scaleX = target.Width / box.Width
            Dim scaleY = target.Height / box.Height
            Return String.Format(CultureInfo.InvariantCulture, "q {0:0.#####} 0 0 {1:0.#####} {2:0.###} {3:0.###} cm {4} Do Q" & vbLf,
                                 scaleX, scaleY, target.X1 - box.X1 * scaleX, target.Y1 - box.Y1 * scaleY, name)
        End Function

        ''' <summary>The smallest upright rectangle around the box as the matrix transforms it.</summary>
        Private Shared Function Transformed(box As PdfRectangle, matrix As PdfArray) As PdfRectangle
            If matrix Is Nothing OrElse matrix.Elements.Count <> 6 Then Return box
            Dim m = Enumerable.Range(0, 6).Select(Function(i) matrix.Elements.GetReal(i)).ToArray()
            Dim xs As New List(Of Double)
            Dim ys As New List(Of Double)
            For Each corner In {New XPoint(box.X1, box.Y1), New XPoint(box.X1, box.Y2), New XPoint(box.X2, box.Y1), New XPoint(box.X2, box.Y2)}
                xs.Add(m(0) * corner.X + m(2) * corner.Y + m(4))
                ys.Add(m(1) * corner.X + m(3) * corner.Y + m(5))
            Next
            Return New PdfRectangle(New XPoint(xs.Min(), ys.Min()), New XPoint(xs.Max(), ys.Max()))
        End Function

    End Class

    Public Class PdfLoadedForm

        Friend Sub New(acroForm As PdfDictionary)
            Dim roots = acroForm.Elements.GetArray("/Fields")
            If roots Is Nothing Then Return
            For index As Integer = 0 To roots.Elements.Count - 1
                AddFields(roots, roots.Elements.GetDictionary(index), "")
            Next
        End Sub

        Public ReadOnly Property Fields As New PdfLoadedFormFieldCollection()

        ''' <summary>Adds the terminal fields under a field, each named with its parents' names.</summary>
        Private Sub AddFields(owner As PdfArray, field As PdfDictionary, parentName As String)
            If field Is Nothing Then Return
            Dim own = field.Elements.GetString("/T")
            Dim name = If(parentName = "", own, If(own = "", parentName, parentName & "." & own))
            Dim kids = field.Elements.GetArray("/Kids")
            Dim kidFields = If(kids Is Nothing, New List(Of PdfDictionary),
                               Enumerable.Range(0, kids.Elements.Count).Select(Function(i) kids.Elements.GetDictionary(i)).Where(Function(k) k IsNot Nothing AndAlso k.Elements.ContainsKey("/T")).ToList())
            If kidFields.Count = 0 Then
                Fields.Add(New PdfLoadedField(owner, field, name))
            Else
                For Each kid In kidFields
                    AddFields(kids, kid, name)
                Next
            End If
        End Sub

    End Class

    Public Class PdfLoadedFormFieldCollection
        Inherits List(Of PdfLoadedField)
    End Class

    Public Class PdfLoadedField

        Private ReadOnly _owner As PdfArray
        Private ReadOnly _field As PdfDictionary

        Friend Sub New(owner As PdfArray, field As PdfDictionary, name As String)
            _owner = owner
            _field = field
            Me.Name = name
        End Sub

        ''' <summary>The full name: the parents' names and its own, joined by dots.</summary>
        Public ReadOnly Property Name As String
        ''' <summary>Marks the field to be drawn into its pages and removed from the form.</summary>
        Public Property Flatten As Boolean

        ''' <summary>The widget annotations that show the field: its kids, or the field itself.</summary>
        Friend Function Widgets() As List(Of PdfDictionary)
            Dim kids = _field.Elements.GetArray("/Kids")
            If kids Is Nothing Then Return New List(Of PdfDictionary) From {_field}
            Return Enumerable.Range(0, kids.Elements.Count).Select(Function(i) kids.Elements.GetDictionary(i)).Where(Function(k) k IsNot Nothing).ToList()
        End Function

        Friend Sub Remove()
            For index As Integer = _owner.Elements.Count - 1 To 0 Step -1
                If _owner.Elements.GetDictionary(index) Is _field Then _owner.Elements.RemoveAt(index)
            Next
        End Sub

    End Class

End Namespace
