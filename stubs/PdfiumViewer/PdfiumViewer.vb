' Stand-in for the PdfiumViewer library, which NuGet does not serve: the members that PdfStudio calls,
' handing the work on to the real PDFium (libpdfium.so from the bblanchon.PDFium.Linux package).

<Flags>
Public Enum PdfRenderFlags
    ''' <summary>
    ''' Only Annotations is defined in this stub, while PdfiumViewer's own PdfRenderFlags also has
    ''' other flags, such as ForPrinting and Transparent.
    ''' </summary>
    Annotations = 1
End Enum

Public Class PdfException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class PdfDocument
    Implements IDisposable

    Private Const FPDFBitmap_BGRA As Integer = 4
    Private _document As IntPtr

    Shared Sub New()
        FPDF_InitLibrary()
    End Sub

    Private Sub New(document As IntPtr)
        _document = document
        Dim sizes As New List(Of SizeF)()

        For index = 0 To FPDF_GetPageCount(document) - 1
            Dim width As Double
            Dim height As Double
            FPDF_GetPageSizeByIndex(document, index, width, height)
            sizes.Add(New SizeF(CSng(width), CSng(height)))
        Next

        PageSizes = sizes.AsReadOnly()
    End Sub

    ''' <summary>
    ''' Each page's size in points, as the page is displayed (its own /Rotate applied).
    ''' </summary>
    Public ReadOnly Property PageSizes As IList(Of SizeF)

    Public Shared Function Load(path As String) As PdfDocument
        Dim document = FPDF_LoadDocument(path, Nothing)

        If document = IntPtr.Zero Then
            Throw New PdfException($"PDFium could not open {path}: {DescribeError(FPDF_GetLastError())}")
        End If

        Return New PdfDocument(document)
    End Function

    Private Shared Function DescribeError(code As ULong) As String
        Select Case code
            Case 2
                Return "the file was not found or could not be opened."
            Case 3
                Return "the file is not a PDF or is corrupted."
            Case 4
                Return "a password is required or the password is wrong."
            Case 5
                Return "the security scheme is not supported."
            Case 6
                Return "the page was not found or its content has an error."
            Case Else
                Return $"unknown error ({code})."
        End Select
    End Function

    ''' <summary>
    ''' Renders the page into a width x height bitmap on white; dpiX and dpiY only set its resolution.
    ''' </summary>
    Public Function Render(page As Integer, width As Integer, height As Integer, dpiX As Single, dpiY As Single, flags As PdfRenderFlags) As Image
        ' This stub has no disposed check and always fills the bitmap white. PdfiumViewer throws
        ' ObjectDisposedException when Render is called after Dispose, and it leaves the
        ' background transparent when the Transparent flag is set.
        Dim pagePointer = FPDF_LoadPage(_document, page)

        If pagePointer = IntPtr.Zero Then
            Throw New PdfException($"PDFium could not load page {page + 1}: {DescribeError(FPDF_GetLastError())}")
        End If

        Dim result As New Bitmap(width, height, PixelFormat.Format32bppArgb)
        Dim data = result.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)

        Try
            Dim pdfiumBitmap = FPDFBitmap_CreateEx(width, height, FPDFBitmap_BGRA, data.Scan0, data.Stride)
            FPDFBitmap_FillRect(pdfiumBitmap, 0, 0, width, height, &HFFFFFFFFUL)
            FPDF_RenderPageBitmap(pdfiumBitmap, pagePointer, 0, 0, width, height, 0, CInt(flags))
            FPDFBitmap_Destroy(pdfiumBitmap)
        Finally
            result.UnlockBits(data)
            FPDF_ClosePage(pagePointer)
        End Try

        result.SetResolution(dpiX, dpiY)
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _document <> IntPtr.Zero Then
            FPDF_CloseDocument(_document)
            _document = IntPtr.Zero
        End If
    End Sub

    <DllImport("pdfium")>
    Private Shared Sub FPDF_InitLibrary()
    End Sub

    <DllImport("pdfium")>
    Private Shared Function FPDF_LoadDocument(<MarshalAs(UnmanagedType.LPUTF8Str)> path As String, password As String) As IntPtr
    End Function

    <DllImport("pdfium")>
    Private Shared Function FPDF_GetLastError() As ULong
    End Function

    <DllImport("pdfium")>
    Private Shared Sub FPDF_CloseDocument(document As IntPtr)
    End Sub

    <DllImport("pdfium")>
    Private Shared Function FPDF_GetPageCount(document As IntPtr) As Integer
    End Function

    <DllImport("pdfium")>
    Private Shared Function FPDF_GetPageSizeByIndex(document As IntPtr, index As Integer, ByRef width As Double, ByRef height As Double) As Integer
    End Function

    <DllImport("pdfium")>
    Private Shared Function FPDF_LoadPage(document As IntPtr, index As Integer) As IntPtr
    End Function

    <DllImport("pdfium")>
    Private Shared Sub FPDF_ClosePage(page As IntPtr)
    End Sub

    <DllImport("pdfium")>
    Private Shared Function FPDFBitmap_CreateEx(width As Integer, height As Integer, format As Integer, firstScan As IntPtr, stride As Integer) As IntPtr
    End Function

    <DllImport("pdfium")>
    Private Shared Function FPDFBitmap_FillRect(bitmap As IntPtr, left As Integer, top As Integer, width As Integer, height As Integer, color As ULong) As Integer
    End Function

    <DllImport("pdfium")>
    Private Shared Sub FPDF_RenderPageBitmap(bitmap As IntPtr, page As IntPtr, startX As Integer, startY As Integer, sizeX As Integer, sizeY As Integer, rotate As Integer, flags As Integer)
    End Sub

    <DllImport("pdfium")>
    Private Shared Sub FPDFBitmap_Destroy(bitmap As IntPtr)
    End Sub
End Class
