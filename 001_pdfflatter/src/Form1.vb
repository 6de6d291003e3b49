' Flattens the form fields and annotations of a PDF and saves the result as a new, compressed PDF.
' It runs either in batch mode, from two command-line arguments read when the form loads, or
' interactively through file dialogs and a button. Both paths follow the same steps: load the
' source bytes into a PdfLoadedDocument, set compression options, flatten annotations, mark form
' fields for flattening except those with three reserved name prefixes, copy every page into a
' fresh PdfDocument and save it to the target. In batch mode a failure writes a one-page PDF
' containing the collected status text to the target, then exits. The fields ursprung and ziel
' carry the paths chosen in the dialog handlers to Button1_Click.
Imports System.IO
Imports Syncfusion.Pdf.Parsing
Imports Syncfusion.Pdf
Imports Syncfusion.Pdf.Graphics
Imports Syncfusion.Licensing


Public Class Form1

    ''' <summary>
    ''' Source path set by TextBox1_Click; Button1_Click checks that the file exists and clears it
    ''' after each run.
    ''' </summary>
    Public ursprung As String = ""
    ''' <summary>
    ''' Target path, kept in step with TextBox2 by both its TextChanged handler and the save dialog;
    ''' Form1_Load declares a local of the same name, so the command-line target never reaches this
    ''' field.
    ''' </summary>
    Public ziel As String = ""

    ''' <summary>
    ''' Batch entry: expects the source path as the first argument and the target as the second,
    ''' since argsarray(0) is the executable itself.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        SyncfusionLicenseProvider.RegisterLicense("YOUR-SYNCFUSION-LICENSE-KEY")


        ' Builds the log path beside the executable, adding a backslash only when it is missing,
        ' e.g. "C:\Tools" becomes "C:\Tools\log.txt".
        Dim pad As String = Path.GetDirectoryName(Application.ExecutablePath)
        If Not pad.EndsWith("\") Then
            pad = pad & "\"
        End If
        pad = pad & "log.txt"
        Dim log As Boolean = False

        Dim argsarray As String() = System.Environment.GetCommandLineArgs()
        Dim quelle As String = ""
        Dim ziel As String = ""
        ' Status text that starts with a timestamp; it becomes the content of the error page or
        ' the log entry.
        Dim write As String = vbCrLf & Now.ToString & vbCrLf
        ' Collects every visited field name, one per line, for the log.
        Dim entry As String = ""


        Try
            ' With fewer than two arguments this indexing throws, the Catch leaves Load early, and
            ' the window stays open for interactive use.
            quelle = argsarray(1)
            ziel = argsarray(2)
            write &= "Eingabedatei: " & quelle & vbCrLf & "Ausgabedatei: " & ziel


        Catch ex As Exception
            write &= "Eingabedatei: " & quelle & vbCrLf & "Ausgabedatei: " & ziel
            ' end here
            Exit Sub
        End Try

        Try
            ' Any exception from the syntax analysis lands in the outer Catch and produces the
            ' error page instead of an output file.
            Dim scanner As New PdfDocumentAnalyzer(quelle)
            scanner.AnalyzeSyntax()

            'pdf laden
            Dim output As Byte()
            output = File.ReadAllBytes(quelle)

            'Syncfusion-Dokument öffnen
            Dim loadedDocument As New PdfLoadedDocument(output, True)

            'Performance und Größe!
            loadedDocument.FileStructure.IncrementalUpdate = False

            ' Actions entfernen die für Probleme sorgen
            If loadedDocument.Actions IsNot Nothing Then
                ' Removes the action run when the document opens, so the saved copy does not carry
                ' it.
                loadedDocument.Actions.AfterOpen = Nothing
            End If

            'https://help.syncfusion.com/file-formats/pdf/how-to/how-to-reduce-the-file-size-of-a-pdf
            Dim TargetPdfDocument1 As New PdfDocument()

            ' Compression rate for fonts and gradients
            Dim compressionOptions As New PdfCompressionOptions()
            compressionOptions.CompressImages = True
            ' Recompressed images are stored at quality 50 on the 0 to 100 scale.
            compressionOptions.ImageQuality = 50

            compressionOptions.OptimizeFont = True
            compressionOptions.OptimizePageContents = True

            loadedDocument.CompressionOptions = compressionOptions

            ' --------------------------------------------------

            Dim LD_Form As PdfLoadedForm = loadedDocument.Form


            Dim fields As Integer = 0

            Try
                ' If the document has no form, the failed access is swallowed and fields stays 0,
                ' so the field branch below is skipped.
                fields = LD_Form.Fields.Count
            Catch ex As Exception

            End Try

            ' Annotations are flattened whether or not any form fields were found.
            loadedDocument.FlattenAnnotations()


            If Not fields = 0 Then
                write &= vbCrLf & "===> " & fields & " Formfelder erkannt, Datei wird jetzt geflattet und als neue PDF gespeichert."

                For Each lp As PdfLoadedPage In loadedDocument.Pages
                    ' Marks each page's annotation collection so annotations are flattened into
                    ' page content when saved.
                    lp.Annotations.Flatten = True
                Next

                Try
                    Dim col As PdfLoadedFormFieldCollection = LD_Form.Fields
                    fields = col.Count

                    ' The count is read again from the same collection; with 0 fields the loop
                    ' body never runs.
                    For acounter As Integer = 0 To fields - 1
                        entry &= col(acounter).Name & vbCrLf
                        ' Fields whose names begin with one of the three prefixes stay
                        ' interactive, e.g. "Form.FormProcess1" is kept while "Kunde.Name" is
                        ' flattened. Or evaluates all three tests, and an exception here ends the
                        ' loop, leaving later fields unflattened.
                        If col(acounter).Name.StartsWith("Form.FormPublish") Or col(acounter).Name.StartsWith("Form.FormProcess") Or col(acounter).Name.StartsWith("Form.FormGenerate") Then
                            'nix
                        Else
                            col(acounter).Flatten = True
                        End If

                    Next

                Catch ex As Exception
                    ' A flattening error is only recorded, and the document is still copied and
                    ' saved.
                    write &= vbCrLf & "Fehler beim Flatten: " & ex.Message
                End Try


            End If

            'wieder aufspalten

            TargetPdfDocument1.Compression = PdfCompressionLevel.Normal

            Dim startPage1 As Integer = 0
            ' The page range is inclusive, so a three-page document imports pages 0 to 2.
            Dim endPage1 As Integer = loadedDocument.Pages.Count - 1

            Try
                TargetPdfDocument1.ImportPageRange(loadedDocument, startPage1, endPage1)
            Catch ex As Exception
                ' A failed import is retried once with memory optimization; a second failure goes
                ' to the outer Catch.
                TargetPdfDocument1.EnableMemoryOptimization = True
                TargetPdfDocument1.ImportPageRange(loadedDocument, startPage1, endPage1)
            End Try

            Try
                ' FileMode.Create overwrites any existing target file.
                Using newfile As New FileStream(ziel, FileMode.Create, FileAccess.ReadWrite)
                    TargetPdfDocument1.Save(newfile)
                End Using
                write &= vbCrLf & "erfolgreich in JP zurückgeschrieben" & vbCrLf
            Catch ex As Exception
                ' A save failure is appended to write and handed on, so the outer Catch writes the
                ' error report.
                write &= vbCrLf & "Fehler beim  JP zurückgeschreiben" & vbCrLf & ex.Message & vbCrLf
                Throw
            End Try

            ' Both documents are closed only after a successful save; a save failure is rethrown
            ' before these lines run.
            loadedDocument.Close(True)
            TargetPdfDocument1.Close(True)

        Catch ex As Exception
            write &= vbCrLf & "Fehler: " & vbCrLf & ex.Message & vbCrLf
            ' Error page: a filled 420 by 600 template with the status text drawn at (5,5) in
            ' 14-point Helvetica, placed at the page origin and saved to the target, so a failed
            ' run still leaves a PDF there.
            Dim doc1 As New PdfDocument()
            Dim page1 As PdfPage = doc1.Pages.Add()
            Dim template1 As New PdfTemplate(420, 600)
            template1.Graphics.DrawRectangle(PdfBrushes.BurlyWood, New RectangleF(0, 0, 420, 600))

            Dim font As PdfFont = New PdfStandardFont(PdfFontFamily.Helvetica, 14)
            Dim solidBrush As PdfBrush = New PdfSolidBrush(Color.Black)

            template1.Graphics.DrawString(write, font, solidBrush, 5, 5)
            page1.Graphics.DrawPdfTemplate(template1, New PointF())

            doc1.Save(ziel)
            doc1.Close(True)

            ' Batch mode ends the application after the error page instead of showing the form.
            Application.Exit()
            Exit Sub
        End Try

        If log = True Then
            write &= vbCrLf & entry
            My.Computer.FileSystem.WriteAllText(pad, write, True)
        End If
        ' After a successful batch run the application also exits without showing the window.
        Application.Exit()
        Me.Close()


    End Sub

    ''' <summary>
    ''' The chosen source path goes into the field, the label and the text box together.
    ''' </summary>
    Private Sub TextBox1_Click(sender As Object, e As EventArgs) Handles TextBox1.Click
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            lblursprung.Text = OpenFileDialog1.FileName
            ursprung = OpenFileDialog1.FileName
            TextBox1.Text = OpenFileDialog1.FileName
        End If
    End Sub

    ''' <summary>
    ''' Keeps typed target paths in ziel, since Button1_Click saves to the field.
    ''' </summary>
    Private Sub TextBox2_TextChanged(sender As Object, e As EventArgs) Handles TextBox2.TextChanged
        ziel = TextBox2.Text
    End Sub

    Private Sub TextBox2_Click(sender As Object, e As EventArgs) Handles TextBox2.Click
        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
            lblziel.Text = SaveFileDialog1.FileName
            ziel = SaveFileDialog1.FileName
            TextBox2.Text = SaveFileDialog1.FileName
        End If
    End Sub

    ''' <summary>
    ''' Interactive run of the same steps, without syntax analysis, with memory optimization set
    ''' before the only import, and with errors reported in message boxes.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' File.Exists returns False for an empty path, so an unselected source is also rejected
        ' here.
        If Not File.Exists(ursprung) Then
            MsgBox("Ursprungsdatei existiert nicht.")
            Exit Sub
        End If

        ' Checks the text box while the save uses ziel; the TextChanged handler keeps the two
        ' equal.
        If TextBox2.Text = "" Then
            MsgBox("Es fehlt die Zieldatei.")
            Exit Sub
        End If

        Dim pad As String = Path.GetDirectoryName(Application.ExecutablePath)
        If Not pad.EndsWith("\") Then
            pad = pad & "\"
        End If
        pad = pad & "log.txt"
        Dim log As Boolean = False


        Dim write As String = vbCrLf & Now.ToString & vbCrLf
        Dim entry As String = ""


        Try

            'pdf laden
            Dim output As Byte()
            output = File.ReadAllBytes(ursprung)

            'Syncfusion-Dokument öffnen
            Dim loadedDocument As New PdfLoadedDocument(output, True)

            'Performance und Größe!
            loadedDocument.FileStructure.IncrementalUpdate = False

            If loadedDocument.Actions IsNot Nothing Then
                loadedDocument.Actions.AfterOpen = Nothing
            End If

            Dim TargetPdfDocument1 As New PdfDocument()


            ' Compression rate for fonts and gradients
            Dim compressionOptions As New PdfCompressionOptions()
            compressionOptions.CompressImages = True
            compressionOptions.ImageQuality = 50

            compressionOptions.OptimizeFont = True
            compressionOptions.OptimizePageContents = True

            loadedDocument.CompressionOptions = compressionOptions



            ' --------------------------------------------------

            Dim LD_Form As PdfLoadedForm = loadedDocument.Form


            Dim fields As Integer = 0

            Try
                fields = LD_Form.Fields.Count
            Catch ex As Exception

            End Try

            loadedDocument.FlattenAnnotations()

            If Not fields = 0 Then
                write &= vbCrLf & "===> " & fields & " Formfelder erkannt, Datei wird jetzt geflattet und als neue PDF gespeichert."

                For Each lp As PdfLoadedPage In loadedDocument.Pages
                    lp.Annotations.Flatten = True
                Next

                Try
                    Dim col As PdfLoadedFormFieldCollection = LD_Form.Fields
                    fields = col.Count

                    For acounter As Integer = 0 To fields - 1
                        entry &= col(acounter).Name & vbCrLf

                        If col(acounter).Name.StartsWith("Form.FormPublish") Or col(acounter).Name.StartsWith("Form.FormProcess") Or col(acounter).Name.StartsWith("Form.FormGenerate") Then
                            'nix
                        Else
                            col(acounter).Flatten = True
                        End If


                    Next

                Catch ex As Exception
                    write &= vbCrLf & "Fehler beim Flatten: " & ex.Message
                End Try

            End If


            'wieder aufspalten

            TargetPdfDocument1.Compression = PdfCompressionLevel.Normal

            ' Set before the single import, so no retry follows a failure.
            TargetPdfDocument1.EnableMemoryOptimization = True

            Dim startPage1 As Integer = 0
            Dim endPage1 As Integer = loadedDocument.Pages.Count - 1

            TargetPdfDocument1.ImportPageRange(loadedDocument, startPage1, endPage1)

            Try
                Using newfile As New FileStream(ziel, FileMode.Create, FileAccess.ReadWrite)
                    TargetPdfDocument1.Save(newfile)
                End Using
                write &= vbCrLf & "erfolgreich in JP zurückgeschrieben" & vbCrLf
            Catch ex As Exception
                write &= vbCrLf & "Fehler beim  JP zurückgeschreiben" & vbCrLf & ex.Message & vbCrLf

                MsgBox("Es ist folgender Fehler aufgetreten:" & vbCrLf & ex.Message, MsgBoxStyle.OkOnly)

                ' On a save failure the documents are closed and the method returns, keeping the
                ' paths so another target can be chosen.
                loadedDocument.Close(True)
                TargetPdfDocument1.Close(True)

                Exit Sub
            End Try

            loadedDocument.Close(True)
            TargetPdfDocument1.Close(True)

        Catch ex As Exception
            write &= vbCrLf & "Fehler: " & vbCrLf & ex.Message & vbCrLf
            MsgBox("Es ist folgender Fehler aufgetreten:" & vbCrLf & ex.Message, MsgBoxStyle.OkOnly)


            ' Any other failure clears both paths and their displays, so the next run starts from
            ' empty inputs.
            TextBox1.Text = ""
            TextBox2.Text = ""
            lblursprung.Text = ""
            lblziel.Text = ""
            ursprung = ""
            ziel = ""

            Exit Sub
        End Try

        If log = True Then
            write &= vbCrLf & entry
            My.Computer.FileSystem.WriteAllText(pad, write, True)
        End If

        ' The message reads ursprung before it is cleared below.
        MsgBox("Die Datei " & ursprung & " wurde erfolgreich geflatted.")

        TextBox1.Text = ""
        TextBox2.Text = ""
        lblursprung.Text = ""
        lblziel.Text = ""
        ursprung = ""
        ziel = ""


    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            ' If starting the link through the shell throws a Win32Exception, xdg-open is tried as
            ' a second launcher.
            System.Diagnostics.Process.Start("https://www.evdador.example")
        Catch ex As System.ComponentModel.Win32Exception
            System.Diagnostics.Process.Start("xdg-open", "https://www.evdador.example")
        End Try
    End Sub
End Class
