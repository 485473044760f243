' Downloads one file over TCP into a temporary file named after the target plus
' DOWNLOAD_EXTENSION, then swaps it in for the target once the server closes the connection.
' Connect resets state and starts an asynchronous connect. ConnectCallBack then starts a loop in
' which BeginReceive and ReceiveData alternate, with one read pending at a time, until a zero-byte
' read ends the transfer. The socket, the temporary file stream, the buffer and the byte count are
' shared across these callbacks. Failures go through CloseFailedTransfer.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Public Class clsFileClient
    Protected Const BUFFERSIZE As Integer = 8192
    Protected Const DOWNLOAD_EXTENSION As String = ".taltetra"
    Protected m_sock As Socket = Nothing
    Protected m_port As Integer
    Protected m_serverIP As String
    ''' <summary>
    ''' VB array bounds are inclusive, so this holds BUFFERSIZE + 1 bytes, and reads use only the
    ''' first BUFFERSIZE.
    ''' </summary>
    Protected m_buffer(BUFFERSIZE) As Byte
    Protected ServerEndpoint As IPEndPoint
    Protected m_filename As String
    Protected m_downloadName As String
    ''' <summary>
    ''' Bytes received in the current transfer. Connect resets it, and at end of stream it decides
    ''' between replacing the target and discarding the download.
    ''' </summary>
    Protected m_totalBytes As Integer
    Protected fileStream As System.IO.FileStream
    ''' <summary>
    ''' When set, the next BeginReceive shuts the socket down instead of posting another read, which
    ''' stops the download loop.
    ''' </summary>
    Public shutdownSock As Boolean = False
    Protected start As Integer = 0
    Public Sub New(ByVal port As Integer, ByVal ipAddress As String, ByVal filename As String)
        m_port = port
        m_serverIP = ipAddress
        m_filename = filename
        m_totalBytes = 0
        m_downloadName = m_filename & DOWNLOAD_EXTENSION
    End Sub
    ''' <summary>
    ''' Returns True as soon as the connect has started, not when the download finishes. It returns
    ''' False only if setup throws, for example when IPAddress.Parse rejects the server address or
    ''' the temporary file cannot be created.
    ''' </summary>
    Public Function Connect() As Boolean
        Try
            ' A repeated Connect on the same object first drops the previous socket and temporary
            ' file stream.
            If Not IsNothing(m_sock) Then
                clsLogger.Instance.AddLog("FileClient === Closing Existing Socket")
                If m_sock.Connected Then
                    m_sock.Shutdown(SocketShutdown.Both)
                    System.Threading.Thread.Sleep(10)
                End If
                m_sock.Close()
            End If
            If Not IsNothing(fileStream) Then
                fileStream.Close()
                fileStream = Nothing
            End If
            clsLogger.Instance.AddLog("FileClient === Creating Socket")
            m_sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.IP)
            clsLogger.Instance.AddLog("FileClient === Creating Endpoint")
            ServerEndpoint = New IPEndPoint(IPAddress.Parse(m_serverIP), m_port)
            m_sock.Blocking = False
            clsLogger.Instance.AddLog("FileClient === Creating socket callback")
            Dim callback As New AsyncCallback(AddressOf ConnectCallBack)
            clsLogger.Instance.AddLog("FileClient === Creating FileStream")
            ' FileMode.Create truncates any partial file left by an earlier attempt.
            fileStream = New System.IO.FileStream(m_downloadName, FileMode.Create)
            m_totalBytes = 0
            clsLogger.Instance.AddLog("FileClient === Begin Connect")
            m_sock.BeginConnect(ServerEndpoint, callback, m_sock)
            start = Environment.TickCount
        Catch ex As Exception
            clsLogger.Instance.AddLog("FileClient === Failed creating Socket connection - " & ex.ToString())
            If Not IsNothing(m_sock) Then
                If m_sock.Connected Then
                    m_sock.Shutdown(SocketShutdown.Both)
                End If
                m_sock.Close()
            End If
            If Not IsNothing(fileStream) Then
                fileStream.Close()
                fileStream = Nothing
            End If
            Return False
        End Try
        Return True
    End Function
    Private Sub ConnectCallBack(ByVal ar As IAsyncResult)
        Dim clientSocket As Socket = CType(ar.AsyncState, Socket)
        Dim retries As Integer = 0
        Try
            clsLogger.Instance.AddLog("FileClient === Connect call back recieved")
            clientSocket.EndConnect(ar)
            ' Polls at most five times, 200 ms apart, so a socket that still reports not connected
            ' gets about one second before the transfer is abandoned.
            While Not clientSocket.Connected
                retries += 1
                System.Threading.Thread.Sleep(200)
                If retries >= 5 Then
                    Exit While
                End If
            End While
            If clientSocket.Connected Then
                BeginReceive(clientSocket)
            Else
                clsLogger.Instance.AddLog("FileClient === Socket not connected")
                CloseFailedTransfer(clientSocket)
            End If
        Catch ex As Exception
            clsLogger.Instance.AddLog("FileClient === Failed on connection call back - " & ex.ToString())
            CloseFailedTransfer(clientSocket)
        End Try
    End Sub
    ''' <summary>
    ''' Closes the stream but leaves the partial temporary file on disk; the next Connect truncates
    ''' it.
    ''' </summary>
    Private Sub CloseFailedTransfer(ByVal sock As Socket)
        If Not IsNothing(fileStream) Then
            fileStream.Close()
            fileStream = Nothing
        End If
        If Not IsNothing(sock) Then
            sock.Close()
        End If
    End Sub
    Protected Sub BeginReceive(ByVal connectedSocket As Socket)
        Try
            clsLogger.Instance.AddLog("FileClient === Starting Recieve")
            If shutdownSock Then
                connectedSocket.Shutdown(SocketShutdown.Both)
            Else
                ' A read is posted only from the connect callback or after the previous chunk has
                ' been written, so two reads never fill m_buffer at once.
                connectedSocket.BeginReceive(m_buffer, 0, BUFFERSIZE, SocketFlags.None, New AsyncCallback(AddressOf ReceiveData), connectedSocket)
            End If
        Catch ex As Exception
            clsLogger.Instance.AddLog("FileClient === It Broken - " & ex.ToString())
        End Try
    End Sub
    Protected Overridable Sub ReceiveData(ByVal ar As IAsyncResult)
        Dim bytesRead As Integer
        Dim clientSocket As Socket = CType(ar.AsyncState, Socket)
        bytesRead = 0
        Try
            bytesRead = clientSocket.EndReceive(ar)
        Catch ex As Exception
            clsLogger.Instance.AddLog("FileClient === Receive failed - " & ex.ToString())
            CloseFailedTransfer(clientSocket)
            Return
        End Try
        ' A failed EndReceive ends the transfer without replacing the target.
        m_totalBytes += bytesRead
        Try
            ' For example, reads of 8192, 8192 and 3616 bytes followed by 0 write 20000 bytes to
            ' the temporary file. The zero-byte read means the server closed its side, and that
            ' ends the loop.
            If bytesRead > 0 Then
                fileStream.Write(m_buffer, 0, bytesRead)
                fileStream.Flush()
                BeginReceive(clientSocket)
            Else
                fileStream.Flush()
                fileStream.Close()
                fileStream = Nothing
                clientSocket.Shutdown(SocketShutdown.Both)
                clientSocket.Close()
                ' File.Move throws if the destination exists, so the old target is deleted first.
                If m_totalBytes > 0 AndAlso File.Exists(m_filename) Then
                    File.Delete(m_filename)
                    System.Threading.Thread.Sleep(10)
                End If
                ' If nothing arrived, the temporary file is removed as well, and the old target
                ' is kept.
                If m_totalBytes > 0 Then
                    File.Move(m_downloadName, m_filename)
                Else
                    File.Delete(m_downloadName)
                End If
            End If
        Catch ex As Exception
            clsLogger.Instance.AddLog("FileClient === Failed saving download - " & ex.ToString())
            CloseFailedTransfer(clientSocket)
        End Try
    End Sub
End Class
