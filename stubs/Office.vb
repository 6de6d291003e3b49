' Stand-in for Syncfusion's DocIO, XlsIO and Presentation libraries and their PDF converters
' (see README): the documents are converted by Debian's LibreOffice; the HTML converter hands on
' to Debian's Chromium.
Imports System.Text
Imports Syncfusion.Pdf
Imports Syncfusion.Pdf.Parsing

Namespace Syncfusion

    ''' <summary>Runs the converters that the stand-in hands on to.</summary>
    Friend Module Converters

        Function ReadAll(stream As Stream) As Byte()
            Using copy As New MemoryStream()
                stream.CopyTo(copy)
                Return copy.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Tells the format from the bytes, since the streams come without a file name: a zip
        ''' package, an OLE compound file, RTF, else plain text.
        ''' </summary>
        Function Extension(data As Byte(), package As String, compound As String, text As String) As String
            Dim starts = Function(signature As Byte()) data.Length >= signature.Length AndAlso data.Take(signature.Length).SequenceEqual(signature)
            If starts({&H50, &H4B, 3, 4}) Then Return package
            If starts({&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}) Then Return compound
            If starts(Encoding.ASCII.GetBytes("{\rtf")) Then Return ".rtf"
            Return text
        End Function

        ''' <summary>Converts the document with LibreOffice, with a user profile of its own.</summary>
        Function OfficeToPdf(data As Byte(), extension As String) As PdfDocument
            Return InFolder(Function(folder)
                                Dim input = Path.Combine(folder, "document" & extension)
                                File.WriteAllBytes(input, data)
                                Run("soffice", $"--headless --norestore ""-env:UserInstallation={New Uri(Path.Combine(folder, "profile")).AbsoluteUri}"" --convert-to pdf --outdir ""{folder}"" ""{input}""")
                                Return Load(Path.Combine(folder, "document.pdf"))
                            End Function)
        End Function

        ''' <summary>Prints the page with headless Chromium, kept off the network, with a new profile.</summary>
        Function HtmlToPdf(browser As String, address As String) As PdfDocument
            If File.Exists(address) Then address = New Uri(Path.GetFullPath(address)).AbsoluteUri
            Return InFolder(Function(folder)
                                Dim output = Path.Combine(folder, "page.pdf")
                                Run(browser, $"--headless --no-sandbox --disable-gpu --no-first-run --disable-background-networking --disable-component-update --disable-sync --user-data-dir=""{Path.Combine(folder, "profile")}"" --no-pdf-header-footer --print-to-pdf=""{output}"" ""{address}""")
                                Return Load(output)
                            End Function)
        End Function

        Private Function InFolder(work As Func(Of String, PdfDocument)) As PdfDocument
            Dim folder = Path.Combine(Path.GetTempPath(), "syncfusion-stubs-" & Guid.NewGuid().ToString())
            Directory.CreateDirectory(folder)
            Try
                Return work(folder)
            Finally
                Directory.Delete(folder, True)
            End Try
        End Function

        Private Sub Run(program As String, arguments As String)
            Dim start As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using running = Process.Start(start)
                running.StandardOutput.ReadToEndAsync()
                running.StandardError.ReadToEndAsync()
                ' The libraries convert in process, but in this stub a conversion that runs past
                ' 180000 ms (three minutes) kills the converter and throws a TimeoutException.
                If Not running.WaitForExit(180000) Then
                    running.Kill()
                    Throw New TimeoutException(program & " did not finish the conversion.")
                End If
            End Using
        End Sub

        ''' <summary>A new document holding the converted pages.</summary>
        Private Function Load(fileName As String) As PdfDocument
            If Not File.Exists(fileName) Then Throw New InvalidOperationException("The document could not be converted to PDF.")
            Dim document As New PdfDocument()
            Using converted As New PdfLoadedDocument(File.ReadAllBytes(fileName), True)
                document.ImportPageRange(converted, 0, converted.Pages.Count - 1)
            End Using
            Return document
        End Function

    End Module

End Namespace

Namespace Syncfusion.DocIO

    ''' <summary>
    ''' Only Automatic exists in this stub; DocIO's FormatType also names the formats themselves,
    ''' such as Docx and Doc.
    ''' </summary>
    Public Enum FormatType
        Automatic
    End Enum

End Namespace

