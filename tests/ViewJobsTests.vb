' Checks the jobs of Form1 that show or output the document rather than edit it, by calling its
' private handlers by name and measuring what they produce. Pages come from MakePdf, so each is
' 400 points high with a green top half. Most checks look for that green, or the white below it,
' at a pixel computed from the page size. Sizes are traced from points to pixels through the
' export box, the printer margin box, or 96 pixels per 72 points in the preview.
Imports System.Drawing.Printing
Imports System.IO

Public Class ViewJobsTests
    <Fact>
    Public Sub ExportImages_SavesPagesInTheChosenFormat_AndRefusesAnUnknownOne()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName

        Using form = OpenPdf(MakePdf(300, 600))
            Dim pages = CType(GetField(form, "_pageModels"), List(Of PdfPageInfo))

            For Each formatName In {"PNG", "TIFF"}
                ' GetImageExtension maps the format name to the extension, and the listing below
                ' shows PNG gives png and TIFF gives tiff.
                Dim outputPath = Path.Combine(folder, $"page.{CallPrivate(form, "GetImageExtension", formatName)}")
                ' Page 2 is 600 x 400 points. The saved 1800 x 1200 keeps its 3:2 shape within the
                ' 1800 x 2400 box, scaled by 1800 / 600 = 3 rather than 2400 / 400 = 6.
                Using bitmap = CType(CallPrivate(form, "RenderPageBitmap", pages(1), 1800, 2400), Bitmap)
                    CallPrivate(form, "SaveBitmap", bitmap, outputPath, formatName)
                End Using

                Using saved = New Bitmap(outputPath)
                    Assert.Equal(New Size(1800, 1200), saved.Size)
                    Assert.Equal(Color.FromArgb(0, 128, 0).ToArgb(), saved.GetPixel(10, 10).ToArgb())
                End Using
            Next

            Assert.Equal({"page.png", "page.tiff"}, Directory.GetFiles(folder).Select(Function(file) Path.GetFileName(file)).OrderBy(Function(name) name))
            ' An unknown name throws. In the running program, Program.Main's ThreadException
            ' dialog shows such an exception.
            Assert.Throws(Of InvalidOperationException)(Sub() CallPrivate(form, "GetImageExtension", "GIF"))
        End Using
    End Sub

    <Fact>
    Public Sub Print_DrawsTheChosenPagesFittedToTheMargins()
        Using form = OpenPdf(MakePdf(300, 400, 500))
            Dim settings As New PrinterSettings With {.PrintRange = PrintRange.SomePages, .FromPage = 2, .ToPage = 9}
            ' The page list and cursor that PrintDocument_PrintPage reads are set directly. Pages
            ' 2 to 9 of a 3-page document yield only the two sheets checked below.
            SetField(form, "_printPageIndexes", CallPrivate(form, "ResolvePagesToPrint", settings))
            SetField(form, "_printPageCursor", 0)
            Dim printed As New List(Of Boolean)()

            For Each pageNumber In {2, 3}
                Using sheet As New Bitmap(850, 1100), canvas = Graphics.FromImage(sheet)
                    ' The margin box is 650 x 900 at (100, 100) on an 850 x 1100 sheet.
                    Dim args As New PrintPageEventArgs(canvas, New Rectangle(100, 100, 650, 900), New Rectangle(0, 0, 850, 1100), New PageSettings())
                    CallPrivate(form, "PrintDocument_PrintPage", form, args)
                    printed.Add(args.HasMorePages)

                    ' The page is fitted to the 650-wide margins and centred: 650 x 520 for a 500 x 400 page.
                    Dim pageHeight = If(pageNumber = 2, 650, 520)
                    ' Page 2 is 400 x 400, scaled by 650 / 400 to 650 x 650, so its top is 100 +
                    ' 250 \ 2 = 225. Page 3 is 500 x 400, scaled by 1.3 to 650 x 520, so its top
                    ' is 100 + 380 \ 2 = 290.
                    Dim top = 100 + (900 - pageHeight) \ 2
                    Assert.Equal(Color.FromArgb(0, 128, 0).ToArgb(), sheet.GetPixel(110, top + 10).ToArgb())
                    ' Ten pixels above the page's bottom lies the lower half that MakePdf leaves
                    ' unpainted.
                    Assert.Equal(Color.White.ToArgb(), sheet.GetPixel(110, top + pageHeight - 10).ToArgb())
                End Using
            Next

            ' HasMorePages is True after the first of the two pages and False after the last.
            Assert.Equal({True, False}, printed)

            settings.PrintRange = PrintRange.AllPages
            Assert.Equal({0, 1, 2}, CType(CallPrivate(form, "ResolvePagesToPrint", settings), List(Of Integer)))
        End Using
    End Sub

    <Fact>
    Public Sub FullScreen_F11EntersAndEscapeRestoresTheWindow()
        Using form = OpenPdf(MakePdf(300))
            Dim bounds = form.Bounds

            ' F11 removes the border and collapses the thumbnail panel.
            CallPrivate(form, "OnKeyDown", New KeyEventArgs(Keys.F11))
            Assert.Equal(FormBorderStyle.None, form.FormBorderStyle)
            Assert.True(form.splitMain.Panel1Collapsed)
            Assert.Equal("Exit Full", form.btnFullScreen.Text)

            CallPrivate(form, "OnKeyDown", New KeyEventArgs(Keys.Escape))
            Assert.Equal(FormBorderStyle.Sizable, form.FormBorderStyle)
            Assert.False(form.splitMain.Panel1Collapsed)
            Assert.Equal("Full Screen", form.btnFullScreen.Text)
            ' Escape must restore the exact bounds from before full screen.
            Assert.Equal(bounds, form.Bounds)

            form.btnFullScreen.PerformClick()
            Assert.Equal("Exit Full", form.btnFullScreen.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SetDefaultApp_WithoutWindowsSettingsLogsAndShowsTheError()
        Using form = OpenForm()
            ' The OK answer closes the error box. The log file is then expected in the logs folder
            ' under the program's start-up path, naming the handler that failed.
            AnswerDialogs(DialogResult.OK, Sub() form.btnSetDefaultApp.PerformClick())

            Dim logPath = CStr(GetField(form, "_lastErrorLogPath"))
            Assert.Equal(Path.Combine(Application.StartupPath, "logs"), Path.GetDirectoryName(logPath))
            Assert.Contains("btnSetDefaultApp_Click", File.ReadAllText(logPath))
        End Using
    End Sub

    <Fact>
    Public Sub Navigate_ButtonsPageBoxAndThumbnailClickMoveThePreview()
        Using form = OpenPdf(MakePdf(300, 400, 500))
            Dim pressEnter = Sub(text As String)
                                 form.txtCurrentPage.Text = text
                                 CallPrivate(form.txtCurrentPage, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                             End Sub

            form.btnNextPage.PerformClick()
            Assert.Equal("2", form.txtCurrentPage.Text)
            ' A page past the end is clamped to the last one, which disables Next.
            pressEnter("999")
            Assert.Equal("3", form.txtCurrentPage.Text)
            Assert.False(form.btnNextPage.Enabled)
            ' Text that is not a number leaves the current page as it was.
            pressEnter("abc")
            Assert.Equal("3", form.txtCurrentPage.Text)
            form.btnPrevPage.PerformClick()
            Assert.Equal("2", form.txtCurrentPage.Text)

            ' Selecting a thumbnail moves the preview to that page and disables Previous on the
            ' first.
            SelectPages(form, 0)
            Assert.Equal("1", form.txtCurrentPage.Text)
            Assert.False(form.btnPrevPage.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Zoom_CustomZoomRendersAtThePercentClampedTo25To400()
        Using form = OpenPdf(MakePdf(360))
            Dim fitWidth = form.picPreview.Image.Width
            ' In fit-width mode the preview is the host's client width less 48 pixels, never below
            ' 120.
            Assert.Equal(Math.Max(120, form.panelPreviewHost.ClientSize.Width - 48), fitWidth)

            form.cboViewMode.SelectedIndex = 1
            ' Custom zoom at 200% on a 360-point page gives 360 x 2 x 96 / 72 = 960 pixels.
            form.cboZoom.SelectedItem = "200"
            Assert.Equal(960, form.picPreview.Image.Width)

            form.cboZoom.Text = "1000"
            ' Switching the view mode away and back applies the typed 1000, clamped to 400%: 360 x
            ' 4 x 96 / 72 = 1920.
            form.cboViewMode.SelectedIndex = 0
            form.cboViewMode.SelectedIndex = 1
            Assert.Equal(1920, form.picPreview.Image.Width)
        End Using
    End Sub

    <Fact>
    Public Sub Viewer_ServesTheBuiltViewerAndThePagesAsEdited()
        Using form = OpenPdf(MakePdf(300, 400, 500))
            Dim root = Path.Combine(AppContext.BaseDirectory, "PdfJsViewer")
            Dim resolve = Function(uri As String) CStr(CallPrivate(form, "ResolveViewerRequestPath", uri))

            ' The shell URI resolves to web/viewer.html in the PdfJsViewer folder beside the test
            ' binaries, and that page holds the PdfStudioHost hook.
            Dim shell = resolve(CStr(CallPrivate(form, "GetViewerShellUri")))
            Assert.Equal(Path.Combine(root, "web", "viewer.html"), shell)
            Assert.Contains("window.PdfStudioHost", File.ReadAllText(shell))
            Assert.True(File.Exists(resolve("https://pdfstudio.invalid/build/pdf.min.mjs")))

            SelectPages(form, 2)
            form.btnMoveUp.PerformClick()
            ' After page 3 moves up, the served document is in the edited order 300, 500, 400
            ' rather than the order of the file on disk.
            Using preview = PdfiumViewer.PdfDocument.Load(resolve("https://pdfstudio.invalid/document.pdf?v=2"))
                Assert.Equal({300.0F, 500.0F, 400.0F}, preview.PageSizes.Select(Function(size) size.Width))
            End Using

            ' Mono's Uri folds dot segments, escaped or not, before the check, so no request leaves the folder.
            Dim outside = resolve("https://pdfstudio.invalid/%2E%2E/%2E%2E/etc/passwd")
            ' Either the request is refused or the path it resolves to still lies inside the
            ' viewer folder.
            Assert.True(outside Is Nothing OrElse outside.StartsWith(root))
        End Using
    End Sub

    <Fact>
    Public Sub Icons_EveryToolbarButtonGetsItsIcon()
        Using form = OpenForm()
            Dim buttons = form.toolStripMain.Items.OfType(Of ToolStripButton)().ToList()
            ' Sixteen toolbar buttons are expected, each with a 20 x 20 icon.
            Assert.Equal(16, buttons.Count)

            For Each button In buttons
                Assert.Equal(New Size(20, 20), button.Image.Size)
                Dim pixels = From x In Enumerable.Range(0, 20) From y In Enumerable.Range(0, 20) Select CType(button.Image, Bitmap).GetPixel(x, y)
                ' An icon passes only if some fully opaque pixel is exactly (31, 41, 55), so a
                ' blank icon fails.
                Assert.Contains(Color.FromArgb(31, 41, 55).ToArgb(), pixels.Where(Function(pixel) pixel.A = 255).Select(Function(pixel) pixel.ToArgb()))
            Next
        End Using
    End Sub
End Class
