''' <summary>pdfflatter: jobs 1 to 4 and the rules they rest on.</summary>
Public Class PdfFlatterTests

    <Fact>
    Public Sub CommandLineFlattensFieldsAndAnnotations()
        Dim folder = NewFolder()
        Dim source = FormPdf(Path.Combine(folder, "formular.pdf"), "Name", "Form.FormPublishDatum")
        Dim target = Path.Combine(folder, "flach.pdf")

        ' Unlike pdfflatter_2, this program gets source and target as explicit arguments.
        Assert.Equal(0, Run("pdfflatter.exe", source, target))

        Dim text = PdfText(target)
        Assert.Contains("Wert Name", text)
        Assert.Contains("Notiz", text)
        ' Only the field under Form with the FormPublish prefix stays fillable. "Name" is
        ' flattened into the page.
        Assert.Equal({"Form.FormPublishDatum"}, FieldNames(target))
        ' Of the two widgets and the note, only the kept field's widget remains.
        Assert.Equal(1, AnnotationCount(target))
    End Sub

    <Fact>
    Public Sub CommandLineOnNoPdfWritesErrorReport()
        Dim folder = NewFolder()
        Dim source = Path.Combine(folder, "kaputt.pdf")
        File.WriteAllText(source, "kein PDF")
        Dim target = Path.Combine(folder, "bericht.pdf")

        ' A non-PDF input still exits with 0. The target becomes a report naming the input path
        ' and the error.
        Assert.Equal(0, Run("pdfflatter.exe", source, target))

        Dim text = PdfText(target)
        Assert.Contains("Eingabedatei: " & source, text)
        Assert.Contains("Fehler:", text)
    End Sub

    <Fact>
    Public Sub WindowFlattensChosenFileAndReportsSuccess()
        Dim folder = NewFolder()
        Dim source = FormPdf(Path.Combine(folder, "formular.pdf"), "Name", "Form.FormProcessSchritt")
        Dim target = Path.Combine(folder, "flach.pdf")
        Using window As New Global.pdfflatter.Form1()
            ' Here the source path is set through the public field ursprung, not a text box.
            ' TextBox2 holds the target.
            window.ursprung = source
            window.Controls("TextBox2").Text = target

            ' The success message names the source path, and the target box is cleared afterwards.
            Assert.Equal({"Die Datei " & source & " wurde erfolgreich geflatted."}, Click(window.Controls("Button1")))
            Assert.Equal("", window.Controls("TextBox2").Text)
        End Using
        Assert.Contains("Wert Name", PdfText(target))
        Assert.Equal({"Form.FormProcessSchritt"}, FieldNames(target))
    End Sub

    <Fact>
    Public Sub WindowRefusesMissingSourceAndEmptyTarget()
        Dim folder = NewFolder()
        Using window As New Global.pdfflatter.Form1()
            window.ursprung = Path.Combine(folder, "fehlt.pdf")
            window.Controls("TextBox2").Text = Path.Combine(folder, "flach.pdf")
            ' A missing source is reported before the target is checked.
            Assert.Equal({"Ursprungsdatei existiert nicht."}, Click(window.Controls("Button1")))

            window.ursprung = FormPdf(Path.Combine(folder, "formular.pdf"), "Name")
            window.Controls("TextBox2").Text = ""
            Assert.Equal({"Es fehlt die Zieldatei."}, Click(window.Controls("Button1")))
        End Using
        ' Neither refusal may write the target file.
        Assert.False(File.Exists(Path.Combine(folder, "flach.pdf")))
    End Sub

    <Fact>
    Public Sub WindowClearsBothChoicesAfterAnError()
        Dim folder = NewFolder()
        Dim source = Path.Combine(folder, "kaputt.pdf")
        File.WriteAllText(source, "kein PDF")
        Using window As New Global.pdfflatter.Form1()
            ' TextBox1 shows the chosen source alongside ursprung. All three must be empty after a
            ' failure.
            window.ursprung = source
            window.Controls("TextBox1").Text = source
            window.Controls("TextBox2").Text = Path.Combine(folder, "flach.pdf")

            Dim shown = Click(window.Controls("Button1"))

            ' The message starts with a fixed prefix, followed by the error text.
            Assert.StartsWith("Es ist folgender Fehler aufgetreten:", shown.Single())
            Assert.Equal("", window.ursprung)
            Assert.Equal("", window.Controls("TextBox1").Text)
            Assert.Equal("", window.Controls("TextBox2").Text)
        End Using
    End Sub

    <Fact>
    Public Sub InfoLinkHandsOnMakersPage()
        Using window As New Global.pdfflatter.Form1()
            Assert.Equal("https://www.evdador.example", ClickInfoLink(window))
        End Using
    End Sub

    <Fact>
    Public Sub KeepsTheThreeFormPrefixesFillable()
        Dim folder = NewFolder()
        ' The same five names as in the pdfflatter_2 test, with the same expected outcome: three
        ' kept fillable, the other two flattened.
        Dim source = FormPdf(Path.Combine(folder, "formular.pdf"), "Form.FormPublishA", "Form.FormProcessB", "Form.FormGenerateC", "Form.FormularD", "FormPublishE")
        Dim target = Path.Combine(folder, "flach.pdf")

        Assert.Equal(0, Run("pdfflatter.exe", source, target))

        Assert.Equal({"Form.FormPublishA", "Form.FormProcessB", "Form.FormGenerateC"}, FieldNames(target))
        Assert.Contains("Wert Form.FormularD", PdfText(target))
    End Sub

End Class