Namespace Syncfusion.DocIO.DLS

    Public Class WordDocument

        Friend ReadOnly Data As Byte()

        ''' <summary>
        ''' The format argument is ignored. The format is told from the bytes only at conversion,
        ''' while DocIO's WordDocument reads the stream by the given type when constructed, so a
        ''' damaged file fails in ConvertToPDF rather than here.
        ''' </summary>
        Public Sub New(stream As Stream, type As FormatType)
            Data = ReadAll(stream)
        End Sub

        ''' <summary>The document lives in memory only, so there is nothing to release.</summary>
        Public Sub Close()
        End Sub

    End Class

End Namespace

Namespace Syncfusion.DocToPDFConverter

    Public Class DocToPDFConverter
        Implements IDisposable

        Public Function ConvertToPDF(document As DocIO.DLS.WordDocument) As PdfDocument
            Return OfficeToPdf(document.Data, Extension(document.Data, ".docx", ".doc", ".txt"))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace

Namespace Syncfusion.XlsIO

    Public Interface IWorkbook
        Sub Close()
    End Interface

    Friend Class Workbook
        Implements IWorkbook

        Friend ReadOnly Data As Byte()

        Friend Sub New(data As Byte())
            Me.Data = data
        End Sub

        Public Sub Close() Implements IWorkbook.Close
        End Sub

    End Class

    Public Class ExcelEngine
        Implements IDisposable

        Public ReadOnly Property Excel As New ExcelApplication()

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class ExcelApplication
        Public ReadOnly Property Workbooks As New WorkbookCollection()
    End Class

    Public Class WorkbookCollection

        ''' <summary>
        ''' This only copies the bytes. XlsIO parses the workbook on Open and throws for a file it
        ''' cannot read, but here such a file fails only when converted.
        ''' </summary>
        Public Function Open(stream As Stream) As IWorkbook
            Return New Workbook(ReadAll(stream))
        End Function

    End Class

End Namespace

Namespace Syncfusion.ExcelToPdfConverter

    Public Class ExcelToPdfConverter
        Implements IDisposable

        Private ReadOnly _workbook As XlsIO.Workbook

        Public Sub New(workbook As XlsIO.IWorkbook)
            _workbook = DirectCast(workbook, XlsIO.Workbook)
        End Sub

        ''' <summary>All sheets to PDF; plain text is read as CSV.</summary>
        Public Function Convert() As PdfDocument
            Return OfficeToPdf(_workbook.Data, Extension(_workbook.Data, ".xlsx", ".xls", ".csv"))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace

Namespace Syncfusion.Presentation

    Public Interface IPresentation
        Sub Close()
    End Interface

    Public Class Presentation
        Implements IPresentation

        Friend ReadOnly Data As Byte()

        Private Sub New(data As Byte())
            Me.Data = data
        End Sub

        ''' <summary>
        ''' As with workbooks, nothing is parsed here, so a stream that is no presentation fails
        ''' only in PresentationToPdfConverter.Convert, not on Open as in the Presentation library.
        ''' </summary>
        Public Shared Function Open(stream As Stream) As IPresentation
            Return New Presentation(ReadAll(stream))
        End Function

        Public Sub Close() Implements IPresentation.Close
        End Sub

    End Class

End Namespace

Namespace Syncfusion.PresentationToPdfConverter

    Public Class PresentationToPdfConverter

        Public Shared Function Convert(presentation As Presentation.IPresentation) As PdfDocument
            Dim data = DirectCast(presentation, Presentation.Presentation).Data
            Return OfficeToPdf(data, Extension(data, ".pptx", ".ppt", ".pptx"))
        End Function

    End Class

End Namespace

Namespace Syncfusion.HtmlConverter

    Public Class BlinkConverterSettings
        ''' <summary>The folder that holds the browser; where it is not set, chromium is taken from PATH.</summary>
        Public Property BlinkPath As String
    End Class

    Public Class HtmlToPdfConverter

        Public Property ConverterSettings As BlinkConverterSettings

        ''' <summary>Renders a page, given by a file's path or an address, to PDF pages.</summary>
        Public Function Convert(url As String) As PdfDocument
            Dim folder = ConverterSettings?.BlinkPath
            Return HtmlToPdf(If(String.IsNullOrEmpty(folder), "chromium", Path.Combine(folder, "chromium")), url)
        End Function

    End Class

End Namespace
