' Stand-in for Syncfusion's PDF graphics (see README): drawing handed on to PDFsharp, the standard
' fonts drawn with Debian's Liberation fonts.
Imports System.Drawing.Imaging
Imports PdfSharp.Fonts

Namespace Syncfusion.Pdf.Graphics

    ''' <summary>
    ''' This stub has only two families; Syncfusion's PdfFontFamily also has TimesRoman, Symbol and
    ''' ZapfDingbats.
    ''' </summary>
    Public Enum PdfFontFamily
        Helvetica
        Courier
    End Enum

    ''' <summary>
    ''' Regular and Bold only; Syncfusion's PdfFontStyle also has Italic, Underline and Strikeout.
    ''' </summary>
    Public Enum PdfFontStyle
        Regular
        Bold
    End Enum

    ''' <summary>
    ''' Syncfusion's PdfWordWrapType also has WordOnly and Character, which this stub lacks.
    ''' </summary>
    Public Enum PdfWordWrapType
        None
        Word
    End Enum

    ''' <summary>
    ''' Syncfusion's PdfVerticalAlignment also has Bottom, which this stub lacks.
    ''' </summary>
    Public Enum PdfVerticalAlignment
        Top
        Middle
    End Enum

    ''' <summary>
    ''' Syncfusion's PdfTextAlignment also has Right and Justify, which this stub lacks.
    ''' </summary>
    Public Enum PdfTextAlignment
        Left
        Center
    End Enum

    Public Class PdfStringFormat
        Public Property WordWrap As PdfWordWrapType
        Public Property LineAlignment As PdfVerticalAlignment
        Public Property Alignment As PdfTextAlignment
    End Class

    Public Class PdfFont

        Private Shared ReadOnly Measure As XGraphics

        Friend ReadOnly Font As XFont

        Shared Sub New()
            GlobalFontSettings.FontResolver = New LiberationFonts()
            Measure = XGraphics.CreateMeasureContext(New XSize(10000, 10000), XGraphicsUnit.Point, XPageDirection.Downwards)
        End Sub

        Friend Sub New(familyName As String, size As Single, style As XFontStyleEx)
            Font = New XFont(familyName, size, style)
        End Sub

        ''' <summary>The line spacing.</summary>
        Public ReadOnly Property Height As Single
            Get
                Return CSng(Font.GetHeight())
            End Get
        End Property

        Public Function MeasureString(text As String) As SizeF
            Dim size = Measure.MeasureString(text, Font)
            Return New SizeF(CSng(size.Width), CSng(size.Height))
        End Function

    End Class

    Public Class PdfStandardFont
        Inherits PdfFont

        Public Sub New(family As PdfFontFamily, size As Single, Optional style As PdfFontStyle = PdfFontStyle.Regular)
            MyBase.New(family.ToString(), size, If(style = PdfFontStyle.Bold, XFontStyleEx.Bold, XFontStyleEx.Regular))
        End Sub

    End Class

    ''' <summary>Draws Helvetica with Liberation Sans and Courier with Liberation Mono.</summary>
    Friend Class LiberationFonts
        Implements IFontResolver

        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo(If(familyName = "Courier", "LiberationMono", "LiberationSans") & If(bold, "-Bold", "-Regular"))
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Return File.ReadAllBytes("/usr/share/fonts/truetype/liberation/" & faceName & ".ttf")
        End Function

    End Class

    Public Class PdfBrush
        Friend Brush As XBrush
    End Class

    Public Class PdfSolidBrush
        Inherits PdfBrush

        Public Sub New(color As Color)
            Brush = New XSolidBrush(XColor.FromArgb(color.ToArgb()))
        End Sub

    End Class

    ''' <summary>
    ''' This stub has two brushes only; Syncfusion's PdfBrushes has one for each named color.
    ''' </summary>
    Public Class PdfBrushes
        Public Shared ReadOnly Property Black As PdfBrush = New PdfSolidBrush(Color.Black)
        Public Shared ReadOnly Property BurlyWood As PdfBrush = New PdfSolidBrush(Color.BurlyWood)
    End Class

    Public Class PdfImage

        Friend Image As XImage

        ''' <summary>Takes any image that System.Drawing reads (GIF and TIFF too) by way of PNG.</summary>
        Public Shared Function FromImage(image As Image) As PdfImage
            Dim png As New MemoryStream()
            image.Save(png, ImageFormat.Png)
            png.Position = 0
            Return New PdfImage With {.Image = XImage.FromStream(png)}
        End Function

    End Class

    ''' <summary>A drawing of its own size, drawn onto pages as often as wanted.</summary>
    Public Class PdfTemplate

        Friend ReadOnly Size As SizeF

        Public Sub New(width As Single, height As Single)
            Size = New SizeF(width, height)
        End Sub

        Public ReadOnly Property Graphics As New PdfGraphics(Nothing)

    End Class

    ''' <summary>
    ''' Draws on a page at once, or, for a template, records the drawing until the template is
    ''' drawn. Coordinates run from the top left.
    ''' </summary>
    Public Class PdfGraphics

        Friend ReadOnly Target As XGraphics
        Private ReadOnly _recorded As New List(Of Action(Of XGraphics))

        Friend Sub New(target As XGraphics)
            Me.Target = target
        End Sub

        Private Sub Draw(paint As Action(Of XGraphics))
            If Target Is Nothing Then
                _recorded.Add(paint)
            Else
                paint(Target)
            End If
        End Sub

        Public Sub DrawRectangle(brush As PdfBrush, rectangle As RectangleF)
            Draw(Sub(g) g.DrawRectangle(brush.Brush, rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height))
        End Sub

        Public Sub DrawString(text As String, font As PdfFont, brush As PdfBrush, x As Single, y As Single)
            DrawString(text, font, brush, New PointF(x, y))
        End Sub

        ''' <summary>Draws the text from its top-left corner; each line break starts a new line.</summary>
        Public Sub DrawString(text As String, font As PdfFont, brush As PdfBrush, point As PointF)
            DrawLines(Lines(text), font, brush, New RectangleF(point, SizeF.Empty), New PdfStringFormat())
        End Sub

        ''' <summary>
        ''' Draws the text inside the rectangle, wrapped at words where the format says so, aligned as
        ''' it says; lines below the rectangle are left out.
        ''' </summary>
        Public Sub DrawString(text As String, font As PdfFont, brush As PdfBrush, layout As RectangleF, format As PdfStringFormat)
            Dim shown = Lines(text)
            If format.WordWrap = PdfWordWrapType.Word Then shown = Wrap(shown, font, layout.Width)
            Dim fitting = Math.Max(1, CInt(Math.Floor(layout.Height / font.Height)))
            If shown.Count > fitting Then shown.RemoveRange(fitting, shown.Count - fitting)
            DrawLines(shown, font, brush, layout, format)
        End Sub

        Private Sub DrawLines(shown As List(Of String), font As PdfFont, brush As PdfBrush, layout As RectangleF, format As PdfStringFormat)
            Dim top = layout.Y
            If format.LineAlignment = PdfVerticalAlignment.Middle Then top += (layout.Height - shown.Count * font.Height) / 2
            For index As Integer = 0 To shown.Count - 1
                Dim left = layout.X
                If format.Alignment = PdfTextAlignment.Center Then left += (layout.Width - font.MeasureString(shown(index)).Width) / 2
                Dim line = shown(index)
                Dim y = top + index * font.Height
                Draw(Sub(g) g.DrawString(line, font.Font, brush.Brush, left, y, XStringFormats.TopLeft))
            Next
        End Sub

        Private Shared Function Lines(text As String) As List(Of String)
            Return text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf).ToList()
        End Function

        ''' <summary>Breaks each line before the word that would pass the width.</summary>
        Private Shared Function Wrap(paragraphs As List(Of String), font As PdfFont, width As Single) As List(Of String)
            Dim wrapped As New List(Of String)
            For Each paragraph In paragraphs
                Dim line = ""
                For Each word In paragraph.Split(" "c)
                    If line <> "" AndAlso font.MeasureString(line & " " & word).Width > width Then
                        wrapped.Add(line)
                        line = word
                    Else
                        line = If(line = "", word, line & " " & word)
                    End If
                Next
                wrapped.Add(line)
            Next
            Return wrapped
        End Function

        Public Sub DrawImage(image As PdfImage, rectangle As RectangleF)
            Draw(Sub(g) g.DrawImage(image.Image, rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height))
        End Sub

        ''' <summary>Draws the template with its top-left corner at the location, clipped to its size.</summary>
        Public Sub DrawPdfTemplate(template As PdfTemplate, location As PointF)
            Draw(Sub(g)
                     Dim state = g.Save()
                     g.TranslateTransform(location.X, location.Y)
                     g.IntersectClip(New XRect(0, 0, template.Size.Width, template.Size.Height))
                     For Each paint In template.Graphics._recorded
                         paint(g)
                     Next
                     g.Restore(state)
                 End Sub)
        End Sub

    End Class

End Namespace
