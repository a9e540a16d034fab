''' <summary>
''' One PDF to append in a merge, with the 1-based pages to take in the order typed. An empty list
''' means every page.
''' </summary>
Public Class PdfAppendRequest
    Public Sub New(filePath As String, pageNumbers As IList(Of Integer))
        Me.FilePath = filePath
        Me.PageNumbers = pageNumbers
    End Sub

    Public ReadOnly Property FilePath As String
    Public ReadOnly Property PageNumbers As IList(Of Integer)
End Class
