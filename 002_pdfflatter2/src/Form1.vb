' Converts a single input file to PDF, either from a WinForms dialog or silently from two
' command-line arguments, and appends a timestamped run record to log.txt beside the executable.
' Both entry points call ProcessFile. It flattens form fields and annotations of an ordinary PDF,
' rebuilds a PDF portfolio from its embedded files, and hands any other file to ProcessAttachment.
' ProcessAttachment picks a converter by lowercase extension, imports the converted pages into the
' target PdfDocument it is given, and calls itself again for files unpacked from an e-mail.
' Failures at each level are written to a log string passed ByRef and become red error pages, so
' output is usually still produced.
Imports Syncfusion.Pdf
Imports Syncfusion.Pdf.Parsing
Imports Syncfusion.DocIO.DLS
Imports Syncfusion.DocToPDFConverter
Imports Syncfusion.XlsIO
Imports Syncfusion.ExcelToPdfConverter
Imports Syncfusion.Presentation
Imports Syncfusion.PresentationToPdfConverter
Imports Syncfusion.Pdf.Graphics
Imports Syncfusion.Pdf.Interactive
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Text
Imports System.Windows.Forms
Imports Syncfusion.HtmlConverter
Imports Syncfusion.Licensing
Imports MsgReader

Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Registers the Syncfusion license key before any conversion runs, in both command-line
        ' and UI mode.
        SyncfusionLicenseProvider.RegisterLicense("YOUR-SYNCFUSION-LICENSE-KEY")
        ' Prüfen, ob die Anwendung mit Kommandozeilenparametern gestartet wurde
        Dim args As String() = System.Environment.GetCommandLineArgs()

        ' Wenn mindestens 2 Parameter (Quelldatei und Zieldatei) vorhanden sind,
        ' verarbeite die Datei/Dateien ohne das GUI anzuzeigen
        If args.Length >= 3 Then
            Dim sourceFile As String = args(1)
            Dim targetFile As String = args(2)

            ' Nicht die GUI anzeigen
            Me.Visible = False
            Me.ShowInTaskbar = False

            ' Pfade relativ zum Programm-Verzeichnis auflösen, wenn nötig
            Dim baseDir As String = Path.GetDirectoryName(Application.ExecutablePath)

            ' Relative paths are resolved against the executable's folder rather than the current
            ' working directory, so 'out\report.pdf' becomes the exe folder plus out\report.pdf.
            ' Rooted paths are used unchanged.
            Dim fullSourcePath As String
            If Path.IsPathRooted(sourceFile) Then
                fullSourcePath = sourceFile
            Else
                fullSourcePath = Path.Combine(baseDir, sourceFile)
            End If

            Dim fullTargetPath As String
            If Path.IsPathRooted(targetFile) Then
                fullTargetPath = targetFile
            Else
                fullTargetPath = Path.Combine(baseDir, targetFile)
            End If

            ' Datei im Hintergrund verarbeiten
            ProcessFile(fullSourcePath, fullTargetPath, True)

            ' Nach Kommandozeilenverarbeitung Anwendung beenden
            Application.Exit()
            Me.Close()
        Else
            ' Normal mit GUI starten
            Me.Visible = True
            ' Textfelder leeren
            txtUrsprung.Text = ""
            txtZiel.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Opens the source picker when the path box is clicked. The filter string is made of pairs of
    ''' 'label|patterns' joined by '|'. Each Append adds one pair ending in a separator, and the
    ''' final all-files pair closes the string without one. The first pair, listing every supported
    ''' pattern, is the one preselected.
    ''' </summary>
    Private Sub txtUrsprung_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUrsprung.Click
        ' Festlegung der verschiedenen unterstützten Dateiformate
        Dim pdfFilter = "*.pdf"
        ' These pattern lists mirror the extensions that ProcessAttachment has Case branches for.
        ' A type added there must also be added here to be selectable without the all-files entry.
        Dim wordFilter = "*.doc;*.docx;*.docm;*.dot;*.dotx;*.dotm;*.rtf"
        Dim excelFilter = "*.xls;*.xlsx;*.xlsm;*.xlsb;*.csv"
        Dim powerpointFilter = "*.ppt;*.pptx;*.pot;*.potx;*.pps;*.ppsx;*.pptm;*.potm;*.ppsm"
        Dim textFilter = "*.txt"
        Dim xmlFilter = "*.xml"
        Dim imageFilter = "*.jpg;*.jpeg;*.png;*.gif;*.bmp;*.tif;*.tiff"
        Dim htmlFilter = "*.html;*.htm"
        Dim emailFilter = "*.eml;*.msg"

        ' Kombinierter Filter für alle unterstützten Formate
        Dim allSupportedFilter = String.Join(";", {pdfFilter, wordFilter, excelFilter, powerpointFilter, textFilter, xmlFilter, imageFilter, htmlFilter, emailFilter})

        ' Baut den Filter für den OpenFileDialog
        Dim filterBuilder As New StringBuilder()
        ' For the combined entry, the same semicolon-joined list serves as both the visible label
        ' and the pattern, e.g. '*.pdf;*.doc;*.docx;...'.
        filterBuilder.Append($"Alle unterstützten Dateien ({allSupportedFilter})|{allSupportedFilter}|")
        filterBuilder.Append($"PDF-Dateien ({pdfFilter})|{pdfFilter}|")
        filterBuilder.Append($"Word-Dateien ({wordFilter})|{wordFilter}|")
        filterBuilder.Append($"Excel-Dateien ({excelFilter})|{excelFilter}|")
        filterBuilder.Append($"PowerPoint-Dateien ({powerpointFilter})|{powerpointFilter}|")
        filterBuilder.Append($"Textdateien ({textFilter})|{textFilter}|")
        filterBuilder.Append($"XML-Dateien ({xmlFilter})|{xmlFilter}|")
        filterBuilder.Append($"Bilddateien ({imageFilter})|{imageFilter}|")
        filterBuilder.Append($"HTML-Dateien ({htmlFilter})|{htmlFilter}|")
        filterBuilder.Append($"E-Mail-Dateien ({emailFilter})|{emailFilter}|")
        filterBuilder.Append("Alle Dateien (*.*)|*.*")

        OpenFileDialog1.Filter = filterBuilder.ToString()

        ' FileName is taken only on OK. Cancelling leaves any earlier path in the box.
        If OpenFileDialog1.ShowDialog = DialogResult.OK Then
            txtUrsprung.Text = OpenFileDialog1.FileName
        End If
    End Sub

    ''' <summary>
    ''' The target picker is restricted to .pdf, and DefaultExt appends '.pdf' when the user types a
    ''' name without an extension.
    ''' </summary>
    Private Sub txtZiel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtZiel.Click

        SaveFileDialog1.Filter = "PDF-Dateien (*.pdf)|*.pdf"
        SaveFileDialog1.DefaultExt = "pdf"

        If SaveFileDialog1.ShowDialog = DialogResult.OK Then
            txtZiel.Text = SaveFileDialog1.FileName
        End If
    End Sub

    ''' <summary>
    ''' Validates the two paths before converting. The source must exist, but the target only needs
    ''' to be non-blank, because ProcessFile creates missing folders and overwrites an existing
    ''' file. The wait cursor is reset on each early return so a failed check does not leave it
    ''' showing.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim sourceFile As String = txtUrsprung.Text
        Dim targetFile As String = txtZiel.Text

        Me.Cursor = Cursors.WaitCursor
        If String.IsNullOrWhiteSpace(sourceFile) OrElse Not File.Exists(sourceFile) Then
            Me.Cursor = Cursors.Default
            MsgBox("Bitte wählen Sie eine gültige Ursprungsdatei.", MsgBoxStyle.Exclamation)
            Return
        End If
        If String.IsNullOrWhiteSpace(targetFile) Then
            Me.Cursor = Cursors.Default
            MsgBox("Bitte wählen Sie eine Zieldatei.", MsgBoxStyle.Exclamation)
            Return
        End If
        ' Runs on the UI thread. ProcessFile disables the form itself, shows its own result
        ' messages and clears both path boxes afterwards, so only the cursor is restored here.
        ProcessFile(sourceFile, targetFile, False)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Converts one input file to outputFilePath and appends a run record to the log. An ordinary
    ''' PDF is copied with flattened fields and annotations. A portfolio has each embedded file
    ''' converted behind its own separator page. Any other file goes through ProcessAttachment
    ''' without a separator. isCommandLine suppresses every message box and every form update. The
    ''' target is written only when the result has at least one page; a zero-page result still
    ''' counts as success but writes no file.
    ''' </summary>
    Private Sub ProcessFile(ByVal inputFilePath As String, ByVal outputFilePath As String, ByVal isCommandLine As Boolean)
        ' === Logger ===
        Dim logtext As String = vbCrLf & Now.ToString() & vbCrLf
        ' Collects one field name per line from the ordinary-PDF branch. The Finally block appends
        ' these names to the log.
        Dim foundFields As String = ""
        ' Found field names are logged only when isPortfolio is False,
        ' fields were found and success is True.
        Dim isPortfolio As Boolean = False
        ' Decides, in the outer Catch, whether an error PDF overwrites the target. It is set True
        ' only after a save or after a deliberate zero-page outcome.
        Dim success As Boolean = False
        ' Declared before the Try because it is assigned in either of two PDF branches. Each
        ' branch wraps it in its own Using, which disposes it when that branch ends.
        Dim targetDocument As PdfDocument = Nothing

        ' Disabling the form blocks a second click while the UI thread is busy. DoEvents lets the
        ' disabled state paint before the long synchronous work starts.
        If Not isCommandLine Then
            Me.Enabled = False
            Application.DoEvents()
        End If

        Try
            logtext &= "Verarbeitung gestartet: " & inputFilePath & " nach " & outputFilePath & vbCrLf
            If isCommandLine Then
                logtext &= "Modus: Kommandozeile (stumm)" & vbCrLf
            Else
                logtext &= "Modus: UI (mit Meldungen)" & vbCrLf
            End If

            ' Checked again here because the command-line path reaches this method without the
            ' validation in Button1_Click.
            If Not File.Exists(inputFilePath) Then
                logtext &= "Fehler: Eingabedatei nicht gefunden: " & inputFilePath & vbCrLf
                If Not isCommandLine Then MsgBox("Fehler: Eingabedatei nicht gefunden: " & inputFilePath, MsgBoxStyle.Critical)
                success = False
                Return
            End If

            ' GetDirectoryName of a bare name such as 'out.pdf' is empty, so no folder is created.
            ' If creating the folder fails, the inner Catch returns with success False. The outer
            ' Catch is not reached in that case, so no error PDF is attempted.
            Dim outputDirectory = Path.GetDirectoryName(outputFilePath)
            If Not String.IsNullOrWhiteSpace(outputDirectory) AndAlso Not Directory.Exists(outputDirectory) Then
                Try
                    Directory.CreateDirectory(outputDirectory)
                    logtext &= $"Ausgabeverzeichnis erstellt: {outputDirectory}" & vbCrLf
                Catch ex As Exception
                    logtext &= $"Fehler: Konnte Ausgabeverzeichnis nicht erstellen {outputDirectory}: {ex.Message}" & vbCrLf
                    If Not isCommandLine Then MsgBox($"Fehler: Konnte Ausgabeverzeichnis nicht erstellen {outputDirectory}: {ex.Message}", MsgBoxStyle.Critical)
                    success = False
                    Return
                End Try
            End If

            ' Lowercased so 'SCAN.PDF' takes the PDF branch. A name without an extension yields an
            ' empty string, which falls to ProcessAttachment's unsupported case and produces an
            ' error page.
            Dim inputFileExtension = If(inputFilePath.Contains("."), Path.GetExtension(inputFilePath).ToLower(), "")
            Dim inputFilename = Path.GetFileName(inputFilePath)

            If inputFileExtension = ".pdf" Then
                ' The loaded document's Using is nested inside the read-only file stream, so the
                ' stream stays open for as long as the document reads from it. A file the parser
                ' cannot read throws here and is handled by the outer Catch, which writes an error
                ' PDF.
                Using fs As New FileStream(inputFilePath, FileMode.Open, FileAccess.Read)
                    Using loadedDocument As New PdfLoadedDocument(fs)
                        ' For a portfolio the loaded pages are not copied at all. The output
                        ' consists only of the embedded files, converted one after another.
                        If loadedDocument.IsPortfolio Then
                            isPortfolio = True
                            logtext &= "Dokument ist ein PDF-Portfolio. Extrahiere und konvertiere eingebettete Inhalte." & vbCrLf
                            targetDocument = New PdfDocument()
                            Using targetDocument
                                ' The same three settings are used for every new PdfDocument in
                                ' this method: fastest compression, memory optimization and PDF
                                ' 1.7 output.
                                targetDocument.Compression = PdfCompressionLevel.BestSpeed
                                targetDocument.EnableMemoryOptimization = True
                                targetDocument.FileStructure.Version = PdfVersion.Version1_7

                                Dim attachmentsCount As Integer = loadedDocument.Attachments.Count
                                Dim currentAttachmentIndex As Integer = 0
                                ' Counts attachments whose ProcessAttachment call returned without
                                ' throwing. ProcessAttachment turns its own failures into error
                                ' pages, so a file that failed to convert is counted too, which
                                ' matches the 'versucht' wording of the final message.
                                Dim successfullyProcessedAttachments As Integer = 0

                                If attachmentsCount > 0 Then
                                    logtext &= "Enthaltene Dateien:" & vbCrLf
                                    ' Attachments are handled in collection order. For the second
                                    ' of five files the log prefix is '[2/5] invoice.xlsx: '. Each
                                    ' file yields a separator page with its name, followed by its
                                    ' converted pages or an error page.
                                    For Each attachment As PdfAttachment In loadedDocument.Attachments
                                        currentAttachmentIndex += 1
                                        Dim filenameOriginal As String = attachment.FileName
                                        ' Empty when the name has no dot, which ends in the
                                        ' unsupported branch.
                                        Dim attachmentExtension As String = If(filenameOriginal.Contains("."), Path.GetExtension(filenameOriginal).ToLower(), "")
                                        ' Detailliertes Logging für jeden Anhang
                                        Dim attachmentLogPrefix = $"[{currentAttachmentIndex}/{attachmentsCount}] {filenameOriginal}: "
                                        logtext &= attachmentLogPrefix & "Verarbeitung gestartet." & vbCrLf

                                        Try
                                            ' attachment.Data is wrapped in a MemoryStream so the
                                            ' converters can rewind it. An exception escaping this
                                            ' block adds one error page, and the loop continues
                                            ' with the next attachment.
                                            Using stream As New MemoryStream(attachment.Data)
                                                ProcessAttachment(targetDocument, stream, filenameOriginal, attachmentExtension, logtext, attachmentLogPrefix, True)
                                                successfullyProcessedAttachments += 1
                                            End Using
                                        Catch ex As Exception
                                            logtext &= attachmentLogPrefix & "Schwerwiegender Fehler bei Vorbereitung für Anhangsverarbeitung: " & ex.Message & vbCrLf
                                            AddErrorPageToDocument(targetDocument, $"Schwerwiegender Fehler bei Anhang '{filenameOriginal}': {ex.Message}")
                                        End Try
                                    Next
                                Else
                                    logtext &= "Portfolio enthält keine eingebetteten Dateien." & vbCrLf
                                End If

                                ' Only a portfolio with no attachments at all gets the info page.
                                ' When attachments exist, their separator and error pages normally
                                ' make the page count greater than zero.
                                If targetDocument.Pages.Count = 0 AndAlso attachmentsCount = 0 Then
                                    Dim infoPage = targetDocument.Pages.Add()
                                    Dim infoGraphics = infoPage.Graphics
                                    Dim infoFont As New PdfStandardFont(PdfFontFamily.Helvetica, 14)
                                    infoGraphics.DrawString("Dieses PDF-Portfolio enthält keine eingebetteten Dateien.", infoFont, PdfBrushes.Black, 50, 50)
                                    logtext &= "Info-Seite für leeres Portfolio erstellt." & vbCrLf
                                End If

                                ' A save failure here is logged but not rethrown. success stays
                                ' False, no error PDF is written, and no message box appears even
                                ' in UI mode.
                                If targetDocument.Pages.Count > 0 Then
                                    Try
                                        Using fileStream As New FileStream(outputFilePath, FileMode.Create, FileAccess.ReadWrite)
                                            targetDocument.Save(fileStream)
                                        End Using
                                        logtext &= vbCrLf & $"Portfolio-Verarbeitung abgeschlossen. {successfullyProcessedAttachments} Inhalte versucht zu importieren. PDF gespeichert: {outputFilePath}" & vbCrLf
                                        If Not isCommandLine Then MsgBox($"Portfolio erkannt. {successfullyProcessedAttachments} eingebettete Inhalte wurden verarbeitet und in ein neues PDF zusammengeführt unter: {outputFilePath}", MsgBoxStyle.Information)
                                        success = True
                                    Catch ex As Exception
                                        logtext &= vbCrLf & "Fehler beim Speichern des Portfolio-PDFs: " & ex.Message & vbCrLf
                                    End Try
                                Else
                                    ' Zero pages is treated as a handled outcome: success is set
                                    ' and nothing is written, so any existing file at the target
                                    ' is left untouched.
                                    logtext &= "Portfolio-Verarbeitung führte zu einem leeren Dokument (0 Seiten). Keine Datei gespeichert." & vbCrLf
                                    If Not isCommandLine Then MsgBox("Portfolio-Verarbeitung führte zu einem leeren Dokument. Keine Datei gespeichert.", MsgBoxStyle.OkOnly)
                                    success = True
                                End If
                            End Using
                        Else
                            isPortfolio = False
                            logtext &= "Dokument ist ein normales PDF. Starte Flattening-Verarbeitung." & vbCrLf
                            targetDocument = New PdfDocument()
                            Using targetDocument
                                targetDocument.Compression = PdfCompressionLevel.BestSpeed
                                targetDocument.EnableMemoryOptimization = True
                                targetDocument.FileStructure.Version = PdfVersion.Version1_7

                                Dim pdfsourceForm As Parsing.PdfLoadedForm = loadedDocument.Form
                                If pdfsourceForm IsNot Nothing Then
                                    Dim FieldCollection As PdfLoadedFormFieldCollection = pdfsourceForm.Fields
                                    If FieldCollection.Count > 0 Then
                                        logtext &= vbCrLf & $"===> {FieldCollection.Count} Formfelder erkannt." & vbCrLf
                                        ' Every field name is recorded, whether it is flattened or
                                        ' not. Fields whose names start with Form.FormPublish,
                                        ' Form.FormProcess or Form.FormGenerate stay interactive,
                                        ' and all others are marked for flattening. For example,
                                        ' 'Customer.Name' is flattened while
                                        ' 'Form.FormPublish.Submit' is kept. StartsWith is
                                        ' case-sensitive, so 'form.formpublish.x' is flattened.
                                        For Each field As PdfLoadedField In FieldCollection
                                            foundFields &= field.Name & vbCrLf
                                            If Not field.Name.StartsWith("Form.FormPublish") AndAlso Not field.Name.StartsWith("Form.FormProcess") AndAlso Not field.Name.StartsWith("Form.FormGenerate") Then
                                                field.Flatten = True
                                            End If
                                        Next
                                        logtext &= vbCrLf & "Selektives Flatten der Formularfelder markiert." & vbCrLf
                                    Else
                                        logtext &= vbCrLf & "Keine Formularfelder gefunden." & vbCrLf
                                    End If
                                Else
                                    logtext &= vbCrLf & "Keine Formularfelder erkannt (loadedForm ist Nothing)." & vbCrLf
                                End If

                                ' Annotations on every page are marked as well. All marks are set
                                ' on the loaded document before ImportPageRange copies its pages
                                ' into the new document, which is the only document that is saved.
                                For Each lpage As PdfLoadedPage In loadedDocument.Pages
                                    lpage.Annotations.Flatten = True
                                Next
                                logtext &= vbCrLf & "Restliche Anmerkungen auf allen Seiten zur Glättung markiert." & vbCrLf
                                If loadedDocument.Pages.Count > 0 Then
                                    ' The end index is inclusive, so 0 to Count - 1 copies every
                                    ' page. The Count > 0 guard avoids passing -1.
                                    targetDocument.ImportPageRange(loadedDocument, 0, loadedDocument.Pages.Count - 1)
                                    logtext &= vbCrLf & "Seiten erfolgreich in neues Dokument importiert." & vbCrLf
                                Else
                                    logtext &= vbCrLf & "Warnung: Eingabedokument hat keine Seiten. Leeres Zieldokument wird erstellt." & vbCrLf
                                End If

                                ' Lets the UI repaint between import and save.
                                If Not isCommandLine Then Application.DoEvents()

                                If targetDocument.Pages.Count > 0 Then
                                    Try
                                        Using fileStream As New FileStream(outputFilePath, FileMode.Create, FileAccess.ReadWrite)
                                            targetDocument.Save(fileStream)
                                        End Using
                                        logtext &= "Zieldatei erfolgreich gespeichert: " & outputFilePath & vbCrLf
                                        If Not isCommandLine Then MsgBox("Die Datei wurde erfolgreich verarbeitet und gespeichert.", MsgBoxStyle.Information)
                                        success = True
                                    Catch ex As Exception
                                        logtext &= vbCrLf & "Fehler beim Speichern der geflattet PDF: " & ex.Message & vbCrLf
                                    End Try
                                Else
                                    logtext &= "Verarbeitung abgeschlossen. Eingabedokument hatte 0 Seiten. Kein Output-PDF erstellt." & vbCrLf
                                    If Not isCommandLine Then MsgBox("Verarbeitung abgeschlossen. Die Eingabedatei enthielt keine Seiten.", MsgBoxStyle.Information)
                                    success = True
                                End If
                            End Using
                        End If
                    End Using
                End Using
            Else
                ' Every non-PDF input, including a file without an extension, is handled here.
                logtext &= $"Eingabedatei ist '{inputFileExtension}'. Versuche direkte Konvertierung nach PDF." & vbCrLf
                isPortfolio = False
                Using targetDoc As New PdfDocument()
                    targetDoc.Compression = PdfCompressionLevel.BestSpeed
                    targetDoc.EnableMemoryOptimization = True
                    targetDoc.FileStructure.Version = PdfVersion.Version1_7

                    Dim directConversionLogPrefix = $"[Direktkonvertierung] {inputFilename}: "
                    ' The whole file is read into memory so ProcessAttachment receives the same
                    ' kind of MemoryStream as for portfolio attachments. Passing False suppresses
                    ' the separator page, so the output starts directly with the content.
                    Using fileDataStream As New MemoryStream(File.ReadAllBytes(inputFilePath))
                        ProcessAttachment(targetDoc, fileDataStream, inputFilename, inputFileExtension, logtext, directConversionLogPrefix, False)
                    End Using

                    ' An unsupported or failed input still yields an error page, so there are
                    ' pages and that page is saved as the target with success True. For example, a
                    ' .zip input produces a one-page PDF carrying the unsupported-type message.
                    If targetDoc.Pages.Count > 0 Then
                        Try
                            Using fileStream As New FileStream(outputFilePath, FileMode.Create, FileAccess.ReadWrite)
                                targetDoc.Save(fileStream)
                            End Using
                            logtext &= directConversionLogPrefix & "Direktkonvertierung erfolgreich. PDF gespeichert: " & outputFilePath & vbCrLf
                            If Not isCommandLine Then MsgBox($"Datei '{inputFilename}' wurde erfolgreich nach PDF konvertiert und gespeichert.", MsgBoxStyle.Information)
                            success = True
                        Catch ex As Exception
                            logtext &= directConversionLogPrefix & "Fehler beim Speichern des direkt konvertierten PDFs: " & ex.Message & vbCrLf
                        End Try
                    Else
                        logtext &= directConversionLogPrefix & "Konvertierung resultierte in einem leeren PDF (0 Seiten)." & vbCrLf
                        If Not isCommandLine Then MsgBox($"Konvertierung von '{inputFilename}' resultierte in einem leeren PDF. Es wurde keine Datei gespeichert.", MsgBoxStyle.OkOnly)
                        success = True
                    End If
                End Using
            End If

        Catch ex As Exception
            ' Reached for exceptions not handled closer to their source, such as a PDF the parser
            ' cannot open. If nothing was saved yet, the target is replaced by a PDF holding one
            ' error page with the full exception text, including the stack trace. If even that
            ' fails, only the log records it.
            logtext &= vbCrLf & "Allgemeiner Verarbeitungsfehler: " & vbCrLf & ex.Message & vbCrLf & "StackTrace: " & ex.StackTrace & vbCrLf
            If Not success Then
                If Not isCommandLine Then MsgBox("Es ist folgender Fehler aufgetreten:" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                Using errorDoc As New PdfDocument()
                    Try
                        AddErrorPageToDocument(errorDoc, $"VERARBEITUNGSFEHLER:{vbCrLf}{ex.ToString()}")
                        logtext &= vbCrLf & "Fehlerseite zum Fehler-Dokument hinzugefügt." & vbCrLf
                        Dim errorOutputDirectory = Path.GetDirectoryName(outputFilePath)
                        If Not String.IsNullOrWhiteSpace(errorOutputDirectory) AndAlso Not Directory.Exists(errorOutputDirectory) Then
                            Directory.CreateDirectory(errorOutputDirectory)
                        End If
                        Using fileStream As New FileStream(outputFilePath, FileMode.Create, FileAccess.ReadWrite)
                            errorDoc.Save(fileStream)
                        End Using
                        logtext &= vbCrLf & "Fehler-PDF wurde erstellt unter: " & outputFilePath & vbCrLf
                    Catch exErrorDoc As Exception
                        logtext &= vbCrLf & "Schwerwiegender Fehler: Konnte auch das Fehler-PDF nicht erstellen! " & exErrorDoc.Message & vbCrLf
                    End Try
                End Using
            End If
        Finally
            ' The Finally also runs after each Return above, so the form is re-enabled and the log
            ' is written on every exit.
            If Not isCommandLine Then Me.Enabled = True

            ' ShouldWriteLog is consulted on each call, so an edit to config.txt takes effect for
            ' the next conversion without a restart.
            If ShouldWriteLog() Then
                Try
                    ' The log sits beside the executable and is only appended to. Each run begins
                    ' with a blank line and a timestamp.
                    Dim logFile As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "log.txt")
                    If Not isPortfolio AndAlso foundFields.Length > 0 Then
                        If success Then
                            logtext &= vbCrLf & "Gefundene Felder:" & vbCrLf & foundFields
                        End If
                    End If
                    ' Appending creates the file if it is missing. Any write error is swallowed,
                    ' so logging cannot change the conversion's outcome.
                    My.Computer.FileSystem.WriteAllText(logFile, logtext, True)
                Catch ex As Exception
                    ' Logfehler ignorieren
                End Try
            End If

            ' The boxes are cleared after every UI run, successful or not, so the next conversion
            ' needs both paths chosen again.
            If Not isCommandLine Then
                txtUrsprung.Text = ""
                txtZiel.Text = ""
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads config.txt beside the executable and returns the writelog switch, defaulting to True.
    ''' Only the first line whose trimmed, lowercased text starts with 'writelog' counts. So
    ''' 'WriteLog = False' disables logging, a later writelog line is never read, and
    ''' 'writelogging=false' also matches. A missing file is created containing 'writelog = true'.
    ''' Read or write errors are ignored and leave True.
    ''' </summary>
    Private Function ShouldWriteLog() As Boolean
        Dim cfgFile As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "config.txt")
        Dim writeLog As Boolean = True ' Default behavior if file or parameter is missing

        Try
            If File.Exists(cfgFile) Then
                Dim options As String() = File.ReadAllLines(cfgFile)

                For Each optionLine As String In options
                    If optionLine.Trim().ToLower().StartsWith("writelog") Then
                        ' The raw line is split on '=', so 'writelog = false' gives 'writelog '
                        ' and ' false'. A line with no '=' or with two, such as 'writelog==true',
                        ' ends the search and keeps True.
                        Dim parts As String() = optionLine.Split("="c)
                        If parts.Length <> 2 Then
                            Exit For
                        End If

                        ' TryParse accepts True or False in any letter case. When parsing fails it
                        ' writes False into writeLog, so a value such as 'yes' or '1' turns
                        ' logging off instead of keeping the default.
                        Boolean.TryParse(parts(1).Trim(), writeLog)
                        Exit For
                    End If
                Next
            Else
                ' Write default option if config file doesn't exist
                File.WriteAllText(cfgFile, "writelog = true")
            End If
        Catch ex As Exception
            ' Fehler beim Lesen der Konfiguration ignorieren
        End Try

        Return writeLog
    End Function

    ''' <summary>
    ''' Adds one page with the text in bold navy Helvetica, word-wrapped and centered both ways. The
    ''' text box is the client area inset by 50 points on each side; a 515 by 762 client area gives
    ''' a 415 by 662 box. Failures are logged through the ByRef log and not rethrown, so a missing
    ''' separator never stops an attachment from being processed.
    ''' </summary>
    Private Sub AddSeparatorPage(ByVal targetDocument As PdfDocument, ByVal separatorText As String, ByRef logtext As String, ByVal logPrefix As String)
        Try
            Dim separatorPage = targetDocument.Pages.Add()
            Dim graphics = separatorPage.Graphics
            Dim font As PdfFont = New PdfStandardFont(PdfFontFamily.Helvetica, 14, PdfFontStyle.Bold)
            Dim brush As PdfBrush = New PdfSolidBrush(Color.Navy)
            Dim rect As New RectangleF(50, 50, separatorPage.GetClientSize().Width - 100, separatorPage.GetClientSize().Height - 100)
            Dim format As New PdfStringFormat() With {
                .WordWrap = PdfWordWrapType.Word,
                .LineAlignment = PdfVerticalAlignment.Middle,
                .Alignment = PdfTextAlignment.Center
            }
            graphics.DrawString(separatorText, font, brush, rect, format)
            logtext &= logPrefix & "Trennseite hinzugefügt." & vbCrLf
        Catch ex As Exception
            logtext &= logPrefix & "Fehler beim Hinzufügen der Trennseite: " & ex.Message & vbCrLf
        End Try
    End Sub


    ''' <summary>
    ''' Adds one page with the message in red 10-point Helvetica under a 'FEHLER BEI VERARBEITUNG'
    ''' heading, word-wrapped into the client area inset by 20 points per side. It is the fallback
    ''' in most Catch blocks of this class, so it swallows its own exceptions instead of raising a
    ''' new one inside a handler. It takes no log parameter, so callers log before calling it.
    ''' </summary>
    Private Sub AddErrorPageToDocument(ByVal targetDocument As PdfDocument, ByVal errorMessage As String)
        Try
            Dim errorPage = targetDocument.Pages.Add()
            Dim graphics = errorPage.Graphics
            Dim font As PdfFont = New PdfStandardFont(PdfFontFamily.Helvetica, 10)
            Dim brush As PdfBrush = New PdfSolidBrush(Color.Red)
            Dim rect = New RectangleF(20, 20, errorPage.GetClientSize().Width - 40, errorPage.GetClientSize().Height - 40)
            Dim format = New PdfStringFormat() With {.WordWrap = PdfWordWrapType.Word}
            graphics.DrawString($"FEHLER BEI VERARBEITUNG:{vbCrLf}{errorMessage}", font, brush, rect, format)
        Catch ex As Exception
            ' Can't really do much here if adding an error page fails
        End Try
    End Sub

    ''' <summary>
    ''' Renders plain text in 10-point Courier, always starting on a new page and adding pages as
    ''' needed. Source lines are kept, long lines are wrapped at spaces, and a new page begins when
    ''' the next line would cross the bottom margin. An error keeps the pages already drawn and adds
    ''' an error page after them.
    ''' </summary>
    Private Sub DrawTextWithPagination(ByVal targetDocument As PdfDocument, ByVal textContent As String, ByVal filename As String, ByRef logtext As String, ByVal logPrefix As String)
        Try
            Dim font As PdfFont = New PdfStandardFont(PdfFontFamily.Courier, 10)
            Dim brush As PdfBrush = New PdfSolidBrush(Color.Black)
            ' The 40-point margin applies to the left, right, top and bottom edges of the client
            ' area.
            Dim margin As Single = 40
            ' Line pitch is 1.2 times the font height, e.g. 12 points for a height of 10.
            Dim lineY As Single = font.Height * 1.2F
            Dim graphics As PdfGraphics = Nothing
            Dim yPos As Single = margin
            Dim pageHeight As Single = 0

            ' Normalisiere Zeilenumbrüche im textContent, um bekanntes korrektes Verhalten zu gewährleisten
            Dim lines As String() = textContent.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(New Char() {ControlChars.Lf})
            Dim currentPage As PdfPage = targetDocument.Pages.Add()
            graphics = currentPage.Graphics
            pageHeight = currentPage.GetClientSize().Height
            Dim pageWidth As Single = currentPage.GetClientSize().Width
            Dim lineIndex As Integer = -1

            For Each lineText As String In lines
                lineIndex += 1

                ' Wörter zu Zeilen zusammensetzen, die in die Seitenbreite passen
                Dim lineX As Single = margin
                ' Splitting on single spaces keeps runs of spaces. 'a  b' yields an empty middle
                ' word, and joining the words back restores both spaces.
                Dim words As String() = lineText.Split(New Char() {" "c})
                Dim currentLineBuilder As New StringBuilder()

                For Each word As String In words
                    ' Width is measured including the joining space, so lineX tracks the right end
                    ' of the rebuilt line measured from the left edge.
                    Dim wordWithPrecedingSpace As String = If(currentLineBuilder.Length > 0, " " & word, word)
                    Dim wordWidth As Single = font.MeasureString(wordWithPrecedingSpace).Width

                    ' The right edge is pageWidth - margin. With a client width of 515, text
                    ' must end by 475, which gives 435 points per line. A word that overflows
                    ' starts the next line, and a single word wider than that is still drawn on
                    ' one line without being split.
                    If lineX + wordWidth > pageWidth - margin Then
                        graphics.DrawString(currentLineBuilder.ToString(), font, brush, New PointF(margin, yPos))
                        yPos += lineY
                        ' After a wrapped segment, the page check uses the same rule as after a
                        ' complete source line.
                        If yPos + lineY > pageHeight - margin Then
                            currentPage = targetDocument.Pages.Add()
                            graphics = currentPage.Graphics
                            pageHeight = currentPage.GetClientSize().Height
                            yPos = margin
                        End If

                        ' The overflowing word starts the new segment. lineX restarts at the
                        ' margin plus that word's width alone, without the leading space.
                        currentLineBuilder.Clear()
                        currentLineBuilder.Append(word)
                        lineX = margin + font.MeasureString(word).Width
                    Else
                        If currentLineBuilder.Length > 0 Then
                            currentLineBuilder.Append(" ")
                        End If
                        currentLineBuilder.Append(word)
                        lineX += wordWidth
                    End If
                Next

                ' Restlichen Text der aktuellen Zeile zeichnen
                If currentLineBuilder.Length > 0 Then
                    graphics.DrawString(currentLineBuilder.ToString(), font, brush, New PointF(margin, yPos))
                End If

                ' Each source line, wrapped or not, ends by moving down one line pitch. Example
                ' with a client height of 762 and a pitch of 12: yPos starts at 40, and a new page
                ' is added once yPos + 12 exceeds 722. Lines are then drawn from 40 to 700, which
                ' gives 56 lines per page.
                yPos += lineY

                ' The lineIndex test skips the break after the last entry, so text that ends
                ' exactly at a page boundary does not leave an empty trailing page.
                If yPos + lineY > pageHeight - margin AndAlso lineIndex < lines.Length - 1 Then
                    currentPage = targetDocument.Pages.Add()
                    graphics = currentPage.Graphics
                    pageHeight = currentPage.GetClientSize().Height
                    yPos = margin
                End If
            Next
        Catch ex As Exception
            logtext &= logPrefix & "Fehler beim Zeichnen des Textinhalts: " & ex.Message & vbCrLf
            AddErrorPageToDocument(targetDocument, $"Fehler beim Zeichnen des Textinhalts von '{filename}':{vbCrLf}{ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the largest rectangle with the image's aspect ratio that fits the container,
    ''' centered in it, in container coordinates. Any zero dimension returns RectangleF.Empty
    ''' instead of computing an infinite ratio. Example: a 1000 by 500 image in a 515 by 762
    ''' container gives ratios 0.515 and 1.524; 0.515 is taken, giving 515 by 257.5 at x 0 and y
    ''' 252.25. Small images are enlarged, because the ratio may exceed 1.
    ''' </summary>
    Private Function ScaleImageToFit(ByVal imageSize As SizeF, ByVal containerSize As SizeF) As RectangleF
        If containerSize.Width = 0 OrElse containerSize.Height = 0 OrElse imageSize.Width = 0 OrElse imageSize.Height = 0 Then
            Return RectangleF.Empty
        End If

        Dim ratioX = containerSize.Width / imageSize.Width
        Dim ratioY = containerSize.Height / imageSize.Height
        Dim ratio = Math.Min(ratioX, ratioY)

        Dim newWidth = imageSize.Width * ratio
        Dim newHeight = imageSize.Height * ratio
        Dim posX = (containerSize.Width - newWidth) / 2
        Dim posY = (containerSize.Height - newHeight) / 2

        Return New RectangleF(posX, posY, newWidth, newHeight)
    End Function

    ''' <summary>
    ''' Opens the link target through the operating system shell. If that throws a Win32Exception,
    ''' the call is repeated through xdg-open, the opener used on Linux desktops.
    ''' </summary>
    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            System.Diagnostics.Process.Start("https://www.pdf-tools.example")
        Catch ex As System.ComponentModel.Win32Exception
            System.Diagnostics.Process.Start("xdg-open", "https://www.pdf-tools.example")
        End Try
    End Sub

    ''' <summary>
    ''' Converts one file, given as an in-memory stream with its name and extension, and appends the
    ''' result to targetDocument. The lowercase extension selects the branch. Office, HTML and
    ''' e-mail content is converted into a separate PdfDocument, saved to memory and reloaded,
    ''' because ImportPageRange copies from a PdfLoadedDocument. Each branch catches its own errors
    ''' and adds an error page, so failures reach the caller as pages and log lines.
    ''' addFullSeparatorPage chooses between a separator page and a log-only note.
    ''' </summary>
    Private Sub ProcessAttachment(ByVal targetDocument As PdfDocument, ByVal attachmentDataStream As MemoryStream, ByVal filename As String, ByVal fileExtension As String, ByRef logtext As String, ByVal logPrefix As String, Optional ByVal addFullSeparatorPage As Boolean = True)
        logtext &= logPrefix & $"Verarbeite Datei/Anhang mit Endung '{fileExtension}'." & vbCrLf
        Try
            If addFullSeparatorPage Then
                AddSeparatorPage(targetDocument, $"Anhang: {filename}", logtext, logPrefix)
            Else
                logtext &= logPrefix & "Beginne Verarbeitung (ohne zusätzliche Trennseite/Kopfzeile von ProcessAttachment)." & vbCrLf
            End If

            ' The extension is matched exactly as passed. Callers lowercase it, and an empty
            ' string falls to Case Else.
            Select Case fileExtension
                Case ".pdf"
                    Try
                        ' Each branch rewinds the stream first, so it reads from the start even if
                        ' the stream was read before.
                        attachmentDataStream.Position = 0
                        Using loadedDocument As New PdfLoadedDocument(attachmentDataStream)
                            If loadedDocument.Pages.Count > 0 Then
                                targetDocument.ImportPageRange(loadedDocument, 0, loadedDocument.Pages.Count - 1)
                                logtext &= logPrefix & $"PDF ({loadedDocument.Pages.Count} Seiten) importiert." & vbCrLf
                            Else
                                logtext &= logPrefix & "PDF enthält keine Seiten." & vbCrLf
                            End If
                        End Using
                    Catch ex As Exception
                        logtext &= logPrefix & "Fehler beim Verarbeiten des PDF: " & ex.Message & vbCrLf
                        AddErrorPageToDocument(targetDocument, $"Fehler beim Verarbeiten von PDF '{filename}':{vbCrLf}{ex.Message}")
                    End Try
                Case ".doc", ".docx", ".docm", ".dot", ".dotx", ".dotm", ".rtf"
                    Try
                        Dim tempWordDocument As Syncfusion.DocIO.DLS.WordDocument = Nothing
                        attachmentDataStream.Position = 0
                        Using tempInputStream As New MemoryStream()
                            attachmentDataStream.CopyTo(tempInputStream)
                            tempInputStream.Position = 0
                            ' FormatType sollte bereits stimmen, da DocIO allgemein ist
                            tempWordDocument = New Syncfusion.DocIO.DLS.WordDocument(tempInputStream, Syncfusion.DocIO.FormatType.Automatic)
                        End Using
                        Using converter As New DocToPDFConverter()
                            Using pdfFromWordDoc As PdfDocument = converter.ConvertToPDF(tempWordDocument)
                                Using pdfOutputStream As New MemoryStream()
                                    ' The converted document is saved to memory and reopened as a
                                    ' loaded document, which ImportPageRange requires. The Excel,
                                    ' PowerPoint, HTML and e-mail branches use the same round
                                    ' trip.
                                    pdfFromWordDoc.Save(pdfOutputStream)
                                    pdfOutputStream.Position = 0
                                    Using loadedPdfFromWord As New PdfLoadedDocument(pdfOutputStream)
                                        If loadedPdfFromWord.Pages.Count > 0 Then
                                            targetDocument.ImportPageRange(loadedPdfFromWord, 0, loadedPdfFromWord.Pages.Count - 1)
                                            logtext &= logPrefix & $"Word nach PDF konvertiert ({loadedPdfFromWord.Pages.Count} S.)." & vbCrLf
                                        Else
                                            logtext &= logPrefix & "Word konvertierte in ein leeres PDF." & vbCrLf
                                        End If
                                    End Using
                                End Using
                            End Using
                        End Using
                        tempWordDocument.Close()
                    Catch ex As Exception
                        logtext &= logPrefix & "Fehler beim Konvertieren/Verarbeiten von Word: " & ex.Message & vbCrLf
                        AddErrorPageToDocument(targetDocument, $"Fehler beim Konvertieren/Verarbeiten von Word '{filename}':{vbCrLf}{ex.Message}")
                    End Try
                Case ".xls", ".xlsx", ".xlsm", ".xlsb", ".csv"
                    Try
                        ' The ExcelEngine spans both opening and conversion and is disposed last,
                        ' after the workbook is closed. CSV data is opened through the same
                        ' Workbooks.Open call as the binary workbook formats.
                        Using excelEngine As New ExcelEngine()
                            Dim tempWorkbook As Syncfusion.XlsIO.IWorkbook = Nothing
                            attachmentDataStream.Position = 0
                            Using tempInputStream As New MemoryStream()
                                attachmentDataStream.CopyTo(tempInputStream)
                                tempInputStream.Position = 0
                                tempWorkbook = excelEngine.Excel.Workbooks.Open(tempInputStream)
                            End Using

                            Using converter As New ExcelToPdfConverter(tempWorkbook)
                                Using pdfFromExcelDoc As PdfDocument = converter.Convert()
                                    Using pdfOutputStream As New MemoryStream()
                                        pdfFromExcelDoc.Save(pdfOutputStream)
                                        pdfOutputStream.Position = 0
                                        Using loadedPdfFromExcel As New PdfLoadedDocument(pdfOutputStream)
                                            If loadedPdfFromExcel.Pages.Count > 0 Then
                                                targetDocument.ImportPageRange(loadedPdfFromExcel, 0, loadedPdfFromExcel.Pages.Count - 1)
                                                logtext &= logPrefix & $"Excel nach PDF konvertiert ({loadedPdfFromExcel.Pages.Count} S.)." & vbCrLf
                                            Else
                                                logtext &= logPrefix & "Excel konvertierte in ein leeres PDF." & vbCrLf
                                            End If
                                        End Using
                                    End Using
                                End Using
                            End Using ' Dispose for converter
                            tempWorkbook.Close()
                        End Using ' Dispose for excelEngine
                    Catch ex As Exception
                        logtext &= logPrefix & "Fehler beim Konvertieren/Verarbeiten von Excel: " & ex.Message & vbCrLf
                        AddErrorPageToDocument(targetDocument, $"Fehler beim Konvertieren/Verarbeiten von Excel '{filename}':{vbCrLf}{ex.Message}")
                    End Try
                Case ".ppt", ".pptx", ".pot", ".potx", ".pps", ".ppsx", ".pptm", ".potm", ".ppsm"
                    Try
                        Dim tempPresentation As Syncfusion.Presentation.IPresentation = Nothing
                        attachmentDataStream.Position = 0
                        Using tempInputStream As New MemoryStream()
                            attachmentDataStream.CopyTo(tempInputStream)
                            tempInputStream.Position = 0
                            tempPresentation = Syncfusion.Presentation.Presentation.Open(tempInputStream)
                        End Using
                        ' PresentationToPdfConverter.Convert is a shared call, so no converter
                        ' object needs disposing here, unlike in the Word and Excel branches.
                        Using pdfFromPptDoc As PdfDocument = Syncfusion.PresentationToPdfConverter.PresentationToPdfConverter.Convert(tempPresentation)
                            Using pdfOutputStream As New MemoryStream()
                                pdfFromPptDoc.Save(pdfOutputStream)
                                pdfOutputStream.Position = 0
                                Using loadedPdfFromPpt As New PdfLoadedDocument(pdfOutputStream)
                                    If loadedPdfFromPpt.Pages.Count > 0 Then
                                        targetDocument.ImportPageRange(loadedPdfFromPpt, 0, loadedPdfFromPpt.Pages.Count - 1)
                                        logtext &= logPrefix & $"PowerPoint nach PDF konvertiert ({loadedPdfFromPpt.Pages.Count} S.)." & vbCrLf
                                    Else
                                        logtext &= logPrefix & "PowerPoint konvertierte in ein leeres PDF." & vbCrLf
                                    End If
                                End Using
                            End Using
                        End Using
                        tempPresentation.Close()
                    Catch ex As Exception
                        logtext &= logPrefix & "Fehler beim Konvertieren/Verarbeiten von PowerPoint: " & ex.Message & vbCrLf
                        AddErrorPageToDocument(targetDocument, $"Fehler beim Konvertieren/Verarbeiten von PowerPoint '{filename}':{vbCrLf}{ex.Message}")
                    End Try
                Case ".txt"
                    Try
                        Dim textContent As String = ""
                        attachmentDataStream.Position = 0
                        ' Text is decoded as UTF-8 unless a byte order mark indicates another
                        ' encoding. Disposing the reader also closes attachmentDataStream, which
                        ' is not read again afterwards.
                        Using reader As New StreamReader(attachmentDataStream, System.Text.Encoding.UTF8)
                            textContent = reader.ReadToEnd()
                        End Using
                        ' DrawTextWithPagination catches its own errors, so the import line below
                        ' is logged even when drawing failed; in that case the drawing error is
                        ' logged just before it.
                        DrawTextWithPagination(targetDocument, textContent, filename, logtext, logPrefix)
                        logtext &= logPrefix & "Text nach PDF importiert." & vbCrLf
                    Catch ex As Exception
                        logtext &= logPrefix & "Fehler beim Verarbeiten von Text: " & ex.Message & vbCrLf
                        AddErrorPageToDocument(targetDocument, $"Fehler beim Verarbeiten von Text '{filename}':{vbCrLf}{ex.Message}")
                    End Try
                ' XML is not parsed or reformatted. Its raw text is laid out exactly like a .txt
                ' file.
                Case ".xml"
                    Try
                        Dim xmlContent As String = ""
                        attachmentDataStream.Position = 0
                        Using reader As New StreamReader(attachmentDataStream, System.Text.Encoding.UTF8)
                            xmlContent = reader.ReadToEnd()
                        End Using
                        DrawTextWithPagination(targetDocument, xmlContent, filename, logtext, logPrefix)
                        logtext &= logPrefix & "XML-Datei nach PDF importiert." & vbCrLf
                    Catch ex As Exception
                        logtext &= logPrefix & "Fehler beim Verarbeiten von XML: " & ex.Message & vbCrLf
                        AddErrorPageToDocument(targetDocument, $"Fehler beim Verarbeiten von XML '{filename}':{vbCrLf}{ex.Message}")
                    End Try
                Case ".jpg", ".jpeg", ".png", ".gif", ".bmp", ".tif", ".tiff"
                    Try
                        attachmentDataStream.Position = 0
                        ' The image keeps reading from its source stream while in use, so it is
                        ' created and disposed within the lifetime of attachmentDataStream. Each
                        ' image gets its own new page.
                        Using image As System.Drawing.Image = System.Drawing.Image.FromStream(attachmentDataStream)
                            Dim page As PdfPage = targetDocument.Pages.Add()
                            Dim graphics As PdfGraphics = page.Graphics
                            Dim scaledRect = ScaleImageToFit(New SizeF(image.Width, image.Height), page.GetClientSize())
                            ' scaledRect is relative to the client area, so the image is centered
                            ' within the page margins.
                            graphics.DrawImage(PdfImage.FromImage(image), scaledRect)
                            logtext &= logPrefix & $"Bild ({image.Width}x{image.Height}) nach PDF importiert (skaliert)." & vbCrLf
                        End Using
                    Catch ex As Exception
                        logtext &= logPrefix & "Fehler beim Verarbeiten von Bild: " & ex.Message & vbCrLf
                        AddErrorPageToDocument(targetDocument, $"Fehler bei Bild '{filename}':{vbCrLf}{ex.Message}")
                    End Try
                Case ".html", ".htm"
                    Dim tempHtmlFilePath As String = Nothing
                    Try
                        attachmentDataStream.Position = 0
                        Dim tempFolder As String = Path.GetTempPath()
                        ' The GUID prefix keeps repeated or concurrent names from overwriting each
                        ' other in the temp folder. GetFileName drops any folder part of the
                        ' attachment name.
                        Dim uniqueFilename As String = Guid.NewGuid().ToString() & "_" & Path.GetFileName(filename)
                        tempHtmlFilePath = Path.Combine(tempFolder, uniqueFilename)
                        Using fileStream As New FileStream(tempHtmlFilePath, FileMode.Create, FileAccess.Write)
                            attachmentDataStream.CopyTo(fileStream)
                        End Using
                        logtext &= logPrefix & $"HTML Inhalt temporär gespeichert unter: {tempHtmlFilePath}" & vbCrLf

                        Dim htmlToPdfConverter As New HtmlToPdfConverter()
                        Dim blinkSettings As New Syncfusion.HtmlConverter.BlinkConverterSettings()
                        ' Expliziter Pfad zur Chromium-Abhängigkeit
                        Dim blinkBinariesDirectory As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "runtimes", "win-x64", "native")

                        If Directory.Exists(blinkBinariesDirectory) Then
                            blinkSettings.BlinkPath = blinkBinariesDirectory
                            logtext &= logPrefix & $"Expliziter Blink-Pfad gesetzt: {blinkBinariesDirectory}" & vbCrLf
                        Else
                            logtext &= logPrefix & $"WARNUNG: Blink-Pfad nicht gefunden: {blinkBinariesDirectory}." & vbCrLf
                        End If
                        htmlToPdfConverter.ConverterSettings = blinkSettings
                        ' The converter is given the temp file path rather than the stream, which
                        ' is why the data was written to disk above.
                        Using pdfFromHtmlDoc As PdfDocument = htmlToPdfConverter.Convert(tempHtmlFilePath)
                            Using pdfOutputStream As New MemoryStream()
                                pdfFromHtmlDoc.Save(pdfOutputStream)
                                pdfOutputStream.Position = 0
                                Using loadedPdfFromHtml As New PdfLoadedDocument(pdfOutputStream)
                                    If loadedPdfFromHtml.Pages.Count > 0 Then
                                        targetDocument.ImportPageRange(loadedPdfFromHtml, 0, loadedPdfFromHtml.Pages.Count - 1)
                                        logtext &= logPrefix & $"HTML nach PDF konvertiert ({loadedPdfFromHtml.Pages.Count} S.)." & vbCrLf
                                    Else
                                        logtext &= logPrefix & "HTML konvertierte in ein leeres PDF." & vbCrLf
                                    End If
                                End Using
                            End Using
                        End Using
                    Catch ex As Exception
                        logtext &= logPrefix & "Fehler beim Verarbeiten von HTML: " & ex.Message & vbCrLf
                        AddErrorPageToDocument(targetDocument, $"Fehler bei HTML '{filename}':{vbCrLf}{ex.Message}")
                    Finally
                        ' The temp file is deleted in Finally, so it is removed whether conversion
                        ' succeeded or failed. tempHtmlFilePath is still Nothing if the failure
                        ' came before it was assigned.
                        If Not String.IsNullOrEmpty(tempHtmlFilePath) AndAlso File.Exists(tempHtmlFilePath) Then
                            Try
                                File.Delete(tempHtmlFilePath)
                            Catch
                                ' Fehler beim Löschen der temporären Datei ignorieren
                            End Try
                        End If
                    End Try
                ' E-mails are written to a private temp folder and unpacked there by MsgReader,
                ' and the first extracted file is converted as the body. The remaining extracted
                ' files are listed on a summary page and then fed back into ProcessAttachment one
                ' by one, so a nested e-mail is handled by the same rules. The folder is deleted
                ' only after all of that, because those calls read from it.
                Case ".eml", ".msg"
                    Dim tempEmlExtractionFolder As String = Nothing
                    Dim emailProcessedSuccessfully As Boolean = False
                    Try
                        logtext &= logPrefix & "Beginne E-Mail/MSG Verarbeitung mit MsgReader." & vbCrLf

                        Dim tempRootEmlFolder As String = Path.GetTempPath()
                        Dim uniqueSubfolderId As Guid = Guid.NewGuid()
                        tempEmlExtractionFolder = Path.Combine(tempRootEmlFolder, uniqueSubfolderId.ToString())
                        Directory.CreateDirectory(tempEmlExtractionFolder)
                        logtext &= logPrefix & $"Temporärer Extraktionsordner erstellt: {tempEmlExtractionFolder}" & vbCrLf

                        Dim tempEmlName As String = Path.GetFileName(filename)
                        ' Falls back to the GUID plus the extension when the name is blank or
                        ' consists only of dots, e.g. '...' becomes the GUID followed by '.eml'.
                        If String.IsNullOrWhiteSpace(tempEmlName) OrElse tempEmlName.Trim("."c).Length = 0 Then
                            tempEmlName = uniqueSubfolderId.ToString() & fileExtension
                        End If
                        Dim tempEmlPath As String = Path.Combine(tempEmlExtractionFolder, tempEmlName)
                        attachmentDataStream.Position = 0
                        Using fileStream As New FileStream(tempEmlPath, FileMode.Create, FileAccess.Write)
                            attachmentDataStream.CopyTo(fileStream)
                        End Using
                        logtext &= logPrefix & $"E-Mail/MSG temporär gespeichert unter: {tempEmlPath}" & vbCrLf

                        Dim emailReader As New Reader(Nothing)
                        Dim extractedFiles As String() = emailReader.ExtractToFolder(tempEmlPath, tempEmlExtractionFolder)

                        ' An error text, a Nothing result and an empty result are each turned into
                        ' an exception. The Catch below handles it and adds one error page for the
                        ' whole e-mail.
                        Dim errorMessage As String = emailReader.GetErrorMessage()
                        If Not String.IsNullOrEmpty(errorMessage) Then
                            Throw New Exception($"MsgReader Fehler beim Extrahieren von '{filename}': {errorMessage}")
                        End If

                        If extractedFiles Is Nothing Then
                            Throw New Exception($"MsgReader hat keine Dateien aus '{filename}' extrahiert (Array ist Nothing).")
                        End If

                        If extractedFiles.Length = 0 Then
                            Throw New Exception($"MsgReader hat keine Dateien aus '{filename}' extrahiert (Array ist leer).")
                        End If

                        ' Process the HTML body (typically the first extracted file)
                        Dim htmlBodyPath As String = extractedFiles(0)
                        logtext &= logPrefix & $"HTML-Body extrahiert nach: {htmlBodyPath}" & vbCrLf

                        ' A missing body file adds an error page but does not stop the attachments
                        ' from being processed.
                        If File.Exists(htmlBodyPath) Then
                            Try
                                Dim emlHtmlToPdfConverter As New HtmlToPdfConverter()
                                Dim emlBlinkSettings As New Syncfusion.HtmlConverter.BlinkConverterSettings()
                                ' Configure BlinkPath for the E-mail's HTML body as well
                                Dim blinkBinariesDirectoryForEml As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "runtimes", "win-x64", "native")
                                If Directory.Exists(blinkBinariesDirectoryForEml) Then
                                    emlBlinkSettings.BlinkPath = blinkBinariesDirectoryForEml
                                    logtext &= logPrefix & $"Expliziter Blink-Pfad für E-Mail HTML gesetzt: {blinkBinariesDirectoryForEml}" & vbCrLf
                                Else
                                    logtext &= logPrefix & $"WARNUNG: Blink-Pfad für E-Mail HTML nicht gefunden: {blinkBinariesDirectoryForEml}." & vbCrLf
                                End If
                                emlHtmlToPdfConverter.ConverterSettings = emlBlinkSettings
                                Using pdfFromEmlHtmlBody As PdfDocument = emlHtmlToPdfConverter.Convert(htmlBodyPath)
                                    Using pdfOutputStream As New MemoryStream()
                                        pdfFromEmlHtmlBody.Save(pdfOutputStream)
                                        pdfOutputStream.Position = 0
                                        Using loadedPdfFromEmlHtml As New PdfLoadedDocument(pdfOutputStream)
                                            If loadedPdfFromEmlHtml.Pages.Count > 0 Then
                                                targetDocument.ImportPageRange(loadedPdfFromEmlHtml, 0, loadedPdfFromEmlHtml.Pages.Count - 1)
                                                logtext &= logPrefix & $"HTML Body der E-Mail nach PDF konvertiert ({loadedPdfFromEmlHtml.Pages.Count} S.)." & vbCrLf
                                            Else
                                                logtext &= logPrefix & "HTML Body der E-Mail konvertierte in ein leeres PDF." & vbCrLf
                                            End If
                                        End Using
                                    End Using
                                End Using
                            Catch ex As Exception
                                logtext &= logPrefix & "Fehler bei der HTML->PDF Konvertierung des E-Mail Bodys: " & ex.Message & vbCrLf
                                AddErrorPageToDocument(targetDocument, $"Fehler bei HTML-Konvertierung des E-Mail Bodys '{filename}':{vbCrLf}{ex.Message}")
                            End Try
                        Else
                            logtext &= logPrefix & "Keine HTML-Body-Datei von MsgReader extrahiert." & vbCrLf
                            AddErrorPageToDocument(targetDocument, $"Keine HTML-Repräsentation für E-Mail Body '{filename}' extrahiert.")
                        End If

                        ' Process other attachments extracted by MsgReader
                        ' Index 0 is usually the body, so attachments start from index 1
                        If extractedFiles.Length > 1 Then
                            logtext &= logPrefix & $"Verarbeite {extractedFiles.Length - 1} extrahierte Anhänge der E-Mail..." & vbCrLf

                            ' Add a separator page for E-Mail attachments summary
                            Dim summaryPage = targetDocument.Pages.Add()
                            Dim summaryGraphics = summaryPage.Graphics
                            Dim summaryFont As New PdfStandardFont(PdfFontFamily.Helvetica, 12, PdfFontStyle.Bold)
                            Dim listFont As New PdfStandardFont(PdfFontFamily.Helvetica, 9)
                            Dim summaryBrush As PdfBrush = PdfBrushes.Black

                            ' List items are indented a further 15 points and spaced at 1.2 times
                            ' the list font height.
                            Dim margin As Single = 30.0F
                            Dim currentY As Single = margin
                            Dim pageHeight As Single = summaryPage.GetClientSize().Height

                            summaryGraphics.DrawString($"Anhänge der E-Mail: {filename}", summaryFont, summaryBrush, New PointF(margin, currentY))
                            ' The title takes two font heights of space. A continuation page
                            ' starts with its own heading, which takes 1.5 list-font heights
                            ' before the next entry.
                            currentY += summaryFont.Height * 2

                            For k As Integer = 1 To extractedFiles.Length - 1
                                Dim extractedAttachmentFileName = Path.GetFileName(extractedFiles(k))
                                ' Check for page break - allow a bit more space for lists
                                If currentY + listFont.Height > pageHeight - margin Then
                                    Dim newPageForList = targetDocument.Pages.Add()
                                    summaryGraphics = newPageForList.Graphics
                                    pageHeight = newPageForList.GetClientSize().Height
                                    currentY = margin
                                    summaryGraphics.DrawString($"(Fortsetzung Anhänge zu E-Mail: {filename})", listFont, summaryBrush, New PointF(margin, currentY))
                                    currentY += listFont.Height * 1.5F
                                End If
                                summaryGraphics.DrawString("- " & extractedAttachmentFileName, listFont, summaryBrush, New PointF(margin + 15, currentY))
                                currentY += listFont.Height * 1.2F
                            Next
                            logtext &= logPrefix & "Übersichtsseite für E-Mail-Anhänge erstellt." & vbCrLf

                            For k As Integer = 1 To extractedFiles.Length - 1
                                Dim attachmentPath As String = extractedFiles(k)
                                Dim attachmentFileName As String = Path.GetFileName(attachmentPath)
                                ' The extension is taken from the extracted file name. A name
                                ' without a dot goes to the unsupported case and gets an error
                                ' page.
                                Dim attachmentExtension As String = If(attachmentFileName.Contains("."), Path.GetExtension(attachmentFileName).ToLower(), "")
                                Dim attachmentDetailedLogPrefix = logPrefix & $"   - E-Mail Anhang '{attachmentFileName}': "

                                If File.Exists(attachmentPath) Then
                                    ' To process attachments found inside MsgReader, we read them into stream.
                                    Try
                                        Dim attachmentBytes = File.ReadAllBytes(attachmentPath)
                                        Using attachmentFileStream As New MemoryStream(attachmentBytes)
                                            ' Calls this method again with a nested prefix such as
                                            ' '[1/2] mail.eml:    - E-Mail Anhang 'a.pdf': ', so
                                            ' log lines show their parent. False omits the
                                            ' separator page because the summary page already
                                            ' names the files.
                                            ProcessAttachment(targetDocument, attachmentFileStream, attachmentFileName, attachmentExtension, logtext, attachmentDetailedLogPrefix, False)
                                        End Using
                                    Catch ex As Exception
                                        logtext &= attachmentDetailedLogPrefix & "Fehler beim Lesen der extrahierten Anhangsdatei: " & ex.Message & vbCrLf
                                        AddErrorPageToDocument(targetDocument, $"Fehler beim Lesen des extrahierten Anhangs '{attachmentFileName}' in '{filename}':{vbCrLf}{ex.Message}")
                                    End Try
                                Else
                                    logtext &= attachmentDetailedLogPrefix & "Extrahierte Anhangsdatei nicht gefunden." & vbCrLf
                                    AddErrorPageToDocument(targetDocument, $"Extrahierte Anhangsdatei nicht gefunden für '{attachmentFileName}' in '{filename}'.")
                                End If
                            Next
                        Else
                            logtext &= logPrefix & "Keine Anhänge von MsgReader für E-Mail extrahiert." & vbCrLf
                        End If

                        ' Set only when every step above completed without an exception. Failures
                        ' inside the recursive calls do not prevent it, since those calls catch
                        ' their own errors.
                        emailProcessedSuccessfully = True
                    Catch ex As Exception
                        logtext &= logPrefix & "Fehler bei der Verarbeitung von E-Mail (mit MsgReader): " & ex.Message & vbCrLf
                        AddErrorPageToDocument(targetDocument, $"Fehler bei der Verarbeitung von E-Mail '{filename}':{vbCrLf}{ex.Message}")
                    Finally
                        ' The recursive delete removes the saved e-mail, the body and all
                        ' extracted attachments together. A delete failure is logged and the
                        ' folder stays.
                        If tempEmlExtractionFolder IsNot Nothing AndAlso Directory.Exists(tempEmlExtractionFolder) Then
                            Try
                                Directory.Delete(tempEmlExtractionFolder, True)
                                logtext &= logPrefix & "Temp. Ordner gelöscht." & vbCrLf
                            Catch ex As Exception
                                logtext &= logPrefix & "Fehler beim Löschen des Temp. Ordners: " & ex.Message & vbCrLf
                            End Try
                        End If
                    End Try

                    If Not emailProcessedSuccessfully Then
                        Return
                    End If
                ' Also reached for an empty extension. The file is skipped and an error page
                ' stands in for it.
                Case Else
                    logtext &= logPrefix & $"Nicht unterstützter Dateityp: {fileExtension}. Datei/Anhang wird übersprungen." & vbCrLf
                    AddErrorPageToDocument(targetDocument, $"Nicht unterstützter Dateityp für '{filename}': {fileExtension}{vbCrLf}Datei/Anhang wurde übersprungen.")
            End Select
        Catch ex As Exception
            ' Last resort for exceptions not caught inside a branch. The result is the same log
            ' line plus error page as in the branches.
            logtext &= logPrefix & "Allgemeiner Fehler bei der Verarbeitung von Datei/Anhang: " & ex.Message & vbCrLf
            AddErrorPageToDocument(targetDocument, $"Allgemeiner Fehler bei Datei/Anhang '{filename}':{vbCrLf}{ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Draws one line of text at currentY and moves currentY down by the font height plus 2 points.
    ''' The page, graphics and position are ByRef, so a caller can draw a run of lines and carry the
    ''' position across page breaks. With no page yet, one is added and drawing starts at the
    ''' 40-point margin. When the line would cross the bottom margin, a new page is added and begins
    ''' with a '(Header Fortsetzung)' line.
    ''' </summary>
    Private Sub DrawHeaderLine(ByRef currentPage As PdfPage, ByRef graphics As PdfGraphics, ByRef currentY As Single, ByVal text As String, ByVal font As PdfFont, ByVal brush As PdfBrush, ByVal targetDocument As PdfDocument, ByVal logtext As String, ByVal attachmentLogPrefix As String)
        Try
            Dim margin As Single = 40
            Dim pageHeight As Single = 0

            If currentPage Is Nothing Then
                currentPage = targetDocument.Pages.Add()
                graphics = currentPage.Graphics
                pageHeight = currentPage.GetClientSize().Height
                currentY = margin
            Else
                pageHeight = currentPage.GetClientSize().Height
            End If

            If currentY + font.Height > pageHeight - margin Then
                currentPage = targetDocument.Pages.Add()
                graphics = currentPage.Graphics
                pageHeight = currentPage.GetClientSize().Height
                currentY = margin
                graphics.DrawString("(Header Fortsetzung)", font, brush, New PointF(margin, currentY))
                currentY += font.Height + 2
            End If

            graphics.DrawString(text, font, brush, New PointF(margin, currentY))
            currentY += font.Height + 2
        Catch ex As Exception
            logtext &= attachmentLogPrefix & "Fehler beim Zeichnen der Header-Zeile '" & text & "': " & ex.Message & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Shows the copy cursor only for dragged files. Anything else is refused, so DragDrop fires
    ''' only with a file list.
    ''' </summary>
    Private Sub txtUrsprung_DragEnter(sender As Object, e As DragEventArgs) Handles txtUrsprung.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Accepts exactly one dropped file, and only one with a .pdf extension in any letter case;
    ''' other types get a warning and leave the box unchanged. Dropping several files also warns and
    ''' changes nothing.
    ''' </summary>
    Private Sub txtUrsprung_DragDrop(sender As Object, e As DragEventArgs) Handles txtUrsprung.DragDrop
        ' Erhalte die Liste der Dateinamen
        Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())

        ' Stelle sicher, dass wir nur eine Datei bearbeiten
        If files IsNot Nothing AndAlso files.Length = 1 Then
            Dim filename As String = files(0)

            ' Prüfen, ob es sich um eine PDF-Datei handelt
            If Path.GetExtension(filename).ToLower() = ".pdf" Then
                txtUrsprung.Text = filename
            Else
                MessageBox.Show("Bitte ziehen Sie nur eine PDF-Datei auf dieses Feld.", "Ungültiger Dateityp", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        ElseIf files IsNot Nothing AndAlso files.Length > 1 Then
            MessageBox.Show("Bitte ziehen Sie nur eine einzelne Datei auf dieses Feld.", "Zu viele Dateien", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Shows the Lizenz form's default instance without blocking this form.
    ''' </summary>
    Private Sub Label4_Click(sender As Object, e As EventArgs) Handles Label4.Click
        My.Forms.Lizenz.Show()
    End Sub

End Class
