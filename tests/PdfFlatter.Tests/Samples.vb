Imports System.Reflection
Imports System.Text
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

' The window tests share the message boxes and the opener, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests make, run and read.</summary>
Friend Module Samples

    Function NewFolder() As String
        ' A GUID folder under the system temp path, so tests never share files.
        Dim folder = Path.Combine(Path.GetTempPath(), "pdfflatter-tests", Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Writes a one-page PDF with a filled text field for each name ("A.B" is field B under A)
    ''' and a FreeText note, each with an appearance that shows "Wert name" or "Notiz".
    ''' </summary>
    Function FormPdf(fileName As String, ParamArray fieldNames As String()) As String
        ' The form is built by hand from PDFsharp's low-level objects, so field and widget
        ' structure stay fully under the test's control.
        Dim document As New PdfDocument()
        Dim page = document.AddPage()
        Dim annotations As New PdfArray(document)
        page.Elements("/Annots") = annotations
        Dim fields As New PdfArray(document)
        ' One parent per first name part, so "Form.A" and "Form.B" end up as kids of the same
        ' Form.
        Dim parents As New Dictionary(Of String, PdfDictionary)
        ' The first field sits at y 750 and each next one 30 lower. With two fields, they sit at
        ' 750 and 720 and the note at 690.
        Dim y = 750
        For Each name In fieldNames
            Dim widget = Showing(document, annotations, "Wert " & name, y)
            ' The widget annotation also serves as the field dictionary: type text, value "Wert
            ' name".
            widget.Elements("/Subtype") = New PdfName("/Widget")
            widget.Elements("/FT") = New PdfName("/Tx")
            widget.Elements("/V") = New PdfString("Wert " & name)
            ' Only the first and last parts are used. "A.B.C" becomes C under A and reads back as
            ' "A.C".
            Dim parts = name.Split("."c)
            widget.Elements("/T") = New PdfString(parts.Last())
            If parts.Length = 1 Then
                fields.Elements.Add(widget.Reference)
            Else
                If Not parents.ContainsKey(parts(0)) Then
                    Dim parent As New PdfDictionary(document)
                    ' Registered as an indirect object so /Fields and each kid's /Parent can
                    ' reference it.
                    document.Internals.AddObject(parent)
                    parent.Elements("/T") = New PdfString(parts(0))
                    parent.Elements("/Kids") = New PdfArray(document)
                    parents(parts(0)) = parent
                    fields.Elements.Add(parent.Reference)
                End If
                parents(parts(0)).Elements.GetArray("/Kids").Elements.Add(widget.Reference)
                ' A kid links back to its parent, which is how full names like "Form.FormPublishA"
                ' arise.
                widget.Elements("/Parent") = parents(parts(0)).Reference
            End If
            y -= 30
        Next
        ' The note also goes into /Annots but not into /Fields, so it is an annotation without a
        ' form field.
        Dim note = Showing(document, annotations, "Notiz", y)
        note.Elements("/Subtype") = New PdfName("/FreeText")
        Dim form As New PdfDictionary(document)
        form.Elements("/Fields") = fields
        document.Internals.Catalog.Elements("/AcroForm") = form
        document.Save(fileName)
        Return fileName
    End Function

    Private Function Showing(document As PdfDocument, annotations As PdfArray, text As String, y As Integer) As PdfDictionary
        ' Each appearance gets its own Helvetica Type1 font, named /Helv in its resources.
        Dim font As New PdfDictionary(document)
        font.Elements("/Type") = New PdfName("/Font")
        font.Elements("/Subtype") = New PdfName("/Type1")
        font.Elements("/BaseFont") = New PdfName("/Helvetica")
        Dim fonts As New PdfDictionary(document)
        fonts.Elements("/Helv") = font
        Dim resources As New PdfDictionary(document)
        resources.Elements("/Font") = fonts
        Dim appearance As New PdfDictionary(document)
        ' The appearance is a stream referenced from /N, so it must be an indirect object.
        document.Internals.AddObject(appearance)
        appearance.Elements("/Subtype") = New PdfName("/Form")
        appearance.Elements("/BBox") = New PdfRectangle(New XRect(0, 0, 300, 20))
        appearance.Elements("/Resources") = resources
        ' Content stream: begin text, Helv at size 12, move to 2,5 inside the 300 by 20 box, show
        ' the text, end text.
        appearance.CreateStream(Encoding.ASCII.GetBytes("BT /Helv 12 Tf 2 5 Td (" & text & ") Tj ET"))
        Dim normal As New PdfDictionary(document)
        normal.Elements("/N") = appearance.Reference
        Dim annotation As New PdfDictionary(document)
        document.Internals.AddObject(annotation)
        annotation.Elements("/Type") = New PdfName("/Annot")
        ' A 300 by 20 box whose lower left corner is at x 50, y.
        annotation.Elements("/Rect") = New PdfRectangle(New XRect(50, y, 300, 20))
        annotation.Elements("/AP") = normal
        annotations.Elements.Add(annotation.Reference)
        ' The caller sets the subtype, Widget or FreeText, on the returned annotation.
        Return annotation
    End Function

    ''' <summary>Writes a PDF portfolio with the files embedded, behind a cover page.</summary>
    Function PortfolioPdf(fileName As String, ParamArray files As (Name As String, Data As Byte())()) As String
        Dim document As New PdfDocument()
        ' A single blank page serves as the portfolio's cover.
        document.AddPage()
        Dim names As New PdfArray(document)
        For Each embedded In files
            Dim stream As New PdfDictionary(document)
            document.Internals.AddObject(stream)
            stream.Elements("/Type") = New PdfName("/EmbeddedFile")
            stream.CreateStream(embedded.Data)
            Dim streams As New PdfDictionary(document)
            streams.Elements("/F") = stream.Reference
            Dim fileSpec As New PdfDictionary(document)
            fileSpec.Elements("/Type") = New PdfName("/Filespec")
            fileSpec.Elements("/F") = New PdfString(embedded.Name)
            fileSpec.Elements("/EF") = streams
            ' A name tree's /Names array alternates key and value: the file name, then its file
            ' specification.
            names.Elements.Add(New PdfString(embedded.Name))
            names.Elements.Add(fileSpec)
        Next
        Dim tree As New PdfDictionary(document)
        tree.Elements("/Names") = names
        Dim catalogNames As New PdfDictionary(document)
        catalogNames.Elements("/EmbeddedFiles") = tree
        document.Internals.Catalog.Elements("/Names") = catalogNames
        ' An empty /Collection dictionary in the catalog marks the document as a portfolio.
        document.Internals.Catalog.Elements("/Collection") = New PdfDictionary(document)
        document.Save(fileName)
        Return fileName
    End Function

    ''' <summary>Writes the text into a file of the given name and has LibreOffice convert it.</summary>
    Function Converted(folder As String, name As String, content As String, format As String) As String
        Dim source = Path.Combine(folder, name)
        File.WriteAllText(source, content)
        ' A separate LibreOffice user profile inside the test folder, passed as a file URI, so the
        ' conversion does not use the user's own profile.
        Dim profile = New Uri(Path.Combine(folder, "profile")).AbsoluteUri
        ' The call waits until LibreOffice exits. The output lands in the same folder, named like
        ' the source with the new extension.
        Process.Start(New ProcessStartInfo("soffice", $"--headless --norestore ""-env:UserInstallation={profile}"" --convert-to {format} --outdir ""{folder}"" ""{source}""") With {.UseShellExecute = False}).WaitForExit()
        Return Path.ChangeExtension(source, format)
    End Function

    ''' <summary>Runs pdfflatter_2 on the command line and returns the text of the PDF it wrote.</summary>
    Function Converting(source As String) As String
        ' The extension is appended rather than replaced: "tabelle.csv" gives "tabelle.csv.pdf",
        ' so a PDF source is never overwritten.
        Dim target = source & ".pdf"
        Assert.Equal(0, Run("pdfflatter_2.exe", source, target))
        Return PdfText(target)
    End Function

    ''' <summary>The full names of the fields that are still fillable.</summary>
    Function FieldNames(fileName As String) As List(Of String)
        Dim names As New List(Of String)
        ' Import mode opens the file only to read its objects.
        Using document = PdfReader.Open(fileName, PdfDocumentOpenMode.Import)
            ' Without an AcroForm or /Fields, the result is an empty list.
            Dim fields = document.Internals.Catalog.Elements.GetDictionary("/AcroForm")?.Elements.GetArray("/Fields")
            If fields IsNot Nothing Then AddNames(fields, "", names)
        End Using
        Return names
    End Function

    ''' <summary>
    ''' Walks the field tree depth-first. Only fields without /Kids are listed, under their full
    ''' dotted name: parent Form with kid FormPublishA gives "Form.FormPublishA".
    ''' </summary>
    Private Sub AddNames(fields As PdfArray, parent As String, names As List(Of String))
        For index As Integer = 0 To fields.Elements.Count - 1
            Dim field = fields.Elements.GetDictionary(index)
            Dim name = parent & field.Elements.GetString("/T")
            Dim kids = field.Elements.GetArray("/Kids")
            If kids Is Nothing Then names.Add(name) Else AddNames(kids, name & ".", names)
        Next
    End Sub

    ''' <summary>How many annotations the pages hold.</summary>
    Function AnnotationCount(fileName As String) As Integer
        Using document = PdfReader.Open(fileName, PdfDocumentOpenMode.Import)
            ' Pages without /Annots count as 0.
            Return document.Pages.Cast(Of PdfPage)().Sum(Function(p) If(p.Elements.GetArray("/Annots")?.Elements.Count, 0))
        End Using
    End Function

    Function PageCount(fileName As String) As Integer
        Using document = PdfReader.Open(fileName, PdfDocumentOpenMode.Import)
            Return document.PageCount
        End Using
    End Function

    ''' <summary>The text of the pages, as pdftotext reads it, pages parted by form feeds.</summary>
    Function PdfText(fileName As String) As String
        ' "-" as the output file makes pdftotext print to standard output.
        Return Output("pdftotext", """" & fileName & """ -")
    End Function

    ''' <summary>What a program prints.</summary>
    Function Output(program As String, arguments As String) As String
        Using running = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Reads until the program closes its output; the exit code is not looked at.
            Return running.StandardOutput.ReadToEnd()
        End Using
    End Function

    ''' <summary>Runs a program of the test's folder under Mono and returns its exit code.</summary>
    Function Run(program As String, ParamArray arguments As String()) As Integer
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program)
        ' Each argument, and the executable path, is wrapped in double quotes, so paths with
        ' spaces stay one argument.
        Dim line = String.Join(" ", {exe}.Concat(arguments).Select(Function(a) """" & a & """"))
        Using running = Process.Start(New ProcessStartInfo("mono", line) With {.UseShellExecute = False})
            ' Waits at most 300000 ms, five minutes. A hung program is killed and the test fails
            ' with a timeout.
            If Not running.WaitForExit(300000) Then
                running.Kill()
                Throw New TimeoutException(program & " did not exit.")
            End If
            Return running.ExitCode
        End Using
    End Function

    ''' <summary>Calls a control's protected On... method as the user's action would.</summary>
    Sub Raise(control As Control, method As String, args As EventArgs)
        ' The method is looked up by the exact runtime type of args, so a DragEventArgs finds
        ' OnDragDrop(DragEventArgs). It is invoked synchronously.
        control.GetType().GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, {args.GetType()}, Nothing).Invoke(control, {args})
    End Sub

    ''' <summary>Does the action, closes each message box and file dialog that it shows and returns the messages.</summary>
    Function Messages(action As Action) As List(Of String)
        Dim texts As New List(Of String)
        ' A Windows Forms timer ticks on the UI thread's message loop, which keeps running while a
        ' modal box or dialog is open. Every 300 ms a tick can close what the action opened.
        Using closer As New Timer() With {.Interval = 300}
            AddHandler closer.Tick, Sub()
                                        ' Boxes are recognised by type name, and their text is
                                        ' read from a private field by reflection. ToList copies
                                        ' the matches first, because closing a form changes
                                        ' OpenForms.
                                        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" OrElse f.GetType().Name = "DialogForm").ToList()
                                            If box.GetType().Name = "MessageBoxForm" Then texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box)))
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            ' The action blocks until every modal box it opened has been closed. The timer is then
            ' disposed on leaving the Using block.
            action()
        End Using
        Return texts
    End Function

    Function Click(control As Control) As List(Of String)
        Return Messages(Sub() Raise(control, "OnClick", EventArgs.Empty))
    End Function

    ''' <summary>
    ''' Clicks the window's Info link, with a recording xdg-open first on PATH, and returns the
    ''' address that the recorder received.
    ''' </summary>
    Function ClickInfoLink(window As Form) As String
        Dim folder = NewFolder()
        Dim recorder = Path.Combine(folder, "xdg-open")
        Dim record = Path.Combine(folder, "opened.txt")
        ' The script writes its first argument to a ".part" file and then renames it, so the
        ' record appears only when complete and the wait loop never reads half of it.
        File.WriteAllText(recorder, "#!/bin/sh" & vbLf & "printf '%s' ""$1"" > """ & record & ".part"" && mv """ & record & ".part"" """ & record & """" & vbLf)
        Process.Start("chmod", "+x """ & recorder & """").WaitForExit()
        ' The folder is put first on PATH so this script is found before any other xdg-open. PATH
        ' stays changed for the rest of the test process.
        Environment.SetEnvironmentVariable("PATH", folder & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim link = DirectCast(window.Controls("LinkLabel1"), LinkLabel)
        Raise(link, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(link.Links(0)))
        Dim waited = Stopwatch.StartNew()
        ' The opener may run detached, so this polls every 100 ms for up to 20 seconds.
        While Not File.Exists(record) AndAlso waited.Elapsed.TotalSeconds < 20
            Threading.Thread.Sleep(100)
        End While
        ' Returns Nothing when nothing was recorded, which makes the caller's equality check fail.
        Return If(File.Exists(record), File.ReadAllText(record), Nothing)
    End Function

End Module
