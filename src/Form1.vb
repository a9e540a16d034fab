Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports PdfiumViewer

Partial Public Class Form1
    ''' <summary>
    ''' Used as the window title, which is set both in InitializeComponent and again in Form1_Load,
    ''' and as the caption of every message box this form shows.
    ''' </summary>
    Private Const AppDisplayName As String = "PDF Easy Fast Viewer"
    Private Const ViewerHostName As String = "pdfstudio.invalid"
    ''' <summary>
    ''' Every URL the embedded viewer loads starts with this prefix.
    ''' InitializePreviewWebViewCoreAsync registers a request filter on it, and
    ''' PreviewWebView_WebResourceRequested answers each matching request from local files, so
    ''' nothing under this host goes to the network. The trailing slash matters because the shell
    ''' and document URIs are built by appending relative paths directly to it.
    ''' </summary>
    Private Const ViewerHostBaseUrl As String = "https://" & ViewerHostName & "/"
    ''' <summary>
    ''' The Pdfium document opened from _currentWorkingPdfPath. It renders thumbnails, the bitmap
    ''' preview, exported images and printed pages, and its PageSizes are indexed by
    ''' PdfPageInfo.SourcePageIndex. ClearPdfDocument disposes it before it is replaced or dropped.
    ''' </summary>
    Private _pdfDocument As PdfiumViewer.PdfDocument
    ''' <summary>
    ''' The ordered list of pages as the user currently sees them. Each entry points at a page of
    ''' the working file through SourcePageIndex and carries its own rotation. Reordering, deleting
    ''' and rotating change only this list; the working file is never rewritten, and a new PDF is
    ''' produced from it only by SavePagesAsNewPdf. After RefreshThumbnailList, position i here
    ''' matches lstPages item i and _thumbnailBitmaps entry i.
    ''' </summary>
    Private _pageModels As New List(Of PdfPageInfo)()
    ''' <summary>
    ''' One bitmap per lstPages item, in the same order. MeasureItem and DrawItem read it by item
    ''' index. The form owns these bitmaps and ClearThumbnailCache disposes them.
    ''' </summary>
    Private ReadOnly _thumbnailBitmaps As New List(Of Bitmap)()
    ''' <summary>
    ''' The file that the page models and _pdfDocument refer to. It is either the file the user
    ''' opened or a temporary PDF produced by merge, images-to-PDF or materialization.
    ''' </summary>
    Private _currentWorkingPdfPath As String
    ''' <summary>
    ''' The page shown in the preview and in the page box, or -1 when no page is shown. With several
    ''' thumbnails selected it holds the lowest selected index.
    ''' </summary>
    Private _currentSelectedIndex As Integer = -1
    Private _currentPreviewImage As Bitmap
    ''' <summary>
    ''' Index of the thumbnail under the left button press, or -1. A drag starts only from a valid
    ''' index, and DragDrop accepts a drop only while this is set, which ties every drop to a drag
    ''' that began in this list.
    ''' </summary>
    Private _dragItemIndex As Integer = -1
    Private _dragStartPoint As Point = Point.Empty
    ''' <summary>
    ''' Set while code changes the lstPages selection itself, so lstPages_SelectedIndexChanged does
    ''' not also run its own preview refresh on top of the caller's.
    ''' </summary>
    Private _suppressSelectionEvents As Boolean
    ''' <summary>
    ''' Set while UpdatePageIndicators rewrites txtCurrentPage, so that text change is not treated
    ''' as user input.
    ''' </summary>
    Private _suppressPageBoxEvents As Boolean
    ''' <summary>
    ''' Set while a script is running in the viewer, so pageChanged messages caused by that
    ''' navigation do not move the thumbnail selection. The Finally block in RefreshPreview clears
    ''' it.
    ''' </summary>
    Private _suppressViewerSelectionSync As Boolean
    ''' <summary>
    ''' Indexes into _pageModels to print, in order. PrintDocument_PrintPage steps through them with
    ''' _printPageCursor, and PrintDocument_EndPrint resets both.
    ''' </summary>
    Private _printPageIndexes As List(Of Integer)
    Private _printPageCursor As Integer
    ''' <summary>
    ''' Every temporary PDF path the form creates, plus any loaded file that was flagged as
    ''' temporary. Form1_FormClosing deletes them all. Files the user opened directly are never
    ''' added.
    ''' </summary>
    Private ReadOnly _tempFiles As New List(Of String)()
    ''' <summary>
    ''' Path of the most recent log file. The error dialogs show it, so WriteErrorLog must run
    ''' before the message is built.
    ''' </summary>
    Private _lastErrorLogPath As String
    Private _previewWebView As Microsoft.Web.WebView2.WinForms.WebView2
    ''' <summary>
    ''' The one initialization task shared by every caller of EnsurePreviewWebViewAsync. It is
    ''' created once and never reset. If it faults, every later await rethrows the same error, so
    ''' TryEnsurePreviewWebViewAsync keeps returning False and the bitmap preview is used from then
    ''' on.
    ''' </summary>
    Private _webViewInitializationTask As Task
    ''' <summary>
    ''' Becomes True only as the last step of InitializePreviewWebViewCoreAsync, so a partly
    ''' finished initialization still counts as not ready.
    ''' </summary>
    Private _webViewIsReady As Boolean
    ''' <summary>
    ''' True when the viewer has to load the document again: RefreshPreview then sends openDocument
    ''' instead of applyView. It starts True so the first preview always opens the document.
    ''' </summary>
    Private _viewerDocumentDirty As Boolean = True
    ''' <summary>
    ''' Raised each time the viewer reloads the document and added to the URL as ?v=, so every
    ''' reload uses a distinct address. ResolveViewerRequestPath reads only AbsolutePath, so the
    ''' query string never changes which file is served.
    ''' </summary>
    Private _viewerDocumentVersion As Integer
    ''' <summary>
    ''' The file served to the viewer as /document.pdf. LoadWorkingPdf sets it to the working file
    ''' itself. MarkViewerDocumentDirty clears it, so the next request writes a fresh temporary PDF
    ''' from _pageModels.
    ''' </summary>
    Private _currentPreviewPdfPath As String
    ''' <summary>
    ''' Toolbar icons keyed by SVG file name, ignoring case. One Image instance may be assigned to
    ''' more than one button. DisposePreviewWebView disposes them all.
    ''' </summary>
    Private ReadOnly _toolbarImageCache As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)
    Private _isFullScreen As Boolean
    ''' <summary>
    ''' These restore fields are captured in EnterFullScreen before anything is changed and read
    ''' back in ExitFullScreen. They hold valid values only while _isFullScreen is True.
    ''' </summary>
    Private _restoreBounds As Rectangle
    Private _restoreWindowState As FormWindowState
    Private _restoreBorderStyle As FormBorderStyle
    Private _restoreTopMost As Boolean
    Private _restoreThumbPaneCollapsed As Boolean
    Private _restoreStatusVisible As Boolean
    ''' <summary>
    ''' The path given on construction. It is opened only at the end of Form1_Load, after the viewer
    ''' has had its chance to initialize.
    ''' </summary>
    Private ReadOnly _startupPdfPath As String

    Private Enum PreviewMode
        FitPage
        FitWidth
        CustomZoom
    End Enum

    ''' <summary>
    ''' Passes Nothing, so Form1_Load skips opening a startup file.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' Only stores the path here. Opening it is left to Form1_Load, which runs once the controls
    ''' exist and the viewer setup has been awaited.
    ''' </summary>
    Public Sub New(startupPdfPath As String)
        InitializeComponent()
        _startupPdfPath = startupPdfPath
    End Sub

    ''' <summary>
    ''' Opens the chosen file as the working document. trackAsTemp is False, so the user's own file
    ''' is never deleted when the form closes.
    ''' </summary>
    Private Sub btnOpenPdf_Click(sender As Object, e As EventArgs) Handles btnOpenPdf.Click
        Using dialog As New OpenFileDialog()
            dialog.Filter = "PDF files (*.pdf)|*.pdf"
            dialog.Title = "Select PDF File"

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Try
                LoadWorkingPdf(dialog.FileName, False)
            Catch ex As Exception
                ShowFriendlyError($"Unable to open the selected PDF file: {dialog.FileName}", ex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Asks for a page range for every chosen file before anything is written, so one invalid range
    ''' stops the whole merge through the outer Catch. If a document is open, its current edits
    ''' (order, rotation, deletions) are first written to a temporary PDF that serves as the base,
    ''' and the selected pages are appended after it. With nothing open the base is Nothing and the
    ''' result holds only the appended pages.
    ''' </summary>
    Private Sub btnAddPdf_Click(sender As Object, e As EventArgs) Handles btnAddPdf.Click

        Try
            Using dialog As New OpenFileDialog()
                dialog.Filter = "PDF files (*.pdf)|*.pdf"
                dialog.Multiselect = True
                dialog.Title = "Select PDF Files to Merge"

                If dialog.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If

                Dim appendRequests As New List(Of PdfAppendRequest)()

                For Each filePath In dialog.FileNames
                    ' The page count is used only as the upper limit when the typed range is
                    ' checked.
                    Dim totalPages = PdfProcessor.LoadPageInfos(filePath).Count
                    Dim rangeInput = InputBox($"Enter page range for {Path.GetFileName(filePath)}. Leave blank to merge all pages. Example: 1-3,5", "Select Pages to Merge", String.Empty)
                    ' Blank input gives an empty list rather than a list of every page number.
                    ' Out-of-range or malformed input throws InvalidOperationException, which the
                    ' generic Catch reports.
                    Dim requestedPages = ParsePageRangeOrThrow(rangeInput, totalPages)
                    appendRequests.Add(New PdfAppendRequest(filePath, requestedPages))
                Next

                ' The base file has to be written before the output path is reserved and
                ' MergePdfFiles runs, because the merge reads the base from disk.
                Dim basePdfPath = If(HasDocumentLoaded(), MaterializeCurrentStateToTemp(), Nothing)
                Dim mergedOutputPath = CreateTempPdfPath()
                PdfProcessor.MergePdfFiles(basePdfPath, appendRequests, mergedOutputPath)

                ' By this point the merged file already exists. A Pdfium failure while reopening
                ' it is therefore reported as a warning and the method returns early, while iText
                ' failures from the merge itself reach the outer handlers.
                Try
                    LoadWorkingPdf(mergedOutputPath, True)
                Catch ex As PdfiumViewer.PdfException
                    WriteErrorLog(ex)
                    MessageBox.Show(
                        Me,
                        $"The PDF was merged successfully, but the viewer could not reopen the temporary file.{Environment.NewLine}{Environment.NewLine}Details: {ex.Message}{Environment.NewLine}Error log: {_lastErrorLogPath}",
                        AppDisplayName,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)
                    Return
                End Try

                SetStatus("PDF pages merged into the current document.")
            End Using
        Catch ex As iText.Kernel.Exceptions.PdfException
            ShowFriendlyError("Unable to import the PDF for merging. The file may be malformed, protected, or contain unsupported content for iText.", ex)
        Catch ex As Exception
            ShowFriendlyError("An error occurred while importing the PDF for merging.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The new PDF replaces the current document entirely instead of being added to it. Its
    ''' temporary path is registered twice, by CreateTempPdfPath and again by LoadWorkingPdf, but
    ''' the Contains check stops a duplicate entry.
    ''' </summary>
    Private Sub btnImagesToPdf_Click(sender As Object, e As EventArgs) Handles btnImagesToPdf.Click
        Using dialog As New OpenFileDialog()
            dialog.Filter = "Anh (*.jpg;*.jpeg;*.png;*.bmp;*.tif;*.tiff)|*.jpg;*.jpeg;*.png;*.bmp;*.tif;*.tiff"
            dialog.Multiselect = True
            dialog.Title = "Select Images to Create a PDF"

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Dim outputPath = CreateTempPdfPath()
            PdfProcessor.CreatePdfFromImages(dialog.FileNames, outputPath)
            LoadWorkingPdf(outputPath, True)
            SetStatus("PDF created from the selected images.")
        End Using
    End Sub

    ''' <summary>
    ''' Writes a new file from the working PDF and the current page list, so reordering, rotation
    ''' and deletions are applied while the working file stays unchanged.
    ''' </summary>
    Private Sub btnSaveAsPdf_Click(sender As Object, e As EventArgs) Handles btnSaveAsPdf.Click
        If Not EnsureDocumentLoaded() Then
            Return
        End If

        Using dialog As New SaveFileDialog()
            dialog.Filter = "PDF files (*.pdf)|*.pdf"
            dialog.Title = "Save New PDF"
            dialog.FileName = BuildSuggestedPdfName()

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            PdfProcessor.SavePagesAsNewPdf(_currentWorkingPdfPath, _pageModels, dialog.FileName)
            SetStatus($"Saved new file: {dialog.FileName}")
            MessageBox.Show(Me, "The new PDF file was saved successfully.", AppDisplayName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    Private Sub btnExportImages_Click(sender As Object, e As EventArgs) Handles btnExportImages.Click
        If Not EnsureDocumentLoaded() Then
            Return
        End If

        ' InputBox returns an empty string when cancelled, which ends up at the blank check below.
        ' A format name that is not supported passes that check and throws from GetImageExtension
        ' when the first output name is built, before any image is saved.
        Dim formatName = InputBox("Enter export format: JPG, PNG, BMP, or TIFF", "Export Images", "PNG").Trim().ToUpperInvariant()
        If String.IsNullOrWhiteSpace(formatName) Then
            Return
        End If

        Using dialog As New FolderBrowserDialog()
            dialog.Description = "Select the folder to save images"

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' With no thumbnails selected, every page is exported in document order.
            Dim selectedIndices = GetSelectedPageIndices()
            If selectedIndices.Count = 0 Then
                selectedIndices = Enumerable.Range(0, _pageModels.Count).ToList()
            End If

            Dim baseFileName = Path.GetFileNameWithoutExtension(BuildSuggestedPdfName())

            ' Files are numbered by their position in the export list, not by page number:
            ' exporting selected pages 3 and 7 produces _001 and _002.
            For index = 0 To selectedIndices.Count - 1
                Dim pageIndex = selectedIndices(index)
                ' Each page is fitted inside an 1800x2400 box with its aspect ratio kept. A
                ' 612x792-point page scales by min(1800/612, 2400/792) ≈ 2.94, which gives about
                ' 1800x2329 pixels.
                Using bitmap = RenderPageBitmap(_pageModels(pageIndex), 1800, 2400)
                    Dim outputPath = Path.Combine(dialog.SelectedPath, $"{baseFileName}_{(index + 1).ToString("000")}.{GetImageExtension(formatName)}")
                    SaveBitmap(bitmap, outputPath, formatName)
                End Using
            Next

            SetStatus($"Exported {selectedIndices.Count} pages to {dialog.SelectedPath}")
            MessageBox.Show(Me, "Images were exported successfully.", AppDisplayName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        If Not EnsureDocumentLoaded() Then
            Return
        End If

        Using printDocument As New PrintDocument()
            printDocument.DocumentName = Path.GetFileNameWithoutExtension(BuildSuggestedPdfName())
            ' Sets the range the print dialog offers to the pages currently in the list, with all
            ' of them chosen by default.
            printDocument.PrinterSettings.MinimumPage = 1
            printDocument.PrinterSettings.MaximumPage = _pageModels.Count
            printDocument.PrinterSettings.FromPage = 1
            printDocument.PrinterSettings.ToPage = _pageModels.Count

            Using dialog As New PrintDialog()
                dialog.AllowCurrentPage = True
                dialog.AllowSomePages = True
                dialog.UseEXDialog = True
                dialog.Document = printDocument

                If dialog.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If
            End Using

            ' Read after the dialog closes so the user's choice of all, some or the current page
            ' is applied.
            _printPageIndexes = ResolvePagesToPrint(printDocument.PrinterSettings)
            _printPageCursor = 0
            ' The handlers are attached only for this Print call and removed in Finally, because
            ' they read the shared _printPageIndexes and _printPageCursor. Print raises PrintPage
            ' once for each page before it returns.
            AddHandler printDocument.PrintPage, AddressOf PrintDocument_PrintPage
            AddHandler printDocument.EndPrint, AddressOf PrintDocument_EndPrint

            Try
                printDocument.Print()
                SetStatus("The print job has been sent to the printer.")
            Finally
                RemoveHandler printDocument.PrintPage, AddressOf PrintDocument_PrintPage
                RemoveHandler printDocument.EndPrint, AddressOf PrintDocument_EndPrint
            End Try
        End Using
    End Sub

    Private Sub btnFullScreen_Click(sender As Object, e As EventArgs) Handles btnFullScreen.Click
        ToggleFullScreen()
    End Sub

    Private Sub btnSetDefaultApp_Click(sender As Object, e As EventArgs) Handles btnSetDefaultApp.Click
        Try
            ' UseShellExecute is needed for a URI scheme such as ms-settings:, because .NET 8
            ' starts processes without the shell by default.
            Process.Start(New ProcessStartInfo("ms-settings:defaultapps") With {
                .UseShellExecute = True
            })
            MessageBox.Show(
                Me,
                "Windows Default Apps settings have been opened." & Environment.NewLine & Environment.NewLine &
                "Choose PDF Easy Fast Viewer as the default app for .pdf files there.",
                AppDisplayName,
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
        Catch ex As Exception
            ShowFriendlyError("Unable to open Windows Default Apps settings.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the pages only from _pageModels. The working file on disk is left as it is.
    ''' </summary>
    Private Sub btnDeletePages_Click(sender As Object, e As EventArgs) Handles btnDeletePages.Click
        If Not EnsureDocumentLoaded() Then
            Return
        End If

        Dim selectedIndices = GetSelectedPageIndices()
        If selectedIndices.Count = 0 Then
            MessageBox.Show(Me, "Please select at least one thumbnail to delete.", AppDisplayName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If MessageBox.Show(Me, $"Are you sure you want to delete the {selectedIndices.Count} selected page(s)?", AppDisplayName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        ' Removes pages from the highest index down so earlier removals do not shift the ones
        ' still to come. Going upward, removing index 2 first would move the old index 5 to 4.
        For Each index In selectedIndices.OrderByDescending(Function(value) value)
            _pageModels.RemoveAt(index)
        Next

        ' When every page is gone the whole document state is cleared instead of keeping an empty
        ' page list, and the viewer returns to its placeholder.
        If _pageModels.Count = 0 Then
            ClearDocumentState()
            SetStatus("All pages were removed from memory. Open another PDF or create a new one.")
            Return
        End If

        MarkViewerDocumentDirty()
        ' Selects the page now at the position of the first deleted page, limited to the last
        ' page. With 10 pages, deleting 8 to 10 leaves 7, and min(7, 6) selects page 7.
        RefreshThumbnailList(Math.Min(selectedIndices(0), _pageModels.Count - 1))
        SetStatus($"Deleted {selectedIndices.Count} page(s).")
    End Sub

    Private Sub btnMoveUp_Click(sender As Object, e As EventArgs) Handles btnMoveUp.Click
        MoveSelectedPages(-1)
    End Sub

    Private Sub btnMoveDown_Click(sender As Object, e As EventArgs) Handles btnMoveDown.Click
        MoveSelectedPages(1)
    End Sub

    Private Sub btnRotate90_Click(sender As Object, e As EventArgs) Handles btnRotate90.Click
        RotateSelectedPages(90)
    End Sub

    Private Sub btnRotate180_Click(sender As Object, e As EventArgs) Handles btnRotate180.Click
        RotateSelectedPages(180)
    End Sub

    Private Sub btnRotate270_Click(sender As Object, e As EventArgs) Handles btnRotate270.Click
        RotateSelectedPages(270)
    End Sub

    Private Sub btnPrevPage_Click(sender As Object, e As EventArgs) Handles btnPrevPage.Click
        ' SelectPage clamps the index, so at the first page this selects page 1 again instead of
        ' failing.
        SelectPage(_currentSelectedIndex - 1)
    End Sub

    Private Sub btnNextPage_Click(sender As Object, e As EventArgs) Handles btnNextPage.Click
        SelectPage(_currentSelectedIndex + 1)
    End Sub

    ''' <summary>
    ''' Switching the view mode either re-applies the viewer scale or renders the bitmap preview
    ''' again at the new size.
    ''' </summary>
    Private Sub cboViewMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboViewMode.SelectedIndexChanged
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Only choosing an item from the list raises this event. A zoom typed into the box takes
    ''' effect the next time the preview refreshes for some other reason.
    ''' </summary>
    Private Sub cboZoom_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboZoom.SelectedIndexChanged
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Jumps to the page number typed into the box when Enter is pressed. SelectPage clamps the
    ''' number, so typing 999 in a 12-page document goes to page 12. Text that is not a number is
    ''' replaced with the current page number.
    ''' </summary>
    Private Sub txtCurrentPage_KeyDown(sender As Object, e As KeyEventArgs) Handles txtCurrentPage.KeyDown
        If e.KeyCode <> Keys.Enter Then
            Return
        End If

        ' Stops the Enter key from also reaching the text box as a character or a beep.
        e.SuppressKeyPress = True

        If _suppressPageBoxEvents Then
            Return
        End If

        Dim pageNumber As Integer
        If Integer.TryParse(txtCurrentPage.Text, pageNumber) Then
            SelectPage(pageNumber - 1)
        Else
            UpdatePageIndicators()
        End If
    End Sub

    Private Sub lstPages_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstPages.SelectedIndexChanged
        If _suppressSelectionEvents OrElse lstPages.SelectedIndices.Count = 0 Then
            Return
        End If

        ' SelectedIndices is in ascending order, so with several thumbnails selected the preview
        ' shows the lowest one.
        _currentSelectedIndex = lstPages.SelectedIndices(0)
        UpdatePageIndicators()
        RefreshPreview()
        UpdateActionState()
    End Sub

    Private Sub lstPages_MouseDown(sender As Object, e As MouseEventArgs) Handles lstPages.MouseDown
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        ' IndexFromPoint returns -1 over empty space, which stops MouseMove from starting a drag.
        _dragItemIndex = lstPages.IndexFromPoint(e.Location)
        _dragStartPoint = e.Location
    End Sub

    Private Sub lstPages_MouseMove(sender As Object, e As MouseEventArgs) Handles lstPages.MouseMove
        If e.Button <> MouseButtons.Left OrElse _dragItemIndex < 0 Then
            Return
        End If

        Dim dragSize = SystemInformation.DragSize
        ' A DragSize rectangle centred on the press point. A drag starts only once the pointer
        ' leaves it, so an ordinary click still just selects.
        Dim dragRectangle = New Rectangle(_dragStartPoint.X - dragSize.Width \ 2, _dragStartPoint.Y - dragSize.Height \ 2, dragSize.Width, dragSize.Height)

        If Not dragRectangle.Contains(e.Location) Then
            ' The data is the boxed Integer index. DragEnter and DragDrop look for that type, so
            ' other data dropped from outside, such as files, is ignored. DoDragDrop does not
            ' return until the drop or cancel.
            lstPages.DoDragDrop(_dragItemIndex, DragDropEffects.Move)
        End If
    End Sub

    Private Sub lstPages_DragEnter(sender As Object, e As DragEventArgs) Handles lstPages.DragEnter
        If e.Data.GetDataPresent(GetType(Integer)) Then
            e.Effect = DragDropEffects.Move
        End If
    End Sub

    ''' <summary>
    ''' Moves the dragged page so it ends up just before the page it was dropped on. With pages A B
    ''' C D E, dropping B on D gives A C B D E, and dropping D on B gives A D B C E.
    ''' </summary>
    Private Sub lstPages_DragDrop(sender As Object, e As DragEventArgs) Handles lstPages.DragDrop
        If _dragItemIndex < 0 OrElse Not e.Data.GetDataPresent(GetType(Integer)) Then
            Return
        End If

        Dim draggedIndex = CInt(e.Data.GetData(GetType(Integer)))
        Dim dropPoint = lstPages.PointToClient(New Point(e.X, e.Y))
        Dim targetIndex = lstPages.IndexFromPoint(dropPoint)

        ' A drop below the last item counts as a drop on the last page.
        If targetIndex = -1 Then
            targetIndex = _pageModels.Count - 1
        End If

        If targetIndex = draggedIndex OrElse targetIndex < 0 Then
            _dragItemIndex = -1
            Return
        End If

        Dim movedItem = _pageModels(draggedIndex)
        _pageModels.RemoveAt(draggedIndex)

        ' Removing the dragged page shifts every later index down by one, so a target after the
        ' source is moved back one. This is what makes the page land just before the target.
        If targetIndex > draggedIndex Then
            targetIndex -= 1
        End If

        _pageModels.Insert(targetIndex, movedItem)
        _dragItemIndex = -1
        MarkViewerDocumentDirty()
        RefreshThumbnailList(targetIndex)
        SetStatus("Page order updated from thumbnails.")
    End Sub

    Private Sub lstPages_KeyDown(sender As Object, e As KeyEventArgs) Handles lstPages.KeyDown
        If e.KeyCode = Keys.Delete Then
            ' Goes through the button so the same confirmation and checks as the toolbar apply.
            btnDeletePages.PerformClick()
        End If
    End Sub

    Private Sub panelPreviewHost_Resize(sender As Object, e As EventArgs) Handles panelPreviewHost.Resize
        ' Handles a bitmap preview that must be rendered again for the new viewport, as well as
        ' the viewer case, where the current view is applied again.
        RefreshPreview()
    End Sub

    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' KeyPreview is set on the form, so these keys work while focus is in the thumbnail list
        ' or toolbar.
        If e.KeyCode = Keys.F11 Then
            ToggleFullScreen()
            e.Handled = True
            Return
        End If

        If e.KeyCode = Keys.Escape AndAlso _isFullScreen Then
            ExitFullScreen()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The document, the preview bitmap and the viewer are disposed before the temporary files are
    ''' deleted, so no object of this form still holds them open. Files that cannot be deleted are
    ''' skipped quietly so closing is never blocked.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If _isFullScreen Then
            ExitFullScreen()
        End If

        ClearPdfDocument()
        ClearPreviewImage()
        DisposePreviewWebView()

        For Each tempFile In _tempFiles
            Try
                If File.Exists(tempFile) Then
                    File.Delete(tempFile)
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Reads the new file first, so a file that can't be read leaves the open document as it was,
    ''' then disposes the old document and preview. The Pdfium document and the page models are built
    ''' from the same file, so every SourcePageIndex indexes _pdfDocument.PageSizes. The viewer is
    ''' pointed at the file itself, which avoids writing a temporary copy until the pages are edited.
    ''' The dirty flag makes the next preview reopen the document.
    ''' </summary>
    Private Sub LoadWorkingPdf(filePath As String, trackAsTemp As Boolean)
        Dim pdfDocument = PdfiumViewer.PdfDocument.Load(filePath)
        Dim pageModels As List(Of PdfPageInfo)

        Try
            pageModels = PdfProcessor.LoadPageInfos(filePath)
        Catch
            pdfDocument.Dispose()
            Throw
        End Try

        ClearPdfDocument()
        ClearPreviewImage()

        If trackAsTemp AndAlso Not _tempFiles.Contains(filePath) Then
            _tempFiles.Add(filePath)
        End If

        _pdfDocument = pdfDocument
        _currentWorkingPdfPath = filePath
        _pageModels = pageModels
        _currentPreviewPdfPath = filePath
        _viewerDocumentDirty = True
        RefreshThumbnailList(0)
        SetStatus($"Opened {Path.GetFileName(filePath)} with {_pageModels.Count} page(s).")
    End Sub

    ''' <summary>
    ''' Rebuilds every thumbnail and label from _pageModels, rendering each page again, so the cost
    ''' grows with the page count. Selection events are suppressed because clearing and refilling
    ''' the items would otherwise trigger a refresh for each change, and SelectPage does the single
    ''' refresh at the end.
    ''' </summary>
    Private Sub RefreshThumbnailList(selectedIndex As Integer)
        _suppressSelectionEvents = True
        lstPages.BeginUpdate()
        lstPages.Items.Clear()
        ClearThumbnailCache()

        For index = 0 To _pageModels.Count - 1
            Dim pageInfo = _pageModels(index)

            Using thumbnail = BuildThumbnail(pageInfo)
                ' The Using block disposes the bitmap that was built, so a clone is kept. The
                ' cache owns the clone.
                _thumbnailBitmaps.Add(CType(thumbnail.Clone(), Bitmap))
            End Using

            Dim label = $"Page {index + 1}"

            ' A rotated page shows its angle, for example "Page 3 (90°)".
            If pageInfo.Rotation <> 0 Then
                label &= $" ({pageInfo.Rotation}°)"
            End If

            ' The bitmap is added before the item, so when MeasureItem runs for this index its
            ' thumbnail is already in the cache.
            lstPages.Items.Add(label)
        Next

        lstPages.EndUpdate()
        lstPages.Invalidate()
        _suppressSelectionEvents = False

        If _pageModels.Count = 0 Then
            _currentSelectedIndex = -1
            UpdatePageIndicators()
            UpdateActionState()
            Return
        End If

        ' Clamps the requested index into range: -1 becomes 0, and anything past the end becomes
        ' the last page.
        SelectPage(Math.Max(0, Math.Min(selectedIndex, _pageModels.Count - 1)))
        UpdateActionState()
    End Sub

    ''' <summary>
    ''' Sizes the page by its displayed (rotated) shape: the width is the tile width less 4 pixels
    ''' of frame, and the height follows the aspect ratio. With a 220 tile and a 612x792 page the
    ''' target is 216x279, and the 2-pixel frame on each side gives about 220x283.
    ''' </summary>
    Private Function BuildThumbnail(pageInfo As PdfPageInfo) As Bitmap
        Dim tileWidth = GetThumbnailWidth()
        Dim pageSize = GetDisplayPageSize(pageInfo)
        Dim targetWidth = Math.Max(48, tileWidth - 4)
        Dim targetHeight = Math.Max(48, CInt(targetWidth * pageSize.Height / pageSize.Width))

        Using pageBitmap = RenderPageBitmap(pageInfo, targetWidth, targetHeight)
            Dim thumbnail As New Bitmap(pageBitmap.Width + 4, pageBitmap.Height + 4)

            Using canvas = Graphics.FromImage(thumbnail)
                canvas.Clear(Color.Transparent)
                canvas.FillRectangle(Brushes.White, 0, 0, thumbnail.Width, thumbnail.Height)
                canvas.DrawRectangle(Pens.LightGray, 0, 0, thumbnail.Width - 1, thumbnail.Height - 1)
                canvas.DrawImage(pageBitmap, 2, 2, pageBitmap.Width, pageBitmap.Height)
            End Using

            Return thumbnail
        End Using
    End Function

    Private Function GetThumbnailWidth() As Integer
        ' Keeps the tile between 110 and 220 pixels and leaves 36 pixels of the list width for
        ' padding and the scroll bar. A 288-wide list gives 220, and a 120-wide list gives 110.
        Return Math.Max(110, Math.Min(220, lstPages.ClientSize.Width - 36))
    End Function

    Private Sub ClearThumbnailCache()
        For Each bitmap In _thumbnailBitmaps
            bitmap.Dispose()
        Next

        _thumbnailBitmaps.Clear()
    End Sub

    ''' <summary>
    ''' The list uses OwnerDrawVariable, so each item's height is asked for separately: the
    ''' thumbnail height, plus one line of label text, plus 18 pixels for the 6-pixel top gap, the
    ''' 4-pixel gap above the text and a bottom margin. An index with no cached bitmap gets a plain
    ''' 36-pixel row.
    ''' </summary>
    Private Sub lstPages_MeasureItem(sender As Object, e As MeasureItemEventArgs) Handles lstPages.MeasureItem
        If e.Index < 0 OrElse e.Index >= _thumbnailBitmaps.Count Then
            e.ItemHeight = 36
            Return
        End If

        Dim thumbnail = _thumbnailBitmaps(e.Index)
        Dim textHeight = TextRenderer.MeasureText(CStr(lstPages.Items(e.Index)), lstPages.Font).Height

        e.ItemHeight = thumbnail.Height + textHeight + 18
        e.ItemWidth = lstPages.ClientSize.Width - SystemInformation.VerticalScrollBarWidth
    End Sub

    ''' <summary>
    ''' Draws the thumbnail centred but never closer than 8 pixels to the left edge, with the label
    ''' below it. Selected rows get a light blue background and darker text.
    ''' </summary>
    Private Sub lstPages_DrawItem(sender As Object, e As DrawItemEventArgs) Handles lstPages.DrawItem
        e.DrawBackground()

        If e.Index < 0 OrElse e.Index >= _thumbnailBitmaps.Count Then
            Return
        End If

        Dim isSelected = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Dim backColor = If(isSelected, Color.FromArgb(219, 234, 254), lstPages.BackColor)

        Using backgroundBrush As New SolidBrush(backColor)
            e.Graphics.FillRectangle(backgroundBrush, e.Bounds)
        End Using

        Dim thumbnail = _thumbnailBitmaps(e.Index)
        Dim thumbnailX = e.Bounds.Left + Math.Max(8, (e.Bounds.Width - thumbnail.Width) \ 2)
        Dim thumbnailY = e.Bounds.Top + 6
        e.Graphics.DrawImage(thumbnail, thumbnailX, thumbnailY, thumbnail.Width, thumbnail.Height)

        Dim textBounds As New Rectangle(e.Bounds.Left + 6, thumbnailY + thumbnail.Height + 4, e.Bounds.Width - 12, e.Bounds.Height - thumbnail.Height - 8)
        Dim textColor = If(isSelected, Color.FromArgb(15, 23, 42), lstPages.ForeColor)
        TextRenderer.DrawText(e.Graphics, CStr(lstPages.Items(e.Index)), lstPages.Font, textBounds, textColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.Top Or TextFormatFlags.WordBreak)

        If (e.State And DrawItemState.Focus) = DrawItemState.Focus Then
            e.DrawFocusRectangle()
        End If
    End Sub

    Private Sub ClearSelectedPages()
        lstPages.ClearSelected()
    End Sub

    ''' <summary>
    ''' Item heights vary, so the visible range cannot be worked out directly. The loop walks down
    ''' from TopIndex until it reaches an item whose top is below the client area; that item is the
    ''' first one not shown. A target at or past it is scrolled to the top, and a partly visible
    ''' last item counts as visible.
    ''' </summary>
    Private Sub EnsureThumbnailVisible(index As Integer)
        If index < 0 OrElse index >= lstPages.Items.Count Then
            Return
        End If

        If index < lstPages.TopIndex Then
            lstPages.TopIndex = index
            Return
        End If

        Dim currentTopIndex = lstPages.TopIndex
        Dim visibleHeight = lstPages.ClientSize.Height

        While currentTopIndex < lstPages.Items.Count
            Dim itemBounds = lstPages.GetItemRectangle(currentTopIndex)

            If itemBounds.Top >= visibleHeight Then
                Exit While
            End If

            currentTopIndex += 1
        End While

        If index >= currentTopIndex Then
            lstPages.TopIndex = index
        End If
    End Sub

    ''' <summary>
    ''' Fits the page's displayed size inside the target box, which is at least 100 pixels each way,
    ''' keeping the aspect ratio. For quarter turns it renders the page unrotated with width and
    ''' height swapped and then rotates the bitmap. A 612x792 page at 90° in an 800x600 box is shown
    ''' as 792x612 and scales by about 0.98 to 776x600; it is rendered as 600x776 and then turned to
    ''' 776x600.
    ''' </summary>
    Private Function RenderPageBitmap(pageInfo As PdfPageInfo, targetWidth As Integer, targetHeight As Integer) As Bitmap
        Dim pageSize = GetDisplayPageSize(pageInfo)
        Dim maxWidth = Math.Max(100, targetWidth)
        Dim maxHeight = Math.Max(100, targetHeight)

        If maxWidth <= 0 Then
            maxWidth = Math.Max(100, CInt(pageSize.Width))
        End If

        If maxHeight <= 0 Then
            maxHeight = Math.Max(100, CInt(maxWidth * pageSize.Height / pageSize.Width))
        End If

        Dim scale = Math.Min(maxWidth / pageSize.Width, maxHeight / pageSize.Height)
        Dim destinationWidth = Math.Max(1, CInt(pageSize.Width * scale))
        Dim destinationHeight = Math.Max(1, CInt(pageSize.Height * scale))
        Dim normalizedRotation = PdfPageInfo.NormalizeRotation(pageInfo.Rotation)
        Dim renderWidth = destinationWidth
        Dim renderHeight = destinationHeight

        If normalizedRotation = 90 OrElse normalizedRotation = 270 Then
            renderWidth = destinationHeight
            renderHeight = destinationWidth
        End If

        ' Renders at 96 DPI and includes annotations. The caller owns the returned bitmap and must
        ' dispose it.
        Dim renderedBitmap = CType(_pdfDocument.Render(pageInfo.SourcePageIndex, renderWidth, renderHeight, 96, 96, PdfRenderFlags.Annotations), Bitmap)
        ' Stores 96 DPI in the bitmap so saved images and DrawImage calls treat it at that
        ' resolution.
        renderedBitmap.SetResolution(96, 96)

        Select Case normalizedRotation
            Case 0
                Return renderedBitmap
            Case 90
                renderedBitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
            Case 180
                renderedBitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
            Case 270
                renderedBitmap.RotateFlip(RotateFlipType.Rotate270FlipNone)
        End Select

        Return renderedBitmap
    End Function

    ''' <summary>
    ''' Page sizes come in points from Pdfium. For 90° and 270° the width and height are swapped so
    ''' layout code works with the shape as it is displayed.
    ''' </summary>
    Private Function GetDisplayPageSize(pageInfo As PdfPageInfo) As SizeF
        Dim originalSize = _pdfDocument.PageSizes(pageInfo.SourcePageIndex)
        Dim normalizedRotation = PdfPageInfo.NormalizeRotation(pageInfo.Rotation)

        If normalizedRotation = 90 OrElse normalizedRotation = 270 Then
            Return New SizeF(originalSize.Height, originalSize.Width)
        End If

        Return originalSize
    End Function

    ''' <summary>
    ''' Used when the viewer is not available or has failed. It renders the current page into the
    ''' picture box and hides the viewer. Fit-width uses the viewport width. Custom zoom converts
    ''' points to pixels at 96 DPI and applies the percent, so a 612-point-wide page at 150% is
    ''' 612/72×96×1.5 = 1224 pixels. Any other mode fits the whole page. The 48 subtracted from the
    ''' viewport leaves the 24-pixel margin that CenterPreview keeps.
    ''' </summary>
    Private Sub RefreshBitmapPreviewFallback()
        If _pdfDocument Is Nothing OrElse _currentSelectedIndex < 0 OrElse _currentSelectedIndex >= _pageModels.Count Then
            ClearPreviewImage()
            Return
        End If

        If _previewWebView IsNot Nothing Then
            _previewWebView.Visible = False
        End If

        Dim pageInfo = _pageModels(_currentSelectedIndex)
        Dim viewportWidth = Math.Max(120, panelPreviewHost.ClientSize.Width - 48)
        Dim viewportHeight = Math.Max(120, panelPreviewHost.ClientSize.Height - 48)
        Dim renderWidth As Integer
        Dim renderHeight As Integer
        Dim sourceSize = GetDisplayPageSize(pageInfo)

        Select Case GetPreviewMode()
            Case PreviewMode.FitWidth
                renderWidth = viewportWidth
                renderHeight = Math.Max(120, CInt(renderWidth * sourceSize.Height / sourceSize.Width))

            Case PreviewMode.CustomZoom
                Dim zoomWidth = CInt(sourceSize.Width / 72.0 * 96.0 * (GetZoomPercent() / 100.0))
                renderWidth = Math.Max(120, zoomWidth)
                renderHeight = Math.Max(120, CInt(renderWidth * sourceSize.Height / sourceSize.Width))

            Case Else
                Dim scale = Math.Min(viewportWidth / sourceSize.Width, viewportHeight / sourceSize.Height)
                renderWidth = Math.Max(120, CInt(sourceSize.Width * scale))
                renderHeight = Math.Max(120, CInt(sourceSize.Height * scale))
        End Select

        Using previewBitmap = RenderPageBitmap(pageInfo, renderWidth, renderHeight)
            ' SetPreviewImage takes ownership of the clone, and the Using block disposes the
            ' rendered original.
            SetPreviewImage(CType(previewBitmap.Clone(), Bitmap))
        End Using
    End Sub

    Private Function GetViewerAssetRootPath() As String
        Return Path.Combine(AppContext.BaseDirectory, "PdfJsViewer")
    End Function

    Private Function GetViewerShellUri() As String
        ' The file parameter is the percent-encoded path /document.pdf, which
        ' ResolveViewerRequestPath maps to the current preview PDF.
        Return $"{ViewerHostBaseUrl}web/viewer.html?file=%2Fdocument.pdf"
    End Function

    ''' <summary>
    ''' Returns the PDF the viewer should load. After an edit has cleared the path, it first writes
    ''' the current page list to a new temporary file, so each run of edits costs one file write on
    ''' the next request. Returns Nothing when no document is loaded.
    ''' </summary>
    Private Function EnsurePreviewPdfPath() As String
        If Not HasDocumentLoaded() Then
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(_currentPreviewPdfPath) OrElse Not File.Exists(_currentPreviewPdfPath) Then
            _currentPreviewPdfPath = MaterializeCurrentStateToTemp()
        End If

        Return _currentPreviewPdfPath
    End Function

    ''' <summary>
    ''' Fit-width becomes "page-width". Custom zoom becomes the percent as a factor, formatted with
    ''' the invariant culture so the decimal separator is always a dot: 125 gives "1.25" and 100
    ''' gives "1".
    ''' </summary>
    Private Function GetViewerScaleValue() As String
        Select Case GetPreviewMode()
            Case PreviewMode.FitWidth
                Return "page-width"
            Case PreviewMode.CustomZoom
                Return (GetZoomPercent() / 100).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
            Case Else
                Return "page-width"
        End Select
    End Function

    Private Function SerializeForJavaScript(value As String) As String
        ' JSON string encoding produces a double-quoted, escaped literal that is also valid
        ' JavaScript, so values can be placed directly into the scripts built in RefreshPreview.
        Return JsonSerializer.Serialize(value)
    End Function

    ''' <summary>
    ''' Turns a request URL into a file path. Only AbsolutePath is used, so query strings such as
    ''' ?v= are ignored. /document.pdf goes to the preview PDF, and an empty path goes to
    ''' web/viewer.html. Anything else is resolved under the PdfJsViewer folder: /web/viewer.mjs
    ''' becomes &lt;root&gt;\web\viewer.mjs. GetFullPath collapses ".." segments before the prefix
    ''' check, so a path that leaves the root returns Nothing and is answered with 404.
    ''' </summary>
    Private Function ResolveViewerRequestPath(requestUri As String) As String
        Dim requestedUri = New Uri(requestUri)
        Dim relativePath = requestedUri.AbsolutePath.TrimStart("/"c).Replace("/"c, Path.DirectorySeparatorChar)

        If String.Equals(relativePath, "document.pdf", StringComparison.OrdinalIgnoreCase) Then
            Return EnsurePreviewPdfPath()
        End If

        If String.IsNullOrWhiteSpace(relativePath) Then
            relativePath = Path.Combine("web", "viewer.html")
        End If

        Dim root = GetViewerAssetRootPath()
        Dim fullPath = Path.GetFullPath(Path.Combine(root, relativePath))
        Dim normalizedRoot = Path.GetFullPath(root)

        If Not fullPath.StartsWith(normalizedRoot, StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Return fullPath
    End Function

    ''' <summary>
    ''' Picks the Content-Type header from the file extension. Any extension not listed, including
    ''' the binary viewer assets, is sent as application/octet-stream.
    ''' </summary>
    Private Function GetContentType(filePath As String) As String
        Select Case Path.GetExtension(filePath).ToLowerInvariant()
            Case ".html"
                Return "text/html; charset=utf-8"
            Case ".css"
                Return "text/css; charset=utf-8"
            Case ".js", ".mjs"
                Return "application/javascript; charset=utf-8"
            Case ".json", ".map"
                Return "application/json; charset=utf-8"
            Case ".svg"
                Return "image/svg+xml"
            Case ".png"
                Return "image/png"
            Case ".gif"
                Return "image/gif"
            Case ".jpg", ".jpeg"
                Return "image/jpeg"
            Case ".webp"
                Return "image/webp"
            Case ".pdf"
                Return "application/pdf"
            Case ".ftl"
                Return "text/plain; charset=utf-8"
            Case ".bcmap", ".pfb", ".icc", ".wasm"
                Return "application/octet-stream"
            Case Else
                Return "application/octet-stream"
        End Select
    End Function

    ''' <summary>
    ''' Serves every request under the viewer host from local files. Requests for other URLs are not
    ''' answered here. A missing or rejected path gets an empty 404 response. Found files are
    ''' streamed with no-store, so a reloaded document or asset is read from disk again instead of
    ''' coming from the browser cache.
    ''' </summary>
    Private Sub PreviewWebView_WebResourceRequested(sender As Object, e As CoreWebView2WebResourceRequestedEventArgs)
        If Not e.Request.Uri.StartsWith(ViewerHostBaseUrl, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim filePath = ResolveViewerRequestPath(e.Request.Uri)

        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            e.Response = _previewWebView.CoreWebView2.Environment.CreateWebResourceResponse(New MemoryStream(Array.Empty(Of Byte)), 404, "Not Found", "Content-Type: text/plain")
            Return
        End If

        ' The stream is handed to the WebView2 response and is not disposed here.
        Dim stream As Stream = File.OpenRead(filePath)
        e.Response = _previewWebView.CoreWebView2.Environment.CreateWebResourceResponse(
            stream,
            200,
            "OK",
            $"Content-Type: {GetContentType(filePath)}{vbCrLf}Cache-Control: no-store")
    End Sub

    ''' <summary>
    ''' Handles JSON messages posted by the viewer page. pageChanged carries a 1-based page number,
    ''' which is converted to an index; it is ignored while a script from this form is running.
    ''' viewerError text goes only to the log file. Bad JSON, a non-numeric page number or any other
    ''' failure is swallowed, so a message from the page never reaches the user as an error.
    ''' </summary>
    Private Sub PreviewWebView_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Try
            Using document = JsonDocument.Parse(e.WebMessageAsJson)
                Dim root = document.RootElement
                Dim typeNode As JsonElement

                If Not root.TryGetProperty("type", typeNode) Then
                    Return
                End If

                Select Case typeNode.GetString()
                    Case "pageChanged"
                        Dim pageNumber As JsonElement
                        If root.TryGetProperty("pageNumber", pageNumber) AndAlso Not _suppressViewerSelectionSync Then
                            SyncSelectionFromViewer(pageNumber.GetInt32() - 1)
                        End If

                    Case "viewerError"
                        Dim message As JsonElement
                        If root.TryGetProperty("message", message) Then
                            WriteErrorLog(New InvalidOperationException($"PDF.js viewer error: {message.GetString()}"))
                        End If
                End Select
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Follows page changes made inside the viewer by updating the thumbnail selection and
    ''' indicators. Unlike SelectPage it does not call RefreshPreview, because the viewer is already
    ''' showing that page and sending it back would start a loop. An index that is out of range or
    ''' already current is ignored.
    ''' </summary>
    Private Sub SyncSelectionFromViewer(index As Integer)
        If index < 0 OrElse index >= lstPages.Items.Count OrElse index = _currentSelectedIndex Then
            Return
        End If

        _currentSelectedIndex = index
        _suppressSelectionEvents = True
        ClearSelectedPages()
        lstPages.SelectedIndex = index
        EnsureThumbnailVisible(index)
        _suppressSelectionEvents = False
        UpdatePageIndicators()
        UpdateActionState()
    End Sub

    ''' <summary>
    ''' Both steps are needed: clearing the path makes EnsurePreviewPdfPath write the edited pages
    ''' to a new file, and the flag makes RefreshPreview send openDocument instead of only changing
    ''' the view.
    ''' </summary>
    Private Sub MarkViewerDocumentDirty()
        _currentPreviewPdfPath = Nothing
        _viewerDocumentDirty = True
    End Sub

    ''' <summary>
    ''' Detaches the viewer event handlers, ignoring any error so disposal continues, then disposes
    ''' the cached toolbar icons, the control itself and the ready flag. The initialization task is
    ''' left as it is.
    ''' </summary>
    Private Sub DisposePreviewWebView()
        If _previewWebView Is Nothing Then
            Return
        End If

        Try
            If _previewWebView.CoreWebView2 IsNot Nothing Then
                RemoveHandler _previewWebView.CoreWebView2.WebResourceRequested, AddressOf PreviewWebView_WebResourceRequested
                RemoveHandler _previewWebView.CoreWebView2.WebMessageReceived, AddressOf PreviewWebView_WebMessageReceived
            End If
        Catch
        End Try

        For Each icon As Image In _toolbarImageCache.Values
            icon.Dispose()
        Next

        _toolbarImageCache.Clear()
        _previewWebView.Dispose()
        _previewWebView = Nothing
        _webViewIsReady = False
    End Sub

    ''' <summary>
    ''' Replaces the designer's text-only toolbar at run time: a 74-pixel bar, with the main buttons
    ''' at 82x58 showing the icon above the text, and a few wider buttons for longer labels.
    ''' ImageScaling is None so the 20-pixel icons are drawn at their own size instead of being
    ''' stretched.
    ''' </summary>
    Private Sub ConfigureToolbarAppearance()
        btnOpenPdf.Text = "Open"
        btnAddPdf.Text = "Merge"
        btnImagesToPdf.Text = "Images to PDF"
        btnSaveAsPdf.Text = "Save Copy"
        btnExportImages.Text = "Export Images"
        btnSetDefaultApp.Text = "Default App"
        btnDeletePages.Text = "Delete"

        toolStripMain.AutoSize = False
        toolStripMain.Height = 74
        toolStripMain.Padding = New Padding(10, 6, 10, 6)
        toolStripMain.BackColor = Color.White
        toolStripMain.RenderMode = ToolStripRenderMode.Professional
        toolStripMain.ShowItemToolTips = True
        statusMain.SizingGrip = False
        statusMain.BackColor = Color.WhiteSmoke
        lblStatus.ForeColor = Color.FromArgb(75, 85, 99)

        For Each button In {btnOpenPdf, btnAddPdf, btnImagesToPdf, btnSaveAsPdf, btnExportImages, btnPrint, btnFullScreen, btnSetDefaultApp, btnDeletePages, btnMoveUp, btnMoveDown, btnRotate90, btnRotate180, btnRotate270}
            button.AutoSize = False
            button.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
            button.TextImageRelation = TextImageRelation.ImageAboveText
            button.ImageScaling = ToolStripItemImageScaling.None
            button.Size = New Size(82, 58)
            button.Margin = New Padding(2, 0, 2, 0)
        Next

        For Each button In {btnPrevPage, btnNextPage}
            button.AutoSize = False
            button.DisplayStyle = ToolStripItemDisplayStyle.Image
            button.ImageScaling = ToolStripItemImageScaling.None
            button.Size = New Size(34, 34)
            button.Margin = New Padding(2, 0, 2, 0)
        Next

        txtCurrentPage.AutoSize = False
        txtCurrentPage.Size = New Size(44, 27)
        txtCurrentPage.TextBoxTextAlign = HorizontalAlignment.Center
        cboViewMode.AutoSize = False
        cboViewMode.Size = New Size(126, 27)
        cboZoom.AutoSize = False
        cboZoom.Size = New Size(78, 27)
        btnImagesToPdf.Size = New Size(96, 58)
        btnExportImages.Size = New Size(96, 58)
        btnSetDefaultApp.Size = New Size(94, 58)
    End Sub

    ''' <summary>
    ''' Gives each button its icon and tooltip. The full-screen button is handled by
    ''' UpdateFullScreenButtonAppearance because its icon and text depend on the current mode.
    ''' </summary>
    Private Sub ApplyToolbarIcons()
        AssignToolbarIcon(btnOpenPdf, "folder2-open.svg", "Open PDF")
        AssignToolbarIcon(btnAddPdf, "files.svg", "Merge PDF")
        AssignToolbarIcon(btnImagesToPdf, "file-image.svg", "Images -> PDF")
        AssignToolbarIcon(btnSaveAsPdf, "floppy-fill.svg", "Save Copy")
        AssignToolbarIcon(btnExportImages, "image-fill.svg", "Export Images")
        AssignToolbarIcon(btnPrint, "printer-fill.svg", "Print")
        AssignToolbarIcon(btnSetDefaultApp, "windows.svg", "Set Default")
        AssignToolbarIcon(btnDeletePages, "trash3-fill.svg", "Delete")
        AssignToolbarIcon(btnMoveUp, "arrow-bar-up.svg", "Up")
        AssignToolbarIcon(btnMoveDown, "arrow-bar-down.svg", "Down")
        AssignToolbarIcon(btnRotate90, "arrow-clockwise.svg", "Rotate 90")
        AssignToolbarIcon(btnRotate180, "arrow-repeat.svg", "Rotate 180")
        AssignToolbarIcon(btnRotate270, "arrow-counterclockwise.svg", "Rotate 270")
        AssignToolbarIcon(btnPrevPage, "arrow-left-circle-fill.svg", "Previous Page")
        AssignToolbarIcon(btnNextPage, "arrow-right-circle-fill.svg", "Next Page")
        UpdateFullScreenButtonAppearance()
    End Sub

    Private Sub AssignToolbarIcon(button As ToolStripButton, iconFileName As String, toolTip As String)
        button.Image = GetToolbarIcon(iconFileName)
        button.ToolTipText = toolTip
    End Sub

    ''' <summary>
    ''' Loads each SVG from Resources\Icons once as a 20-pixel bitmap in a dark gray, then returns
    ''' the cached copy, so buttons that ask for the same file share one Image.
    ''' </summary>
    Private Function GetToolbarIcon(iconFileName As String) As Image
        Dim image As Image = Nothing

        If Not _toolbarImageCache.TryGetValue(iconFileName, image) Then
            Dim iconPath = Path.Combine(AppContext.BaseDirectory, "Resources", "Icons", iconFileName)
            _toolbarImageCache(iconFileName) = SvgIconLoader.LoadBitmap(iconPath, 20, Color.FromArgb(31, 41, 55))
        End If

        Return _toolbarImageCache(iconFileName)
    End Function

    Private Sub UpdateFullScreenButtonAppearance()
        If _isFullScreen Then
            btnFullScreen.Text = "Exit Full"
            AssignToolbarIcon(btnFullScreen, "fullscreen-exit.svg", "Exit Full Screen")
        Else
            btnFullScreen.Text = "Full Screen"
            AssignToolbarIcon(btnFullScreen, "fullscreen.svg", "Full Screen")
        End If
    End Sub

    Private Sub ToggleFullScreen()
        If _isFullScreen Then
            ExitFullScreen()
        Else
            EnterFullScreen()
        End If
    End Sub

    ''' <summary>
    ''' Saves the window and layout state before changing anything, then hides the thumbnail pane
    ''' and status bar and removes the border. The window state is set to Normal before the bounds
    ''' because a maximized window does not take new bounds. The window covers the full bounds of
    ''' the screen it is on, including the taskbar area.
    ''' </summary>
    Private Sub EnterFullScreen()
        _restoreBounds = Me.Bounds
        _restoreWindowState = Me.WindowState
        _restoreBorderStyle = Me.FormBorderStyle
        _restoreTopMost = Me.TopMost
        _restoreThumbPaneCollapsed = splitMain.Panel1Collapsed
        _restoreStatusVisible = statusMain.Visible
        _isFullScreen = True

        splitMain.Panel1Collapsed = True
        statusMain.Visible = False
        Me.FormBorderStyle = FormBorderStyle.None
        Me.TopMost = True
        Me.WindowState = FormWindowState.Normal
        Me.Bounds = Screen.FromControl(Me).Bounds
        UpdateFullScreenButtonAppearance()
    End Sub

    ''' <summary>
    ''' Does nothing unless the form is in full-screen mode. The bounds are restored while the
    ''' window is Normal, and the saved window state is applied afterwards, so a window that was
    ''' maximized returns maximized over its restored normal bounds.
    ''' </summary>
    Private Sub ExitFullScreen()
        If Not _isFullScreen Then
            Return
        End If

        _isFullScreen = False
        Me.FormBorderStyle = _restoreBorderStyle
        Me.TopMost = _restoreTopMost
        splitMain.Panel1Collapsed = _restoreThumbPaneCollapsed
        statusMain.Visible = _restoreStatusVisible
        Me.WindowState = FormWindowState.Normal
        Me.Bounds = _restoreBounds
        Me.WindowState = _restoreWindowState
        UpdateFullScreenButtonAppearance()
    End Sub

    ''' <summary>
    ''' Takes ownership of the bitmap and disposes the one it replaces. Showing the picture box
    ''' always hides the viewer, so only one preview surface is visible.
    ''' </summary>
    Private Sub SetPreviewImage(bitmap As Bitmap)
        ClearPreviewImage()
        _currentPreviewImage = bitmap
        picPreview.Image = _currentPreviewImage
        picPreview.Size = _currentPreviewImage.Size
        picPreview.Visible = True

        If _previewWebView IsNot Nothing Then
            _previewWebView.Visible = False
        End If

        CenterPreview()
    End Sub

    Private Sub CenterPreview()
        If picPreview.Image Is Nothing Then
            Return
        End If

        ' Centres the image with at least a 24-pixel margin. An image larger than the panel is
        ' placed at 24,24.
        Dim imageX = Math.Max(24, (panelPreviewHost.ClientSize.Width - picPreview.Width) \ 2)
        Dim imageY = Math.Max(24, (panelPreviewHost.ClientSize.Height - picPreview.Height) \ 2)
        picPreview.Location = New Point(imageX, imageY)
    End Sub

    Private Sub ClearPreviewImage()
        If _currentPreviewImage Is Nothing Then
            Return
        End If

        ' The bitmap is taken out of the PictureBox before it is disposed, so the control never
        ' paints a disposed image.
        picPreview.Image = Nothing
        _currentPreviewImage.Dispose()
        _currentPreviewImage = Nothing
    End Sub

    ''' <summary>
    ''' Clamps the index (with 12 pages, 12 becomes 11) and makes it the only selection. Selection
    ''' events are suppressed and the preview is refreshed here, which gives one refresh per call.
    ''' </summary>
    Private Sub SelectPage(index As Integer)
        If _pageModels.Count = 0 Then
            Return
        End If

        Dim validIndex = Math.Max(0, Math.Min(index, _pageModels.Count - 1))
        _currentSelectedIndex = validIndex
        _suppressSelectionEvents = True
        ClearSelectedPages()
        lstPages.SelectedIndex = validIndex
        EnsureThumbnailVisible(validIndex)
        _suppressSelectionEvents = False
        UpdatePageIndicators()
        RefreshPreview()
        UpdateActionState()
    End Sub

    ''' <summary>
    ''' Shows "0" in the page box when no page is current.
    ''' </summary>
    Private Sub UpdatePageIndicators()
        _suppressPageBoxEvents = True
        lblPageCount.Text = _pageModels.Count.ToString()
        txtCurrentPage.Text = If(_currentSelectedIndex >= 0, (_currentSelectedIndex + 1).ToString(), "0")
        _suppressPageBoxEvents = False
    End Sub

    ''' <summary>
    ''' Adds the angle to each selected page's rotation and normalizes the sum. It then rebuilds the
    ''' thumbnails and selects the same pages again, so the whole multi-selection survives the
    ''' rebuild.
    ''' </summary>
    Private Sub RotateSelectedPages(angle As Integer)
        If Not EnsureDocumentLoaded() Then
            Return
        End If

        Dim selectedIndices = GetSelectedPageIndices()
        If selectedIndices.Count = 0 Then
            MessageBox.Show(Me, "Please select at least one thumbnail to rotate.", AppDisplayName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        For Each index In selectedIndices
            _pageModels(index).Rotation = PdfPageInfo.NormalizeRotation(_pageModels(index).Rotation + angle)
        Next

        MarkViewerDocumentDirty()
        RefreshThumbnailList(selectedIndices(0))
        PreserveSelection(selectedIndices)
        RefreshPreview()
        SetStatus($"Rotated {selectedIndices.Count} page(s) by {angle} degrees.")
    End Sub

    ''' <summary>
    ''' Moves each selected page one place. Moving up walks the pages in ascending order and moving
    ''' down in descending order, so one swap does not disturb a page that has not been handled yet.
    ''' A page is skipped when it is already at the edge or when the place in that direction holds a
    ''' selected page that did not move. Selected indexes {2, 5} moved up become {1, 4}; {0, 3}
    ''' become {0, 2}; {2, 3} become {1, 2}.
    ''' </summary>
    Private Sub MoveSelectedPages(offset As Integer)
        If Not EnsureDocumentLoaded() Then
            Return
        End If

        Dim selectedIndices = GetSelectedPageIndices()
        If selectedIndices.Count = 0 Then
            MessageBox.Show(Me, "Please select thumbnail(s) to move.", AppDisplayName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim resultingSelection As New List(Of Integer)(selectedIndices)

        If offset < 0 Then
            For idx = 0 To selectedIndices.Count - 1
                Dim currentIndex = selectedIndices(idx)
                If currentIndex = 0 OrElse resultingSelection.Contains(currentIndex - 1) Then
                    Continue For
                End If

                SwapPages(currentIndex, currentIndex - 1)
                resultingSelection(idx) = currentIndex - 1
            Next
        Else
            For idx = selectedIndices.Count - 1 To 0 Step -1
                Dim currentIndex = selectedIndices(idx)
                If currentIndex >= _pageModels.Count - 1 OrElse resultingSelection.Contains(currentIndex + 1) Then
                    Continue For
                End If

                SwapPages(currentIndex, currentIndex + 1)
                resultingSelection(idx) = currentIndex + 1
            Next
        End If

        MarkViewerDocumentDirty()
        ' Rebuilds from the lowest new index and then restores every moved page's selection.
        RefreshThumbnailList(resultingSelection.Min())
        PreserveSelection(resultingSelection)
        SetStatus("Selected pages were reordered.")
    End Sub

    Private Sub SwapPages(indexA As Integer, indexB As Integer)
        Dim item = _pageModels(indexA)
        _pageModels(indexA) = _pageModels(indexB)
        _pageModels(indexB) = item
    End Sub

    ''' <summary>
    ''' Selects the given indexes again, dropping duplicates and any that are out of range. The
    ''' lowest selected index becomes the current page, and the indicators, preview and button
    ''' states are updated once at the end.
    ''' </summary>
    Private Sub PreserveSelection(indices As IEnumerable(Of Integer))
        _suppressSelectionEvents = True
        ClearSelectedPages()

        For Each index In indices.Distinct().Where(Function(value) value >= 0 AndAlso value < lstPages.Items.Count)
            lstPages.SetSelected(index, True)
        Next

        _suppressSelectionEvents = False

        If lstPages.SelectedIndices.Count > 0 Then
            _currentSelectedIndex = lstPages.SelectedIndices(0)
            EnsureThumbnailVisible(_currentSelectedIndex)
        End If

        UpdatePageIndicators()
        RefreshPreview()
        UpdateActionState()
    End Sub

    ''' <summary>
    ''' Turns the print dialog's choice into 0-based page indexes. SomePages is clamped to the
    ''' document: from 3 to 20 on a 10-page document gives indexes 2 to 9. CurrentPage with no
    ''' current page, and any other choice, prints all pages.
    ''' </summary>
    Private Function ResolvePagesToPrint(settings As PrinterSettings) As List(Of Integer)
        Select Case settings.PrintRange
            Case PrintRange.SomePages
                Dim fromPage = Math.Max(1, settings.FromPage)
                Dim toPage = Math.Min(_pageModels.Count, settings.ToPage)
                Return Enumerable.Range(fromPage - 1, toPage - fromPage + 1).ToList()

            Case PrintRange.CurrentPage
                If _currentSelectedIndex >= 0 Then
                    Return New List(Of Integer) From {_currentSelectedIndex}
                End If

            Case Else
                Return Enumerable.Range(0, _pageModels.Count).ToList()
        End Select

        Return Enumerable.Range(0, _pageModels.Count).ToList()
    End Function

    ''' <summary>
    ''' Prints one page per call. The page is rendered into a box at least 600x800 and at least the
    ''' size of the margins (hundredths of an inch), then scaled to fit the margins and centred. For
    ''' 650x900 margins and a 612x792 page the render is about 650x841, drawn at scale 1 and 29
    ''' units below the top margin. HasMorePages asks for another call until the cursor reaches the
    ''' end of the list.
    ''' </summary>
    Private Sub PrintDocument_PrintPage(sender As Object, e As PrintPageEventArgs)
        If _printPageIndexes Is Nothing OrElse _printPageCursor >= _printPageIndexes.Count Then
            e.HasMorePages = False
            Return
        End If

        Dim pageInfo = _pageModels(_printPageIndexes(_printPageCursor))
        Dim targetWidth = Math.Max(600, e.MarginBounds.Width)
        Dim targetHeight = Math.Max(800, e.MarginBounds.Height)

        Using bitmap = RenderPageBitmap(pageInfo, targetWidth, targetHeight)
            Dim scale = Math.Min(e.MarginBounds.Width / bitmap.Width, e.MarginBounds.Height / bitmap.Height)
            Dim drawWidth = CInt(bitmap.Width * scale)
            Dim drawHeight = CInt(bitmap.Height * scale)
            Dim drawX = e.MarginBounds.Left + (e.MarginBounds.Width - drawWidth) \ 2
            Dim drawY = e.MarginBounds.Top + (e.MarginBounds.Height - drawHeight) \ 2
            e.Graphics.FillRectangle(Brushes.White, e.MarginBounds)
            e.Graphics.DrawImage(bitmap, drawX, drawY, drawWidth, drawHeight)
        End Using

        _printPageCursor += 1
        e.HasMorePages = _printPageCursor < _printPageIndexes.Count
    End Sub

    Private Sub PrintDocument_EndPrint(sender As Object, e As PrintEventArgs)
        ' Clears the print state after the job so stale indexes are never reused.
        _printPageIndexes = Nothing
        _printPageCursor = 0
    End Sub

    ''' <summary>
    ''' Parses 1-based page numbers and ranges separated by commas, keeping the order in which pages
    ''' first appear and dropping repeats: "5,1-3,2" gives 5, 1, 2, 3. A reversed range such as
    ''' "3-1" is read as 1 to 3, and empty parts such as in "1,,3" are skipped. A leading minus as
    ''' in "-2" splits into an empty start value and throws. Blank input returns an empty list.
    ''' </summary>
    Private Function ParsePageRangeOrThrow(input As String, maxPages As Integer) As List(Of Integer)
        If String.IsNullOrWhiteSpace(input) Then
            Return New List(Of Integer)()
        End If

        Dim resultPages As New List(Of Integer)()
        Dim seen As New HashSet(Of Integer)()

        For Each rawPart In input.Split(","c)
            Dim part = rawPart.Trim()
            If String.IsNullOrWhiteSpace(part) Then
                Continue For
            End If

            If part.Contains("-"c) Then
                Dim values = part.Split("-"c)
                If values.Length <> 2 Then
                    Throw New InvalidOperationException($"Invalid page range: {part}")
                End If

                Dim startPage As Integer
                Dim endPage As Integer
                If Not Integer.TryParse(values(0).Trim(), startPage) OrElse Not Integer.TryParse(values(1).Trim(), endPage) Then
                    Throw New InvalidOperationException($"Invalid page range: {part}")
                End If

                If startPage > endPage Then
                    Dim tempPage = startPage
                    startPage = endPage
                    endPage = tempPage
                End If

                For pageNumber = startPage To endPage
                    AddPageIfValid(resultPages, seen, pageNumber, maxPages)
                Next
            Else
                Dim pageNumber As Integer
                If Not Integer.TryParse(part, pageNumber) Then
                    Throw New InvalidOperationException($"Invalid page number: {part}")
                End If

                AddPageIfValid(resultPages, seen, pageNumber, maxPages)
            End If
        Next

        Return resultPages
    End Function

    ''' <summary>
    ''' Any page outside 1 to maxPages stops the whole parse by throwing. The HashSet keeps only the
    ''' first occurrence of each page.
    ''' </summary>
    Private Sub AddPageIfValid(pages As ICollection(Of Integer), seen As ISet(Of Integer), pageNumber As Integer, maxPages As Integer)
        If pageNumber < 1 OrElse pageNumber > maxPages Then
            Throw New InvalidOperationException($"Page {pageNumber} is outside the valid range 1-{maxPages}.")
        End If

        If seen.Add(pageNumber) Then
            pages.Add(pageNumber)
        End If
    End Sub

    ''' <summary>
    ''' Writes the current page order, rotations and deletions to a new temporary PDF read from the
    ''' working file. The working file is not changed.
    ''' </summary>
    Private Function MaterializeCurrentStateToTemp() As String
        Dim outputPath = CreateTempPdfPath()
        PdfProcessor.SavePagesAsNewPdf(_currentWorkingPdfPath, _pageModels, outputPath)
        Return outputPath
    End Function

    Private Function CreateTempPdfPath() As String
        ' The GUID in "N" format is 32 hex digits with no hyphens. The path is registered for
        ' cleanup before the file exists, so a file that a later step writes is still deleted on
        ' close.
        Dim tempPath = Path.Combine(Path.GetTempPath(), $"PdfStudio_{Guid.NewGuid():N}.pdf")
        _tempFiles.Add(tempPath)
        Return tempPath
    End Function

    ''' <summary>
    ''' Suggests "&lt;name&gt;_Edited.pdf" from the working file, so "report.pdf" gives
    ''' "report_Edited.pdf". A temporary working file, recognised by its PdfStudio_ prefix, gives
    ''' "PdfStudio_Output_Edited.pdf" instead of its GUID name.
    ''' </summary>
    Private Function BuildSuggestedPdfName() As String
        If String.IsNullOrWhiteSpace(_currentWorkingPdfPath) Then
            Return "PdfStudio_Output.pdf"
        End If

        Dim baseName = Path.GetFileNameWithoutExtension(_currentWorkingPdfPath)
        If String.IsNullOrWhiteSpace(baseName) OrElse baseName.StartsWith("PdfStudio_", StringComparison.OrdinalIgnoreCase) Then
            baseName = "PdfStudio_Output"
        End If

        Return $"{baseName}_Edited.pdf"
    End Function

    Private Function GetSelectedPageIndices() As List(Of Integer)
        ' Returned in ascending order. Delete reverses it, move-up walks it forward, and several
        ' callers take element 0 as the lowest selected page.
        Return lstPages.SelectedIndices.Cast(Of Integer)().OrderBy(Function(index) index).ToList()
    End Function

    ''' <summary>
    ''' Index 1 of cboViewMode ("Custom Zoom") selects custom zoom. Every other index, including -1
    ''' before the items are added, means fit-width.
    ''' </summary>
    Private Function GetPreviewMode() As PreviewMode
        If cboViewMode.SelectedIndex = 1 Then
            Return PreviewMode.CustomZoom
        End If

        Return PreviewMode.FitWidth
    End Function

    Private Function GetZoomPercent() As Integer
        Dim zoomValue As Integer
        ' Reads the zoom box's text rather than its selected item, so typed values count. The
        ' result is clamped to 25 to 400: "1000" gives 400, and text such as "150%" does not parse
        ' and gives 100.
        If Integer.TryParse(cboZoom.Text, zoomValue) Then
            Return Math.Max(25, Math.Min(zoomValue, 400))
        End If

        Return 100
    End Function

    ''' <summary>
    ''' The format names match the upper-cased text typed in btnExportImages_Click, with JPEG and
    ''' TIF accepted as alternative spellings.
    ''' </summary>
    Private Sub SaveBitmap(bitmap As Bitmap, outputPath As String, formatName As String)
        Select Case formatName
            Case "JPG", "JPEG"
                bitmap.Save(outputPath, ImageFormat.Jpeg)
            Case "PNG"
                bitmap.Save(outputPath, ImageFormat.Png)
            Case "BMP"
                bitmap.Save(outputPath, ImageFormat.Bmp)
            Case "TIFF", "TIF"
                bitmap.Save(outputPath, ImageFormat.Tiff)
            Case Else
                Throw New InvalidOperationException("Dinh dang anh khong duoc ho tro.")
        End Select
    End Sub

    Private Function GetImageExtension(formatName As String) As String
        Select Case formatName
            Case "JPG", "JPEG"
                Return "jpg"
            Case "PNG"
                Return "png"
            Case "BMP"
                Return "bmp"
            Case "TIFF", "TIF"
                Return "tiff"
            Case Else
                Throw New InvalidOperationException("Dinh dang anh khong duoc ho tro.")
        End Select
    End Function

    Private Function HasDocumentLoaded() As Boolean
        ' All three conditions must hold. A document whose pages have all been removed, or a
        ' cleared working path, counts as nothing loaded.
        Return _pdfDocument IsNot Nothing AndAlso _pageModels.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(_currentWorkingPdfPath)
    End Function

    Private Function EnsureDocumentLoaded() As Boolean
        If HasDocumentLoaded() Then
            Return True
        End If

        MessageBox.Show(Me, "Please open a PDF or create one from images before using this feature.", AppDisplayName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return False
    End Function

    ''' <summary>
    ''' Returns the form to the state it has before any file is opened. Clearing the list items
    ''' leaves nothing selected, so the SelectedIndexChanged handler returns at once. The
    ''' placeholder is shown without waiting for it.
    ''' </summary>
    Private Sub ClearDocumentState()
        ClearPdfDocument()
        ClearPreviewImage()
        _pageModels.Clear()
        lstPages.Items.Clear()
        ClearThumbnailCache()
        _currentWorkingPdfPath = Nothing
        _currentPreviewPdfPath = Nothing
        _viewerDocumentDirty = True
        _currentSelectedIndex = -1
        UpdatePageIndicators()
        UpdateActionState()
        ShowViewerPlaceholderFireAndForget()
    End Sub

    Private Sub ClearPdfDocument()
        If _pdfDocument IsNot Nothing Then
            _pdfDocument.Dispose()
            _pdfDocument = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Editing buttons need both a document and a selection. Previous and Next are disabled at the
    ''' first and last page. The default-app button is always enabled.
    ''' </summary>
    Private Sub UpdateActionState()
        Dim hasDocument = HasDocumentLoaded()
        Dim hasSelection = lstPages.SelectedIndices.Count > 0

        btnFullScreen.Enabled = hasDocument
        btnSetDefaultApp.Enabled = True
        btnSaveAsPdf.Enabled = hasDocument
        btnExportImages.Enabled = hasDocument
        btnPrint.Enabled = hasDocument
        btnDeletePages.Enabled = hasDocument AndAlso hasSelection
        btnMoveUp.Enabled = hasDocument AndAlso hasSelection
        btnMoveDown.Enabled = hasDocument AndAlso hasSelection
        btnRotate90.Enabled = hasDocument AndAlso hasSelection
        btnRotate180.Enabled = hasDocument AndAlso hasSelection
        btnRotate270.Enabled = hasDocument AndAlso hasSelection
        btnPrevPage.Enabled = hasDocument AndAlso _currentSelectedIndex > 0
        btnNextPage.Enabled = hasDocument AndAlso _currentSelectedIndex >= 0 AndAlso _currentSelectedIndex < _pageModels.Count - 1
        txtCurrentPage.Enabled = hasDocument
        cboViewMode.Enabled = hasDocument
        cboZoom.Enabled = hasDocument
    End Sub

    Private Sub SetStatus(message As String)
        lblStatus.Text = message
    End Sub

    Private Sub ShowFriendlyError(message As String, ex As Exception)
        WriteErrorLog(ex)
        MessageBox.Show(Me, $"{message}{Environment.NewLine}{Environment.NewLine}{ex.Message}{Environment.NewLine}{Environment.NewLine}Error log: {_lastErrorLogPath}", AppDisplayName, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub WriteErrorLog(ex As Exception)
        ' Logs go to a logs folder beside the executable, one file per second-resolution
        ' timestamp, holding the full exception text with its stack trace.
        Dim logDirectory = Path.Combine(Application.StartupPath, "logs")
        Directory.CreateDirectory(logDirectory)
        _lastErrorLogPath = Path.Combine(logDirectory, $"PdfStudio_{DateTime.Now:yyyyMMdd_HHmmss}.log")
        File.WriteAllText(_lastErrorLogPath, ex.ToString())
    End Sub

    ''' <summary>
    ''' Sets up the combo boxes and toolbar, then waits for the viewer before opening any startup
    ''' file so the first preview can use it. If the viewer cannot start, the error is logged and
    ''' the picture box is made visible for the bitmap preview. Setting cboViewMode.SelectedIndex
    ''' raises SelectedIndexChanged, which already calls RefreshPreview with no document loaded.
    ''' </summary>
    Private Async Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = AppDisplayName

        Try
            ' Reuses the icon from the executable file for the window. Any failure keeps the
            ' default icon.
            Dim appIcon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            If appIcon IsNot Nothing Then
                Me.Icon = appIcon
            End If
        Catch
        End Try

        cboViewMode.Items.AddRange({"Fit Width", "Custom Zoom"})
        cboViewMode.SelectedIndex = 0
        cboZoom.Items.AddRange({"50", "75", "100", "125", "150", "200"})
        cboZoom.Text = "100"
        ConfigureToolbarAppearance()
        ApplyToolbarIcons()
        SetStatus("Ready")
        ' Turned off because the viewer fills the panel and does its own scrolling.
        panelPreviewHost.AutoScroll = False
        picPreview.Visible = False

        Try
            Await EnsurePreviewWebViewAsync()
            Await ShowViewerPlaceholderAsync()
        Catch ex As Exception
            WriteErrorLog(ex)
            picPreview.Visible = True

            If _previewWebView IsNot Nothing Then
                _previewWebView.Visible = False
            End If
        End Try

        UpdatePageIndicators()
        UpdateActionState()

        If Not String.IsNullOrWhiteSpace(_startupPdfPath) Then
            Try
                LoadWorkingPdf(_startupPdfPath, False)
            Catch ex As Exception
                ShowFriendlyError($"Unable to open the selected PDF file: {_startupPdfPath}", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Picks the preview surface in order: the placeholder when no page is current, the bitmap
    ''' preview when the viewer is unavailable, and otherwise the viewer shell, which is only
    ''' navigated to if it is not already loaded. A changed document is reopened with openDocument;
    ''' otherwise applyView only moves to the page and scale. Any failure is logged and the bitmap
    ''' preview is used. Being an Async Sub, callers do not wait for it to finish.
    ''' </summary>
    Private Async Sub RefreshPreview()
        If _pdfDocument Is Nothing OrElse _currentSelectedIndex < 0 OrElse _currentSelectedIndex >= _pageModels.Count Then
            ClearPreviewImage()
            Await ShowViewerPlaceholderAsync()
            Return
        End If

        If Not Await TryEnsurePreviewWebViewAsync() Then
            RefreshBitmapPreviewFallback()
            Return
        End If

        Try
            Await ShowPdfViewerShellAsync()

            If String.IsNullOrWhiteSpace(EnsurePreviewPdfPath()) Then
                RefreshBitmapPreviewFallback()
                Return
            End If

            ' Built with the version the document will have once opened: when the dirty version is
            ' 3, the URI ends ?v=4 and the counter then becomes 4. When only the view is applied,
            ' the URI is not used.
            Dim documentUri = $"{ViewerHostBaseUrl}document.pdf?v={_viewerDocumentVersion + 1}"
            Dim script As String

            If _viewerDocumentDirty Then
                _viewerDocumentVersion += 1
                _viewerDocumentDirty = False
                script = $"window.PdfStudioHost.openDocument({SerializeForJavaScript(documentUri)}, {{ pageNumber: {_currentSelectedIndex + 1}, scaleValue: {SerializeForJavaScript(GetViewerScaleValue())} }});"
            Else
                script = $"window.PdfStudioHost.applyView({{ pageNumber: {_currentSelectedIndex + 1}, scaleValue: {SerializeForJavaScript(GetViewerScaleValue())} }});"
            End If

            picPreview.Visible = False

            If _previewWebView IsNot Nothing Then
                _previewWebView.Visible = True
            End If

            ' Set just before the script runs and cleared in Finally, so a pageChanged message
            ' caused by this navigation is not sent back to the thumbnails.
            _suppressViewerSelectionSync = True
            Await ExecuteViewerScriptAsync(script)
        Catch ex As Exception
            WriteErrorLog(ex)
            RefreshBitmapPreviewFallback()
        Finally
            _suppressViewerSelectionSync = False
        End Try

        UpdatePageIndicators()
    End Sub

    ''' <summary>
    ''' Turns any initialization failure into False, so callers can fall back to the bitmap preview
    ''' without handling exceptions.
    ''' </summary>
    Private Async Function TryEnsurePreviewWebViewAsync() As Task(Of Boolean)
        Try
            Await EnsurePreviewWebViewAsync()
            Return _webViewIsReady
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every caller awaits the same task, so the control and its handlers are created only once
    ''' even when several previews are requested while initialization is still running.
    ''' </summary>
    Private Async Function EnsurePreviewWebViewAsync() As Task
        If _webViewInitializationTask Is Nothing Then
            _webViewInitializationTask = InitializePreviewWebViewCoreAsync()
        End If

        Await _webViewInitializationTask
    End Function

    ''' <summary>
    ''' Creates the WebView2 control on top of the picture box, starts its browser core with the
    ''' default environment, then checks for the PdfJsViewer folder. The request filter is
    ''' registered before the handlers are attached, and the ready flag is set last, so a missing
    ''' folder or an error at any step leaves the viewer not ready.
    ''' </summary>
    Private Async Function InitializePreviewWebViewCoreAsync() As Task
        If _previewWebView Is Nothing Then
            _previewWebView = New Microsoft.Web.WebView2.WinForms.WebView2() With {
                .Dock = DockStyle.Fill,
                .Visible = True
            }
            panelPreviewHost.Controls.Add(_previewWebView)
            _previewWebView.BringToFront()
        End If

        Await _previewWebView.EnsureCoreWebView2Async(Nothing, Nothing)

        Dim root = GetViewerAssetRootPath()
        If Not Directory.Exists(root) Then
            Throw New DirectoryNotFoundException($"The offline PDF.js asset folder was not found: {root}")
        End If

        _previewWebView.CoreWebView2.Settings.AreBrowserAcceleratorKeysEnabled = True
        _previewWebView.CoreWebView2.Settings.AreDefaultContextMenusEnabled = True
        _previewWebView.CoreWebView2.Settings.IsStatusBarEnabled = False
        _previewWebView.CoreWebView2.Settings.IsZoomControlEnabled = False
        _previewWebView.CoreWebView2.AddWebResourceRequestedFilter($"{ViewerHostBaseUrl}*", CoreWebView2WebResourceContext.All)
        AddHandler _previewWebView.CoreWebView2.WebResourceRequested, AddressOf PreviewWebView_WebResourceRequested
        AddHandler _previewWebView.CoreWebView2.WebMessageReceived, AddressOf PreviewWebView_WebMessageReceived
        _webViewIsReady = True
    End Function

    Private Async Function ShowViewerPlaceholderAsync() As Task
        If Not Await TryEnsurePreviewWebViewAsync() Then
            Return
        End If

        picPreview.Visible = False

        If _previewWebView IsNot Nothing Then
            _previewWebView.Visible = True
        End If

        ' Uses pdfstudio\empty.html from the viewer folder when it exists and a built-in page
        ' otherwise. After NavigateToString the address no longer equals the shell URI, so the
        ' next RefreshPreview loads the shell again.
        Dim placeholderPath = Path.Combine(GetViewerAssetRootPath(), "pdfstudio", "empty.html")
        Dim html = If(
            File.Exists(placeholderPath),
            File.ReadAllText(placeholderPath),
            "<!doctype html><html><body style=""font-family:Segoe UI,sans-serif;padding:24px"">Open a PDF to preview it with the embedded PDF.js viewer.</body></html>")

        _previewWebView.NavigateToString(html)
    End Function

    ''' <summary>
    ''' Lets synchronous code such as ClearDocumentState show the placeholder without waiting for
    ''' it.
    ''' </summary>
    Private Async Sub ShowViewerPlaceholderFireAndForget()
        Await ShowViewerPlaceholderAsync()
    End Sub

    Private Async Function ShowPdfViewerShellAsync() As Task
        Await NavigatePreviewAsync(GetViewerShellUri())
    End Function

    ''' <summary>
    ''' Does nothing when the viewer already shows the target URI, so the page keeps its scroll and
    ''' loaded document. Otherwise it waits for NavigationCompleted through a one-shot handler that
    ''' removes itself and turns a failed navigation into an exception for the awaiting caller.
    ''' </summary>
    Private Async Function NavigatePreviewAsync(targetUri As String) As Task
        If _previewWebView Is Nothing OrElse _previewWebView.CoreWebView2 Is Nothing Then
            Return
        End If

        If String.Equals(If(_previewWebView.Source Is Nothing, String.Empty, _previewWebView.Source.AbsoluteUri), targetUri, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim navigationCompletion = New TaskCompletionSource(Of Boolean)()
        Dim handler As EventHandler(Of CoreWebView2NavigationCompletedEventArgs) = Nothing
        handler =
            Sub(sender, args)
                RemoveHandler _previewWebView.CoreWebView2.NavigationCompleted, handler

                If args.IsSuccess Then
                    navigationCompletion.TrySetResult(True)
                Else
                    navigationCompletion.TrySetException(New InvalidOperationException($"Navigation to '{targetUri}' failed with {args.WebErrorStatus}."))
                End If
            End Sub

        AddHandler _previewWebView.CoreWebView2.NavigationCompleted, handler
        _previewWebView.CoreWebView2.Navigate(targetUri)
        Await navigationCompletion.Task
    End Function

    Private Async Function ExecuteViewerScriptAsync(script As String) As Task
        If _previewWebView Is Nothing OrElse _previewWebView.CoreWebView2 Is Nothing Then
            Return
        End If

        ' The script's return value is discarded. Only completion or an exception matters to
        ' RefreshPreview.
        Await _previewWebView.CoreWebView2.ExecuteScriptAsync(script)
    End Function

End Class
