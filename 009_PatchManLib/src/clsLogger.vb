''' <summary>
''' One shared logger, created on the first read of Instance and reused afterwards; the file client
''' and server pass every log line to AddLog.
''' </summary>
Public Class clsLogger
    Private Shared m_instance As clsLogger = Nothing
    Private Sub New()
        m_instance = Me
    End Sub
    Public Shared ReadOnly Property Instance() As clsLogger
        Get
            If m_instance Is Nothing Then
                m_instance = New clsLogger()
            End If
            Return m_instance
        End Get
    End Property
    Public Delegate Sub delegateAddLog(ByVal text As String)
    Public Sub AddLog(ByVal text As String)
    End Sub
End Class
