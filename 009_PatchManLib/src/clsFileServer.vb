' Serves one file to every TCP client that connects on a given port. StartServer launches a thread
' that binds to all IPv4 interfaces, listens, posts the first accept and then ends. From then on,
' OnConnect handles each connection: it streams the whole file, closes the socket and posts the
' next accept while the listen flag is still set. The next accept is posted only after a send
' finishes, so clients are served one at a time and the rest wait in the backlog.
Imports System.Net
Imports System.Net.Sockets
Public Class clsFileServer
    Protected ipEndPoint As System.Net.IPEndPoint
    Protected serverSocket As Socket
    Protected listen As Boolean = False
    Protected serverListeningThread As System.Threading.Thread
    Protected m_filename As String = ""
    Protected m_port As Integer = 0
    Protected Const NUMBEROFCONCURRENTCONNECTIONS As Integer = 100
    ''' <summary>
    ''' Only stores the port and file name; no socket exists until StartServer runs.
    ''' </summary>
    Public Sub New(ByVal port As Integer, ByVal filename As String)
        Try
            m_filename = filename
            m_port = port
        Catch ex As Exception
            If Not IsNothing(serverSocket) Then
                If serverSocket.Connected Then
                    serverSocket.Shutdown(SocketShutdown.Both)
                End If
                serverSocket.Close()
            End If
        End Try
    End Sub
    Public Sub StartServer()
        ' The flag blocks a second start while the server runs. After StopServer, a new call binds
        ' again.
        If Not listen Then
            listen = True
            serverListeningThread = New System.Threading.Thread(AddressOf StartListening)
            ' This is a foreground thread, but it ends once the first accept is posted.
            serverListeningThread.IsBackground = False
            serverListeningThread.Start()
        End If
    End Sub
    ''' <summary>
    ''' Clears the flag read by StartServer and isStarted, and closes the listening socket.
    ''' </summary>
    Public Sub StopServer()
        listen = False
        If Not IsNothing(serverSocket) Then
            serverSocket.Close()
        End If
    End Sub
    Protected Sub StartListening()
        Try
            clsLogger.Instance.AddLog("FileServer === Started Listening")
            ipEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Any, m_port)
            serverSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            serverSocket.Bind(ipEndPoint)
            serverSocket.Listen(NUMBEROFCONCURRENTCONNECTIONS)
            serverSocket.BeginAccept(New AsyncCallback(AddressOf OnConnect), serverSocket)
        Catch ex As Exception
            clsLogger.Instance.AddLog("FileServer === Start listening threw exception - " & ex.ToString())
            If Not IsNothing(serverSocket) Then
                If serverSocket.Connected Then
                    serverSocket.Shutdown(SocketShutdown.Both)
                End If
                serverSocket.Close()
            End If
        End Try
    End Sub
    Protected Overridable Sub OnConnect(ByVal newConnection As IAsyncResult)
        Dim clientSocket As Socket = Nothing
        Dim listener As Socket = CType(newConnection.AsyncState, Socket)
        Try
            ' After StopServer closes the listener, the pending accept completes here and
            ' EndAccept throws. The exception is logged, and because the flag is cleared, no new
            ' accept is posted.
            clientSocket = listener.EndAccept(newConnection)
            ' Reads m_filename for each connection, so changing FileName affects later clients.
            ' Mono's Socket.SendFile can spin after the last byte and never return (seen in the
            ' test host), so the file is copied through a NetworkStream.
            Using fileData As New System.IO.FileStream(m_filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                fileData.CopyTo(New NetworkStream(clientSocket))
            End Using
            ' The shutdown marks the end of the file, and the receiver sees it as a zero-byte
            ' read.
            clientSocket.Shutdown(SocketShutdown.Both)
        Catch ex As SocketException
        Catch ex As Exception
            clsLogger.Instance.AddLog("FileServer === Send file threw exception - " & ex.ToString())
        Finally
            If Not IsNothing(clientSocket) Then
                clientSocket.Close()
            End If
            If listen Then
                Try
                    listener.BeginAccept(New AsyncCallback(AddressOf OnConnect), listener)
                Catch ex As ObjectDisposedException
                End Try
            End If
        End Try
    End Sub
    Public Property FileName() As String
        Get
            Return m_filename
        End Get
        Set(ByVal value As String)
            m_filename = value
        End Set
    End Property
    Public Function isStarted() As Boolean
        Return listen
    End Function
End Class
