Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Text

''' <summary>pdfflatter_2: jobs 5 to 9 and the rules they rest on.</summary>
Public Class PdfFlatter2Tests

    ''' <summary>
    ''' Base folder of the test assembly, which is also where Run looks for the executables. The
    ''' programs read and write config.txt and log.txt here, and relative command-line paths are
    ''' expected to resolve here.
    ''' </summary>
    Private ReadOnly ProgramFolder As String = AppDomain.CurrentDomain.BaseDirectory

    <Fact>
    Public Sub CommandLineFlattensPdf()
        ' "Name" becomes a top-level field. "Form.FormGenerateNummer" becomes the field
        ' FormGenerateNummer under a parent Form, and its prefix is one the program keeps
        ' fillable.
        Dim source = FormPdf(Path.Combine(NewFolder(), "formular.pdf"), "Name", "Form.FormGenerateNummer")

        ' Converting writes the result next to the source as source & ".pdf", asserts exit code 0
        ' and returns the text as pdftotext reads it.
        Dim text = Converting(source)

        Assert.Contains("Wert Name", text)
        Assert.Contains("Notiz", text)
        ' Names are read back as parent and child joined by ".". Only the field with a kept prefix
        ' may survive; "Name" must now exist only as page content.
        Assert.Equal({"Form.FormGenerateNummer"}, FieldNames(source & ".pdf"))
        ' The source holds three annotations: two field widgets and the FreeText note. One is
        ' expected to remain, the widget of the kept field, while the note was flattened into
        ' text.
        Assert.Equal(1, AnnotationCount(source & ".pdf"))
    End Sub

    <Fact>
    Public Sub CommandLineConvertsEachFileOfPortfolio()
        Dim folder = NewFolder()
        Dim part = File.ReadAllBytes(FormPdf(Path.Combine(folder, "teil.pdf"), "Name"))
        ' The portfolio embeds one form PDF and one plain text file, in that order.
        Dim source = PortfolioPdf(Path.Combine(folder, "mappe.pdf"), ("teil.pdf", part), ("notiz.txt", Encoding.UTF8.GetBytes("Inhalt der Notiz")))

        ' pdftotext separates pages with form feeds, so the indices check order. Each embedded
        ' file is expected to get a heading page "Anhang: name", followed by its own converted
        ' pages.
        Dim pages = Converting(source).Split(ControlChars.FormFeed)

        Assert.Contains("Anhang: teil.pdf", pages(0))
        Assert.Contains("Wert Name", pages(1))
        Assert.Contains("Anhang: notiz.txt", pages(2))
        Assert.Contains("Inhalt der Notiz", pages(3))
    End Sub

    <Fact>
    Public Sub CommandLineConvertsWord()
        ' LibreOffice turns the plain text into a real .docx first. The returned path has the new
        ' extension.
        Dim source = Converted(NewFolder(), "brief.txt", "Sehr geehrte Damen und Herren", "docx")
        Assert.Contains("Sehr geehrte Damen und Herren", Converting(source))
    End Sub

    <Fact>
    Public Sub CommandLineConvertsCsv()
        Dim source = Path.Combine(NewFolder(), "tabelle.csv")
        File.WriteAllText(source, "Artikel,Menge" & vbLf & "Schrauben,42" & vbLf)

        Dim text = Converting(source)

        Assert.Contains("Schrauben", text)
        Assert.Contains("42", text)
    End Sub

    <Fact>
    Public Sub CommandLineConvertsPowerPoint()
        ' A flat ODF presentation with one slide holding one text frame. The next line has
        ' LibreOffice convert it to .pptx.
        Dim slides = "<?xml version=""1.0""?><office:document xmlns:office=""urn:oasis:names:tc:opendocument:xmlns:office:1.0"" xmlns:draw=""urn:oasis:names:tc:opendocument:xmlns:drawing:1.0"" xmlns:text=""urn:oasis:names:tc:opendocument:xmlns:text:1.0"" xmlns:svg=""urn:oasis:names:tc:opendocument:xmlns:svg-compatible:1.0"" office:mimetype=""application/vnd.oasis.opendocument.presentation""><office:body><office:presentation><draw:page draw:name=""Folie""><draw:frame svg:x=""2cm"" svg:y=""2cm"" svg:width=""20cm"" svg:height=""3cm""><draw:text-box><text:p>Quartalszahlen</text:p></draw:text-box></draw:frame></draw:page></office:presentation></office:body></office:document>"
        Dim source = Converted(NewFolder(), "folien.fodp", slides, "pptx")
        Assert.Contains("Quartalszahlen", Converting(source))
    End Sub

    <Fact>
    Public Sub CommandLineConvertsTextWithPathsRelativeToProgram()
        ' A fresh folder name under the program folder, so repeated runs never meet old files. The
        ' Finally block removes the folder again.
        Dim relative = "befehl-" & Guid.NewGuid().ToString()
        Directory.CreateDirectory(Path.Combine(ProgramFolder, relative))
        Try
            File.WriteAllText(Path.Combine(ProgramFolder, relative, "brief.txt"), "Erste Zeile" & vbLf & "Zweite Zeile")

            ' Both arguments are relative. The input exists only under the program folder, so the
            ' program must resolve them against that folder.
            Assert.Equal(0, Run("pdfflatter_2.exe", relative & "/brief.txt", relative & "/brief.pdf"))

            Dim text = PdfText(Path.Combine(ProgramFolder, relative, "brief.pdf"))
            ' The line break of the source must survive as a single line feed between the two
            ' lines.
            Assert.Contains("Erste Zeile" & vbLf & "Zweite Zeile", text)
        Finally
            Directory.Delete(Path.Combine(ProgramFolder, relative), True)
        End Try
    End Sub

    <Fact>
    Public Sub CommandLineConvertsImage()
        Dim source = Path.Combine(NewFolder(), "bild.gif")
        Using picture As New Bitmap(60, 30)
            Graphics.FromImage(picture).Clear(Color.Teal)
            picture.Save(source, ImageFormat.Gif)
        End Using

        Assert.Equal(0, Run("pdfflatter_2.exe", source, source & ".pdf"))

        Assert.Equal(1, PageCount(source & ".pdf"))
        ' pdfimages -list prints width and height as aligned columns. This match proves the
        ' embedded image kept its 60 by 30 pixel size.
        Assert.Contains(" 60    30 ", Output("pdfimages", "-list """ & source & ".pdf"""))
    End Sub

    <Fact>
    Public Sub CommandLineConvertsHtml()
        Dim source = Path.Combine(NewFolder(), "seite.html")
        File.WriteAllText(source, "<html><body><h1>Willkommen im Netz</h1></body></html>")
        Assert.Contains("Willkommen im Netz", Converting(source))
    End Sub

    <Fact>
    Public Sub CommandLineConvertsEmailWithAttachment()
        Dim source = Path.Combine(NewFolder(), "post.eml")
        ' A multipart MIME mail with CRLF line ends. Part one is the HTML body; part two is a text
        ' attachment; "--TEIL--" closes the parts.
        File.WriteAllText(source, String.Join(vbCrLf,
            "From: absender@example.org", "To: empfaenger@example.org", "Subject: Lieferung", "MIME-Version: 1.0",
            "Content-Type: multipart/mixed; boundary=""TEIL""", "",
            "--TEIL", "Content-Type: text/html; charset=utf-8", "", "<html><body><p>Die Ware ist unterwegs.</p></body></html>",
            "--TEIL", "Content-Type: text/plain; name=""liste.txt""", "Content-Disposition: attachment; filename=""liste.txt""", "", "Zehn Kisten Äpfel",
            "--TEIL--", ""))

        Dim text = Converting(source)

        Assert.Contains("Die Ware ist unterwegs.", text)
        ' Attachments are expected under a heading naming the mail file, each listed with "- ",
        ' and each attachment's content is converted as well.
        Assert.Contains("Anhänge der E-Mail: post.eml", text)
        Assert.Contains("- liste.txt", text)
        Assert.Contains("Zehn Kisten Äpfel", text)
    End Sub

    <Fact>
    Public Sub CommandLineWritesErrorPageForUnsupportedType()
        Dim source = Path.Combine(NewFolder(), "daten.xyz")
        ' No branch handles .xyz. The run still exits with 0 (Converting asserts it) and writes an
        ' error page naming file and extension.
        File.WriteAllText(source, "?")

        Dim text = Converting(source)

        Assert.Contains("Nicht unterstützter Dateityp für 'daten.xyz': .xyz", text)
    End Sub

    <Fact>
    Public Sub CommandLineReportsFailedBranchAndFailedRun()
        Dim folder = NewFolder()
        Dim word = Path.Combine(folder, "kaputt.docx")
        ' A few bytes that are no valid document, under a .docx name, so only the Word branch
        ' fails. It reports its own error, and the run still exits with 0.
        File.WriteAllBytes(word, {&H50, &H4B, 3, 4, 0, 0})
        Dim pdf = Path.Combine(folder, "kaputt.pdf")
        File.WriteAllText(pdf, "kein PDF")

        Assert.Contains("Fehler beim Konvertieren/Verarbeiten von Word 'kaputt.docx'", Converting(word))
        ' Text under a .pdf name makes the whole run fail. The page then carries the general
        ' processing-error marker instead.
        Assert.Contains("VERARBEITUNGSFEHLER", Converting(pdf))
    End Sub

    <Fact>
    Public Sub LogFollowsConfig()
        Dim config = Path.Combine(ProgramFolder, "config.txt")
        Dim log = Path.Combine(ProgramFolder, "log.txt")
        Dim source = Path.Combine(NewFolder(), "notiz.txt")
        File.WriteAllText(source, "Notiz")
        ' The log is removed first so that the next check sees only what this run did.
        File.Delete(log)

        ' With logging switched off, no log file may appear.
        File.WriteAllText(config, "writelog = false")
        Run("pdfflatter_2.exe", source, source & ".pdf")
        Assert.False(File.Exists(log))

        ' Without any config, the program is expected to create one with "writelog = true", then
        ' log the start of processing with the source path.
        File.Delete(config)
        Run("pdfflatter_2.exe", source, source & ".pdf")
        Assert.Equal("writelog = true", File.ReadAllText(config))
        Assert.Contains("Verarbeitung gestartet: " & source, File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub WindowProcessesChosenFile()
        Dim folder = NewFolder()
        Dim source = FormPdf(Path.Combine(folder, "formular.pdf"), "Name")
        Dim target = Path.Combine(folder, "flach.pdf")
        ' The form is created but never shown. Controls are found by their designer names, so
        ' renaming a control breaks these tests.
        Using window As New Global.pdfflatter_2.Form1()
            window.Controls("txtUrsprung").Text = source
            window.Controls("txtZiel").Text = target

            ' Exactly one message box is expected, the success message. The source box is cleared
            ' afterwards.
            Assert.Equal({"Die Datei wurde erfolgreich verarbeitet und gespeichert."}, Click(window.Controls("Button1")))
            Assert.Equal("", window.Controls("txtUrsprung").Text)
        End Using
        Assert.Contains("Wert Name", PdfText(target))
        ' The only field, "Name", has no kept prefix, so the window path leaves no fillable field.
        Assert.Empty(FieldNames(target))
    End Sub

    <Fact>
    Public Sub WindowRefusesMissingSourceAndEmptyTarget()
        Dim folder = NewFolder()
        Using window As New Global.pdfflatter_2.Form1()
            window.Controls("txtUrsprung").Text = Path.Combine(folder, "fehlt.pdf")
            window.Controls("txtZiel").Text = Path.Combine(folder, "flach.pdf")
            ' The missing source is reported before the target is looked at.
            Assert.Equal({"Bitte wählen Sie eine gültige Ursprungsdatei."}, Click(window.Controls("Button1")))

            window.Controls("txtUrsprung").Text = FormPdf(Path.Combine(folder, "formular.pdf"), "Name")
            window.Controls("txtZiel").Text = ""
            Assert.Equal({"Bitte wählen Sie eine Zieldatei."}, Click(window.Controls("Button1")))
        End Using
    End Sub

    <Fact>
    Public Sub OpenDialogShowsEveryTypeUnderAllSupported()
        Using window As New Global.pdfflatter_2.Form1()
            ' Clicking the source box opens the open-file dialog. Messages closes it again through
            ' its timer.
            Click(window.Controls("txtUrsprung"))

            ' OpenFileDialog1 is a non-public instance property, so it is read by reflection.
            Dim dialog = DirectCast(window.GetType().GetProperty("OpenFileDialog1", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(window), OpenFileDialog)
            ' A filter alternates description and patterns with "|". Index 1 is the pattern list
            ' of the first entry, the "all supported" one.
            Dim allSupported = dialog.Filter.Split("|"c)(1).Split(";"c)
            For Each pattern In {"*.pdf", "*.docx", "*.csv", "*.pptx", "*.txt", "*.xml", "*.tif", "*.htm", "*.msg"}
                Assert.Contains(pattern, allSupported)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DroppingTakesOnePdfOnly()
        Using window As New Global.pdfflatter_2.Form1()
            Dim box = window.Controls("txtUrsprung")
            ' Builds a FileDrop of the given paths, raises OnDragDrop on the box and returns the
            ' messages it shows.
            Dim drop = Function(files As String()) Messages(Sub() Raise(box, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, files), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)))

            ' The extension check ignores case: ".PDF" is accepted silently and its path fills the
            ' box.
            Assert.Empty(drop({"/daten/Vertrag.PDF"}))
            Assert.Equal("/daten/Vertrag.PDF", box.Text)
            ' Both refusals leave the earlier accepted path in the box, as the last assert shows.
            Assert.Equal({"Bitte ziehen Sie nur eine PDF-Datei auf dieses Feld."}, drop({"/daten/notiz.txt"}))
            Assert.Equal({"Bitte ziehen Sie nur eine einzelne Datei auf dieses Feld."}, drop({"/daten/a.pdf", "/daten/b.pdf"}))
            Assert.Equal("/daten/Vertrag.PDF", box.Text)
        End Using
    End Sub

    <Fact>
    Public Sub LizenzShowsLicenceText()
        Using window As New Global.pdfflatter_2.Form1()
            ' The licence window outlives the main window. It is found through
            ' Application.OpenForms, and Single requires exactly one to be open.
            Click(window.Controls("Label4"))
        End Using
        Dim licence = Application.OpenForms.OfType(Of Global.pdfflatter_2.Lizenz)().Single()
        Dim text = licence.Controls("RichTextBox1").Text
        ' The window is closed before the asserts, so a failing assert leaves no form behind for
        ' later tests.
        licence.Close()

        Assert.Contains("MsgReader", text)
        Assert.Contains("PDFsharp", text)
    End Sub

    <Fact>
    Public Sub InfoLinkHandsOnMakersPage()
        Using window As New Global.pdfflatter_2.Form1()
            ' The address is whatever the recording opener received, compared exactly.
            Assert.Equal("https://www.pdf-tools.example", ClickInfoLink(window))
        End Using
    End Sub

    <Fact>
    Public Sub TextIsWrappedAndPaginatedInCourier()
        Dim source = Path.Combine(NewFolder(), "lang.txt")
        ' The first line is 211 characters: "Anfang " 7, forty "Wort" with 39 spaces 199, " Ende"
        ' 5. It must wrap, and with 70 short lines after it the text fills two pages.
        Dim lines = {"Anfang " & String.Join(" ", Enumerable.Repeat("Wort", 40)) & " Ende"}.Concat(Enumerable.Range(1, 70).Select(Function(i) "Zeile " & i))
        File.WriteAllText(source, String.Join(vbLf, lines))

        Dim pages = Converting(source).Split(ControlChars.FormFeed)

        Assert.Equal(2, PageCount(source & ".pdf"))
        ' On page one, the line that starts with "Anfang" must end before "Ende", which proves the
        ' long line was wrapped.
        Assert.DoesNotContain("Ende", pages(0).Split(ControlChars.Lf).First(Function(l) l.StartsWith("Anfang")))
        Assert.Contains("Zeile 70", pages(1))
        ' pdffonts names the font actually embedded, and the test expects Liberation Mono.
        Assert.Contains("Liberation Mono", Output("pdffonts", """" & source & ".pdf"""))
    End Sub

    <Fact>
    Public Sub KeepsTheThreeFormPrefixesFillable()
        ' Three names pair "Form." with a kept prefix. "Form.FormularD" has the parent but no kept
        ' prefix, and "FormPublishE" has the prefix but no parent, so both must be flattened.
        Dim source = FormPdf(Path.Combine(NewFolder(), "formular.pdf"), "Form.FormPublishA", "Form.FormProcessB", "Form.FormGenerateC", "Form.FormularD", "FormPublishE")

        Assert.Contains("Wert Form.FormularD", Converting(source))
        ' The kept fields must stay in their original order.
        Assert.Equal({"Form.FormPublishA", "Form.FormProcessB", "Form.FormGenerateC"}, FieldNames(source & ".pdf"))
    End Sub

End Class
