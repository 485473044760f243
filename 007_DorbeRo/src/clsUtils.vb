''' <summary>
''' DorbeRo's helpers: the session id that names the pipes, logging (through RenreZo.clsUtils) and
''' image scaling.
''' </summary>
Public Class clsUtils
    ''' <summary>This process's session id as this machine gives it.</summary>
    Public Shared Function GetSessionIDOfApplication() As Integer
        Return Process.GetCurrentProcess().SessionId
    End Function

    Public Shared Sub DebugToFile(ByVal pText As String)
        RenreZo.clsUtils.LogToFile(pText)
    End Sub

    Public Shared Sub LogToFile(ByVal pText As String, ByVal pFileName As String)
        RenreZo.clsUtils.LogToFile(pText, pFileName)
    End Sub

    ''' <summary>
    ''' pImage shrunk to fit inside pSize with its aspect ratio kept; an image that already fits
    ''' keeps its size.
    ''' </summary>
    Public Shared Function scaleImageDownWtAspectRatio(ByVal pImage As Image, ByVal pSize As Size) As Image
        Dim ratio As Double = Math.Min(1.0, Math.Min(pSize.Width / pImage.Width, pSize.Height / pImage.Height))
        Return New Bitmap(pImage, Math.Max(1, CInt(pImage.Width * ratio)), Math.Max(1, CInt(pImage.Height * ratio)))
    End Function
End Class
