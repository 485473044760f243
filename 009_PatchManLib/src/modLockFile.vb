Enum ReadOrWrite
    Read
    WriteNew
    WriteAppend
End Enum
''' <summary>
''' Every call shares one lock object, so all reads and writes are serialised across every file, not
''' per file.
''' </summary>
Module modLockFile
    Dim m_LockObject As New Object
    Private Structure TimedLock
        Implements IDisposable
        Private target As Object
        Public Shared Function Lock(ByVal p_LockObject As Object) As TimedLock
            ' Default wait is 10 seconds.
            Return TimedLock.Lock(p_LockObject, 10)
        End Function
        Public Shared Function Lock(ByVal p_LockObject As Object, ByVal p_TimeoutInSeconds As Double) As TimedLock
            If (p_LockObject Is Nothing) Then
                Return Nothing
            End If
            Dim result As New TimedLock(p_LockObject)
            ' A timeout throws LockTimeoutException. ReadToOrWriteToTextFile catches it, so a read
            ' returns "" and a write passes it on, without touching the file.
            If (Not System.Threading.Monitor.TryEnter(p_LockObject, System.TimeSpan.FromSeconds(p_TimeoutInSeconds))) Then
                Throw New LockTimeoutException()
            Else
                Return result
            End If
        End Function
        Private Sub New(ByVal o As Object)
            Try
                target = o
            Catch ex As Exception
            End Try
        End Sub
        Public Sub Dispose() Implements System.IDisposable.Dispose
            Try
                ' Exits only the object that Lock entered, and the Using block in
                ' ReadToOrWriteToTextFile calls this on every path.
                If (Not (target) Is Nothing) Then
                    System.Threading.Monitor.[Exit](target)
                End If
                System.GC.SuppressFinalize(Me)
            Catch ex As Exception
            End Try
        End Sub
    End Structure
    Private Class LockTimeoutException
        Inherits System.Exception
        Public Sub New()
            MyBase.New("Timeout waiting for lock")
        End Sub
    End Class
    ''' <summary>
    ''' A failed read (lock timeout, missing file, IO error) returns "". A failed write throws, and a
    ''' successful write returns "".
    ''' With p_ReadFirstLine a read returns only the first line, or Nothing for an empty file.
    ''' WriteNew overwrites the file, WriteAppend creates it if it is missing, and both add a line
    ''' terminator.
    ''' </summary>
    Public Function ReadToOrWriteToTextFile(ByVal p_FileName As String, ByVal p_DataToSave As String, ByVal p_Operation As ReadOrWrite, Optional ByVal p_ReadFirstLine As Boolean = False) As String
        Dim FileContents As String = ""
        Try
            Using fileLock As TimedLock = TimedLock.Lock(m_LockObject)
                Select Case p_Operation
                    Case ReadOrWrite.Read
                        Using TextReader As System.IO.TextReader = System.IO.TextReader.Synchronized(System.IO.File.OpenText(p_FileName))
                            If p_ReadFirstLine = True Then
                                FileContents = TextReader.ReadLine
                            Else
                                FileContents = TextReader.ReadToEnd
                            End If
                        End Using
                    Case ReadOrWrite.WriteAppend
                        Using tw As System.IO.TextWriter = System.IO.TextWriter.Synchronized(System.IO.File.AppendText(p_FileName))
                            tw.WriteLine(p_DataToSave)
                            tw.Flush()
                        End Using
                    Case ReadOrWrite.WriteNew
                        Using tw As System.IO.TextWriter = System.IO.TextWriter.Synchronized(System.IO.File.CreateText(p_FileName))
                            tw.WriteLine(p_DataToSave)
                            tw.Flush()
                        End Using
                End Select
            End Using
        Catch ex As Exception
            If p_Operation <> ReadOrWrite.Read Then
                Throw
            End If
        End Try
        Return FileContents
    End Function
End Module
