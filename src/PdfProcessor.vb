Imports System.Drawing.Imaging
Imports System.IO
Imports iText.Kernel.Exceptions
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

''' <summary>
''' Reads and writes PDF files with PDFsharp. Each method writes a new file and leaves the files it
''' reads unchanged.
''' </summary>
Public Module PdfProcessor
    ''' <summary>
    ''' One page model per page, in order, with no added rotation: the preview already shows each
    ''' page's own rotation.
    ''' </summary>
    Public Function LoadPageInfos(filePath As String) As List(Of PdfPageInfo)
        Using document = OpenForImport(filePath)
            Return Enumerable.Range(0, document.PageCount).Select(Function(index) New PdfPageInfo With {.SourcePageIndex = index}).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Writes the given pages of the source in the given order, each turned by its own rotation plus
    ''' the rotation the user added.
    ''' </summary>
    Public Sub SavePagesAsNewPdf(sourcePath As String, pages As IEnumerable(Of PdfPageInfo), outputPath As String)
        Using source = OpenForImport(sourcePath), output As New PdfDocument()
            For Each pageInfo In pages
                Dim page = output.AddPage(source.Pages(pageInfo.SourcePageIndex))
                page.Rotate = PdfPageInfo.NormalizeRotation(page.Rotate + pageInfo.Rotation)
            Next

            output.Save(outputPath)
        End Using
    End Sub

    ''' <summary>
    ''' Writes every page of basePath, when it is not Nothing, followed by the pages of each request.
    ''' </summary>
    Public Sub MergePdfFiles(basePath As String, requests As IEnumerable(Of PdfAppendRequest), outputPath As String)
        Using output As New PdfDocument()
            If basePath IsNot Nothing Then
                AppendPages(output, New PdfAppendRequest(basePath, New List(Of Integer)()))
            End If

            For Each request In requests
                AppendPages(output, request)
            Next

            output.Save(outputPath)
        End Using
    End Sub

    Private Sub AppendPages(output As PdfDocument, request As PdfAppendRequest)
        Using source = OpenForImport(request.FilePath)
            Dim pageNumbers = If(request.PageNumbers.Count = 0, Enumerable.Range(1, source.PageCount), request.PageNumbers)

            For Each pageNumber In pageNumbers
                output.AddPage(source.Pages(pageNumber - 1))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' One page per image, and per frame of a multi-page TIFF, each page the size of its image.
    ''' </summary>
    Public Sub CreatePdfFromImages(imagePaths As IEnumerable(Of String), outputPath As String)
        Using output As New PdfDocument()
            For Each imagePath In imagePaths
                For Each pageImage In LoadImages(imagePath)
                    Using pageImage
                        Dim page = output.AddPage()
                        page.Width = XUnit.FromPoint(pageImage.PointWidth)
                        page.Height = XUnit.FromPoint(pageImage.PointHeight)

                        Using graphics = XGraphics.FromPdfPage(page)
                            graphics.DrawImage(pageImage, 0, 0, pageImage.PointWidth, pageImage.PointHeight)
                        End Using
                    End Using
                Next
            Next

            output.Save(outputPath)
        End Using
    End Sub

    ''' <summary>
    ''' PDFsharp reads most JPEG, PNG and BMP files itself but refuses TIFF and some others (RLE or
    ''' OS/2 BMP, 1- or 2-bit PNG, CMYK JPEG), so System.Drawing reads those and hands each frame on as
    ''' BMP, which keeps the frame's resolution: 96 DPI where the file gives none.
    ''' </summary>
    Private Iterator Function LoadImages(imagePath As String) As IEnumerable(Of XImage)
        Dim extension = Path.GetExtension(imagePath).ToLowerInvariant()

        If extension <> ".tif" AndAlso extension <> ".tiff" Then
            Dim pdfSharpImage As XImage = Nothing

            Try
                pdfSharpImage = XImage.FromFile(imagePath)
            Catch ex As InvalidOperationException
            End Try

            If pdfSharpImage IsNot Nothing Then
                Yield pdfSharpImage
                Return
            End If
        End If

        Using picture = Image.FromFile(imagePath)
            For frame = 0 To picture.GetFrameCount(FrameDimension.Page) - 1
                picture.SelectActiveFrame(FrameDimension.Page, frame)

                Using frameBitmap As New Bitmap(picture)
                    frameBitmap.SetResolution(If(picture.HorizontalResolution > 0, picture.HorizontalResolution, 96), If(picture.VerticalResolution > 0, picture.VerticalResolution, 96))
                    Dim bmpStream As New MemoryStream()
                    frameBitmap.Save(bmpStream, ImageFormat.Bmp)
                    bmpStream.Position = 0
                    Yield XImage.FromStream(bmpStream)
                End Using
            Next
        End Using
    End Function

    ''' <summary>
    ''' Opens a PDF for page import. A file that can't be read raises iText's PdfException, which the
    ''' merge reports as a malformed or protected PDF.
    ''' </summary>
    Private Function OpenForImport(filePath As String) As PdfDocument
        Try
            Return PdfReader.Open(filePath, PdfDocumentOpenMode.Import)
        Catch ex As Exception
            Throw New PdfException($"Unable to read {Path.GetFileName(filePath)}: {ex.Message}", ex)
        End Try
    End Function
End Module
