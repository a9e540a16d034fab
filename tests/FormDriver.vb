Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives Form1 as the program joins it: the form is made and shown, its message loop is pumped, and
''' what runs after a dialog is called on it by name.
''' </summary>
Friend Module FormDriver
    Friend Function OpenForm(Optional startupPdfPath As String = Nothing) As Form1
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim form As New Form1(startupPdfPath)
        ' A message box that Load shows is answered, so a failing start fails the test instead of
        ' waiting for a click.
        AnswerDialogs(DialogResult.OK,
            Sub()
                form.Show()
                Pump(Function() form.lblStatus.Text <> "Ready" OrElse startupPdfPath Is Nothing)
            End Sub)
        Return form
    End Function

    Friend Function OpenPdf(path As String) As Form1
        Dim form = OpenForm()
        CallPrivate(form, "LoadWorkingPdf", path, False)
        Return form
    End Function

    Friend Sub Pump(doneWhen As Func(Of Boolean))
        Dim deadline = DateTime.Now.AddSeconds(10)

        Do
            Application.DoEvents()
            Thread.Sleep(10)
        Loop Until doneWhen() OrElse DateTime.Now > deadline
    End Sub

    Friend Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Dim method = target.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).
            Single(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)

        Try
            Return method.Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Selects these thumbnails alone, as a click and Ctrl+clicks do.
    ''' </summary>
    Friend Sub SelectPages(form As Form1, ParamArray indices As Integer())
        form.lstPages.ClearSelected()

        For Each index In indices
            form.lstPages.SetSelected(index, True)
        Next
    End Sub

    Friend Function GetField(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target)
    End Function

    Friend Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(target, value)
    End Sub

    ''' <summary>
    ''' Answers every message box that the action shows with the given result.
    ''' </summary>
    Friend Sub AnswerDialogs(result As DialogResult, action As Action)
        Using timer As New Windows.Forms.Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                        dialog.DialogResult = result
                    Next
                End Sub
            timer.Start()
            action()
        End Using
    End Sub

    ''' <summary>
    ''' The widths, in points, of the pages shown, in their current order.
    ''' </summary>
    Friend Function ShownPageWidths(form As Form1) As Single()
        Dim document = CType(GetField(form, "_pdfDocument"), PdfiumViewer.PdfDocument)
        Dim pages = CType(GetField(form, "_pageModels"), List(Of PdfPageInfo))
        Return pages.Select(Function(page) document.PageSizes(page.SourcePageIndex).Width).ToArray()
    End Function

    Friend Function MakeNotPdf() As String
        Dim textPath = Path.GetTempFileName()
        File.WriteAllText(textPath, "not a pdf")
        Return textPath
    End Function

    ''' <summary>
    ''' Writes a PDF with one page per width, each 400 points high with a green block on it.
    ''' </summary>
    Friend Function MakePdf(ParamArray widths As Integer()) As String
        Dim pdfPath = Path.Combine(Path.GetTempPath(), $"pdfstudio_test_{Guid.NewGuid():N}.pdf")

        Using document As New PdfDocument()
            For Each width In widths
                Dim page = document.AddPage()
                page.Width = PdfSharp.Drawing.XUnit.FromPoint(width)
                page.Height = PdfSharp.Drawing.XUnit.FromPoint(400)

                Using graphics = XGraphics.FromPdfPage(page)
                    graphics.DrawRectangle(XBrushes.Green, 0, 0, width, 200)
                End Using
            Next

            document.Save(pdfPath)
        End Using

        Return pdfPath
    End Function
End Module
