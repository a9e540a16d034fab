''' <summary>
''' One page of the working PDF as the user currently sees it.
''' </summary>
Public Class PdfPageInfo
    ''' <summary>
    ''' The page of the working file, 0-based.
    ''' </summary>
    Public Property SourcePageIndex As Integer

    ''' <summary>
    ''' The turn the user added, on top of the page's own rotation.
    ''' </summary>
    Public Property Rotation As Integer

    ''' <summary>
    ''' Maps any multiple of 90, negative ones too, to 0, 90, 180 or 270: -90 gives 270, 450 gives 90.
    ''' </summary>
    Public Shared Function NormalizeRotation(angle As Integer) As Integer
        Return ((angle Mod 360) + 360) Mod 360
    End Function
End Class
