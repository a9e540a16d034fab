' Stand-in for iText, which no registry here serves: only the exception that PdfStudio catches.
' PdfStudio.PdfProcessor raises it when a PDF that it is given can't be read.
Namespace iText.Kernel.Exceptions
    Public Class PdfException
        Inherits Exception

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
