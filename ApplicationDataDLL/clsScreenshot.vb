''' <summary>
''' Screenshots travel as the Base64 text of an image file (001's violation image).
''' </summary>
Public Class clsScreenshot

    ''' <summary>
    ''' The stream is left open: GDI+ reads from it for the image's whole life.
    ''' </summary>
    Public Shared Function Base64StringToScreenshot(ByVal pData As String) As Image
        Return Image.FromStream(New MemoryStream(Convert.FromBase64String(pData)))
    End Function

End Class
