' Drives the editing jobs of Form1 the way a user would: it clicks buttons, presses keys, and
' calls by name the private steps that follow a file dialog. Every PDF comes from MakePdf, so each
' page is 400 points high and is told apart by its width, and ShownPageWidths reveals the page
' order the form holds. Message boxes are answered through AnswerDialogs, so a confirmation can be
' accepted or refused. Two exception types share the name PdfException. The PDFium one comes from
' the form's viewer load, and iText's comes from PdfProcessor reading through PDFsharp.
Imports System.Drawing.Imaging
Imports System.IO
Imports PdfSharp.Pdf.IO

Public Class DocumentJobsTests
    <Fact>
    Public Sub Start_OpensTheFileGivenOnTheCommandLine()
        ' The path is passed the way Program.Main passes the first command-line argument. OpenForm
        ' pumps messages until the status leaves "Ready", so these asserts run after the start-up
        ' load.
        Dim pdf = MakePdf(300, 400, 500)

        Using form = OpenForm(pdf)
            Assert.Equal({"Page 1", "Page 2", "Page 3"}, form.lstPages.Items.Cast(Of String)())
            Assert.Equal($"Opened {Path.GetFileName(pdf)} with 3 page(s).", form.lblStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Open_ShowsAThumbnailPerPageAndTheFirstPageInThePreview()
        Dim pdf = MakePdf(300, 400, 500)

        Using form = OpenPdf(pdf)
            Assert.Equal({"Page 1", "Page 2", "Page 3"}, form.lstPages.Items.Cast(Of String)())
            Assert.Equal(3, CType(GetField(form, "_thumbnailBitmaps"), List(Of Bitmap)).Count)
            Assert.True(form.picPreview.Visible)
            ' MakePdf paints the top 200 points of each page with XBrushes.Green, which is (0,
            ' 128, 0), so a pixel near the preview's top-left corner must be that colour.
            Assert.Equal(Color.FromArgb(0, 128, 0).ToArgb(), CType(form.picPreview.Image, Bitmap).GetPixel(10, 10).ToArgb())
            Assert.Equal($"Opened {Path.GetFileName(pdf)} with 3 page(s).", form.lblStatus.Text)
            Assert.Equal("1", form.txtCurrentPage.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Open_AFileThatIsNoPdfRaisesPdfiumViewerPdfException_AndKeepsTheOpenDocument()
        Dim notPdf = MakeNotPdf()

        Using form = OpenPdf(MakePdf(300, 400))
            ' The stub's Load turns PDFium error 3 into "the file is not a PDF or is corrupted.",
            ' hence the "not a PDF" check. The widths that follow show the old two pages survive
            ' the failed load.
            Dim ex = Assert.Throws(Of PdfiumViewer.PdfException)(Sub() CallPrivate(form, "LoadWorkingPdf", notPdf, False))
            Assert.Contains("not a PDF", ex.Message)
            Assert.Equal({300.0F, 400.0F}, ShownPageWidths(form))
            Assert.Equal(2, form.lstPages.Items.Count)
        End Using
    End Sub

    ''' <summary>
    ''' What btnAddPdf_Click runs once its file dialog and range box are answered.
    ''' </summary>
    Private Shared Sub Merge(form As Form1, filePath As String, range As String)
        ' Page numbers are checked against the page count of the file being added. When a document
        ' is loaded, its current edits are first written to a temporary PDF, so the base of the
        ' merge carries the edited order and rotation. Otherwise the base is Nothing and only the
        ' added pages are written.
        Dim pages = CType(CallPrivate(form, "ParsePageRangeOrThrow", range, PdfProcessor.LoadPageInfos(filePath).Count), List(Of Integer))
        Dim basePdfPath = If(CBool(CallPrivate(form, "HasDocumentLoaded")), CStr(CallPrivate(form, "MaterializeCurrentStateToTemp")), Nothing)
        Dim mergedOutputPath = CStr(CallPrivate(form, "CreateTempPdfPath"))
        PdfProcessor.MergePdfFiles(basePdfPath, {New PdfAppendRequest(filePath, pages)}, mergedOutputPath)
        CallPrivate(form, "LoadWorkingPdf", mergedOutputPath, True)
    End Sub

    <Fact>
    Public Sub Merge_AppendsTheChosenPagesAfterTheEditedDocument()
        Using form = OpenPdf(MakePdf(300, 350, 500))
            ' The pages are 300, 350 and 500 points wide. The turn lands on the first page, which
            ' is the one selected after opening, so the 300 x 400 page comes back 400 wide.
            form.btnRotate90.PerformClick()
            ' From five pages 110 to 150 wide, "5,1-2" takes pages 5, 1 and 2 in that order,
            ' widths 150, 110 and 120, after the three edited pages.
            Merge(form, MakePdf(110, 120, 130, 140, 150), "5,1-2")

            Assert.Equal({400.0F, 350.0F, 500.0F, 150.0F, 110.0F, 120.0F}, ShownPageWidths(form))
        End Using
    End Sub

    <Fact>
    Public Sub Merge_AnUnreadablePdfRaisesITextPdfException()
        Dim notPdf = MakeNotPdf()

        ' Both calls open through OpenForImport, which wraps any PDFsharp read failure in iText's
        ' PdfException, not the viewer's PDFium one.
        Assert.Throws(Of iText.Kernel.Exceptions.PdfException)(Sub() PdfProcessor.LoadPageInfos(notPdf))
        Assert.Throws(Of iText.Kernel.Exceptions.PdfException)(Sub() PdfProcessor.MergePdfFiles(Nothing, {New PdfAppendRequest(notPdf, New List(Of Integer)())}, Path.GetTempFileName()))
    End Sub

    <Fact>
    Public Sub Merge_PageRangeRules()
        Using form = OpenForm()
            ' Every range below is parsed against a document of 5 pages.
            Dim parse = Function(range As String) CType(CallPrivate(form, "ParsePageRangeOrThrow", range, 5), List(Of Integer))

            ' A blank range gives an empty list, which AppendPages reads as every page.
            Assert.Empty(parse("  "))
            ' Ranges expand in place and a page already taken is not repeated: 5, then 1, 2, 3,
            ' and the trailing 2 is dropped.
            Assert.Equal({5, 1, 2, 3}, parse("5,1-3,2"))
            ' A reversed range is read upward.
            Assert.Equal({1, 2, 3}, parse("3-1"))
            ' An empty item between commas is skipped.
            Assert.Equal({1, 3}, parse("1,,3"))

            ' Each of these throws InvalidOperationException. 7 and the end of 2-9 lie past page
            ' 5, 0 lies below page 1, and the rest are not a number or a single range.
            For Each badRange In {"7", "0", "x", "-2", "1-2-3", "2-9"}
                Assert.Throws(Of InvalidOperationException)(Function() parse(badRange))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ImagesToPdf_MakesOnePagePerImageAndTiffFrame()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Dim imagePaths As New List(Of String)()

        For Each fileFormat In {ImageFormat.Jpeg, ImageFormat.Png, ImageFormat.Bmp}
            ' Each bitmap is 192 x 96 pixels and marked 96 DPI. ImageFormat's name gives the files
            ' image.Jpeg, image.Png and image.Bmp, none of which LoadImages treats as TIFF.
            Using bitmap As New Bitmap(192, 96)
                bitmap.SetResolution(96, 96)
                imagePaths.Add(Path.Combine(folder, $"image.{fileFormat}"))
                bitmap.Save(imagePaths.Last(), fileFormat)
            End Using
        Next

        ' A 120 x 96 black-and-white PNG, which PDFsharp refuses, and a 48 x 96 TIFF of two frames;
        ' neither gives a resolution.
        imagePaths.Add(Path.Combine(AppContext.BaseDirectory, "data", "monochrome.png"))
        imagePaths.Add(Path.Combine(AppContext.BaseDirectory, "data", "frames.tiff"))

        Using form = OpenForm()
            Dim outputPath = CStr(CallPrivate(form, "CreateTempPdfPath"))
            PdfProcessor.CreatePdfFromImages(imagePaths, outputPath)
            CallPrivate(form, "LoadWorkingPdf", outputPath, True)

            ' PDFsharp takes the JPEG and PNG files, which give no resolution, at 72 DPI and the BMP at
            ' its 96; the files that System.Drawing reads are taken at 96 DPI.
            Assert.Equal({192.0, 192.0, 144.0, 90.0, 36.0, 36.0}, ShownPageWidths(form).Select(Function(width) Math.Round(width)))
        End Using
    End Sub

    <Fact>
    Public Sub SaveCopy_WritesTheEditedPagesAndLeavesTheWorkingFileAlone()
        Dim pdf = MakePdf(300, 400, 500)
        ' Page 2 gets its own /Rotate of 90 in the file, so the saved copy must add the user's
        ' turn on top of it. The page is 400 x 400, so its width reads 400 however it is turned.
        Using document = PdfReader.Open(pdf, PdfDocumentOpenMode.Modify)
            document.Pages(1).Rotate = 90
            document.Save(pdf)
        End Using
        ' The bytes are kept to prove afterward that the working file was never written.
        Dim original = File.ReadAllBytes(pdf)
        Dim copyPath = Path.GetTempFileName()

        Using form = OpenPdf(pdf)
            ' Turning page 2 by 90, moving page 3 above it and deleting page 1 leaves page 3 then
            ' page 2. The copy must therefore hold widths 500 and 400, with rotations 0 and 90 +
            ' 90 = 180.
            SelectPages(form, 1)
            form.btnRotate90.PerformClick()
            SelectPages(form, 2)
            form.btnMoveUp.PerformClick()
            SelectPages(form, 0)
            AnswerDialogs(DialogResult.Yes, Sub() form.btnDeletePages.PerformClick())
            PdfProcessor.SavePagesAsNewPdf(CStr(GetField(form, "_currentWorkingPdfPath")), CType(GetField(form, "_pageModels"), List(Of PdfPageInfo)), copyPath)
        End Using

        Using copy = PdfReader.Open(copyPath, PdfDocumentOpenMode.Import)
            Assert.Equal({500.0, 400.0}, copy.Pages.Cast(Of PdfSharp.Pdf.PdfPage)().Select(Function(page) page.Width.Point))
            Assert.Equal({0, 180}, copy.Pages.Cast(Of PdfSharp.Pdf.PdfPage)().Select(Function(page) page.Rotate))
        End Using
        Assert.Equal(original, File.ReadAllBytes(pdf))
    End Sub

    <Fact>
    Public Sub Delete_AsksThenRemovesTheSelectedPages_AndEveryPageClearsTheDocument()
        Using form = OpenPdf(MakePdf(300, 400, 500))
            form.lstPages.SetSelected(1, True)
            ' Page 1 is already selected after opening, so page 2 joins it. Answering No leaves
            ' all three pages, and answering Yes removes both.
            AnswerDialogs(DialogResult.No, Sub() CallPrivate(form.lstPages, "OnKeyDown", New KeyEventArgs(Keys.Delete)))
            Assert.Equal({300.0F, 400.0F, 500.0F}, ShownPageWidths(form))

            AnswerDialogs(DialogResult.Yes, Sub() CallPrivate(form.lstPages, "OnKeyDown", New KeyEventArgs(Keys.Delete)))
            Assert.Equal({500.0F}, ShownPageWidths(form))
            Assert.Equal("Deleted 2 page(s).", form.lblStatus.Text)

            ' Deleting the last page clears the document: the list empties, the PDFium document is
            ' dropped and saving is disabled.
            AnswerDialogs(DialogResult.Yes, Sub() form.btnDeletePages.PerformClick())
            Assert.Empty(form.lstPages.Items)
            Assert.Null(GetField(form, "_pdfDocument"))
            Assert.False(form.btnSaveAsPdf.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Move_SkipsPagesAtTheEdgeOrBesideASelectedPageThatStays_AndMovesAdjacentPagesTogether()
        Using form = OpenPdf(MakePdf(100, 200, 300, 400, 500, 600))
            ' Widths 300 and 600 each swap with the page above, and the selection follows them to
            ' 1 and 4.
            SelectPages(form, 2, 5)
            form.btnMoveUp.PerformClick()
            Assert.Equal({100.0F, 300.0F, 200.0F, 400.0F, 600.0F, 500.0F}, ShownPageWidths(form))
            Assert.Equal({1, 4}, form.lstPages.SelectedIndices.Cast(Of Integer)())

            SelectPages(form, 0, 3)
            ' Index 0 is at the top edge and stays, while 400 at index 3 still swaps with 200
            ' above it.
            form.btnMoveUp.PerformClick()
            Assert.Equal({100.0F, 300.0F, 400.0F, 200.0F, 600.0F, 500.0F}, ShownPageWidths(form))
            Assert.Equal({0, 2}, form.lstPages.SelectedIndices.Cast(Of Integer)())

            SelectPages(form, 4, 5)
            ' Index 5 is at the bottom edge and stays, and index 4 sits beside that staying page,
            ' so nothing moves.
            form.btnMoveDown.PerformClick()
            Assert.Equal({100.0F, 300.0F, 400.0F, 200.0F, 600.0F, 500.0F}, ShownPageWidths(form))

            SelectPages(form, 2, 3)
            ' The adjacent pages 400 and 200 move up as one block. The 300 drops below both, and
            ' the selection becomes 1 and 2.
            form.btnMoveUp.PerformClick()
            Assert.Equal({100.0F, 400.0F, 200.0F, 300.0F, 600.0F, 500.0F}, ShownPageWidths(form))
            Assert.Equal({1, 2}, form.lstPages.SelectedIndices.Cast(Of Integer)())

            ' Moving the same block down puts 300 back above it.
            form.btnMoveDown.PerformClick()
            Assert.Equal({100.0F, 300.0F, 400.0F, 200.0F, 600.0F, 500.0F}, ShownPageWidths(form))
            Assert.Equal({2, 3}, form.lstPages.SelectedIndices.Cast(Of Integer)())
        End Using
    End Sub

    <Fact>
    Public Sub Rotate_TurnsTheThumbnailAndLabelsTheAngle()
        Using form = OpenPdf(MakePdf(300, 600))
            SelectPages(form, 1)
            ' Page 2 is 600 x 400. Turned 90 degrees, its thumbnail is 400 wide by 600 high, hence
            ' taller than wide.
            form.btnRotate90.PerformClick()
            Assert.Equal({"Page 1", "Page 2 (90°)"}, form.lstPages.Items.Cast(Of String)())
            Dim thumbnail = CType(GetField(form, "_thumbnailBitmaps"), List(Of Bitmap))(1)
            Assert.True(thumbnail.Height > thumbnail.Width)

            form.btnRotate180.PerformClick()
            ' The added turns sum to 90 + 180 + 270 = 540, which normalizes to 180.
            form.btnRotate270.PerformClick()
            Assert.Equal({"Page 1", "Page 2 (180°)"}, form.lstPages.Items.Cast(Of String)())
            Assert.Equal(270, PdfPageInfo.NormalizeRotation(-90))
        End Using
    End Sub

    <Fact>
    Public Sub Drag_PutsTheDraggedPageJustBeforeTheTarget()
        Using form = OpenPdf(MakePdf(800, 810, 820, 830, 840))
            Dim source = form.lstPages.GetItemRectangle(0)
            CallPrivate(form.lstPages, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, source.X + 5, source.Y + 5, 0))
            ' DragEventArgs carries screen coordinates, so the point on the third item is
            ' converted with PointToScreen. The dragged item is the one under the earlier
            ' mouse-down.
            Dim target = form.lstPages.PointToScreen(form.lstPages.GetItemRectangle(2).Location + New Size(5, 5))
            CallPrivate(form.lstPages, "OnDragDrop", New DragEventArgs(New DataObject(0), 0, target.X, target.Y, DragDropEffects.Move, DragDropEffects.Move))

            ' Page 1 lands just before page 3, at index 1, so 810 comes first.
            Assert.Equal({810.0F, 800.0F, 820.0F, 830.0F, 840.0F}, ShownPageWidths(form))
            Assert.Equal(1, form.lstPages.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub Close_DeletesTheTemporaryPdfsButNotTheUsersFile()
        Dim pdf = MakePdf(300, 400)
        ' The form is not in a Using block, because the test closes it itself before checking the
        ' files.
        Dim form = OpenPdf(pdf)
        Merge(form, MakePdf(500), "")
        Dim tempFiles = CType(GetField(form, "_tempFiles"), List(Of String)).ToList()
        ' Merge makes two temporary files: the edit state written by MaterializeCurrentStateToTemp
        ' and the merged output path from CreateTempPdfPath.
        Assert.Equal(2, tempFiles.Count)
        Assert.All(tempFiles, Sub(tempFile) Assert.True(File.Exists(tempFile)))

        form.Close()

        Assert.All(tempFiles, Sub(tempFile) Assert.False(File.Exists(tempFile)))
        ' The user's file was only read, so closing the form must leave it in place.
        Assert.True(File.Exists(pdf))
    End Sub
End Class
