' Runs a local named-pipe server that answers short text requests, and a matching client that
' sends them. Both sides use System.IO.Pipes streams, reached through Win32-shaped helper
' functions keyed by integer handles in a shared table. StartPipe launches a fixed number of
' listener threads; each creates a server instance, blocks until a client connects, hands the
' connection to its own reader thread, then loops for the next client. The reader takes one UTF-8
' request, passes it to ParsePipeCommand, writes the reply and closes the handle, while a
' five-second timer prunes finished clients from a list guarded by TimedLock.
' SendMessageToPipeServer does the client side on a worker thread, and StopPipe sets a stop flag,
' then sends empty connects to wake blocked listeners before closing the remaining clients.
Imports System.IO.Pipes
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading.Thread
Imports DorbeRo.modMain
Imports System.Timers


Public Class clsNamedPipes

#Region " Windows API "
    ' The Win32 pipe calls below are not to be had off Windows. Each one that the class calls is
    ' kept by name over System.IO.Pipes in byte mode (message mode and WaitForPipeDrain throw on
    ' Mono); a handle is a key into s_Pipes, -1 meaning none.
    Private Shared s_Pipes As New Dictionary(Of Integer, PipeStream)
    ''' <summary>
    ''' Last handle handed out; AddPipe increments it before use, so the first handle is 1 and
    ''' handles rise by one per pipe, never reaching the -1 that means none.
    ''' </summary>
    Private Shared s_LastHandle As Integer = 0

    ''' <summary>
    ''' The increment and the insert share one lock, so two listener threads creating pipes at once
    ''' get different handles.
    ''' </summary>
    Private Shared Function AddPipe(ByVal pStream As PipeStream) As Integer
        SyncLock s_Pipes
            s_LastHandle += 1
            s_Pipes(s_LastHandle) = pStream
            Return s_LastHandle
        End SyncLock
    End Function

    ''' <summary>
    ''' Gives Nothing for an unknown or already closed handle; WriteFile, ReadFile and
    ''' TransactNamedPipe use the result directly, so they expect a live handle.
    ''' </summary>
    Private Shared Function Pipe(ByVal pHandle As Integer) As PipeStream
        SyncLock s_Pipes
            Return If(s_Pipes.ContainsKey(pHandle), s_Pipes(pHandle), Nothing)
        End SyncLock
    End Function

    ''' <summary>
    ''' System.IO.Pipes takes the bare pipe name, so the prefix that StartPipe and the client thread
    ''' add is removed; for example \\.\pipe\Foo becomes Foo.
    ''' </summary>
    Private Shared Function BareName(ByVal pPipeName As String) As String
        Return pPipeName.Replace("\\.\pipe\", "")
    End Function
    Private Const SECURITY_DESCRIPTOR_REVISION As Integer = 1
    Private Const SECURITY_DESCRIPTOR_MIN_LENGTH As Integer = 20
    Private Const GPTR As Long = &H40



    ''' <summary>Windows security descriptors have no place here: 0, so the pipe keeps the default security.</summary>
    Private Shared Function ConvertStringSecurityDescriptorToSecurityDescriptor(ByRef StringSecurityDescriptor As String,
                                                                             ByVal StringSDRevision As Integer,
                                                                             ByRef SecurityDescriptor As IntPtr,
                                                                             ByRef SecurityDescriptorSize As Integer) As Integer
        Return 0
    End Function

    Private Declare Function InitializeSecurityDescriptor Lib "advapi32.dll" (ByVal pSecurityDescriptor As Integer,
                                                              ByVal dwRevision As Integer) As Integer

    Private Declare Function SetSecurityDescriptorDacl Lib "advapi32.dll" (ByVal pSecurityDescriptor As Integer,
                                                           ByVal bDaclPresent As Boolean,
                                                           ByVal pDacl As Integer,
                                                           ByVal bDaclDefaulted As Boolean) As Integer

    Private Declare Function GlobalAlloc Lib "kernel32" (ByVal wFlags As Integer,
                                             ByVal dwBytes As Integer) As Integer

    Private Declare Function GlobalFree Lib "kernel32" (ByVal hMem As Integer) As Integer

    'Structures
    Private Structure SECURITY_ATTRIBUTES
        ''' <summary>
        ''' Filled in ListenForClients and passed to CreateNamedPipe, which builds the server stream
        ''' from the pipe name alone and does not read these fields.
        ''' </summary>
        Public nLength As Integer
        Public lpSecurityDescriptor As IntPtr
        Public bInheritHandle As Integer
    End Structure

    'Constants
    Private Const PIPE_ACCESS_DUPLEX As Short = 3
    Private Const PIPE_READMODE_MESSAGE As Short = 2
    Private Const PIPE_TYPE_MESSAGE As Short = 4
    Private Const PIPE_WAIT As Short = 0
    Private Const FILE_FLAG_WRITE_THROUGH As Integer = &H80000000
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = &H3
    Private Const FILE_SHARE_READ As Integer = &H1
    Private Const FILE_SHARE_WRITE As Integer = &H2
    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Private Const FILE_FLAG_NO_BUFFERING As Integer = &H20000000
    Private Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    ''' <summary>
    ''' This and ERROR_FILE_NOT_FOUND choose the retry branch in SendMessageToPipeServerThread after
    ''' CreateFile gives -1.
    ''' </summary>
    Private Const ERROR_PIPE_BUSY As Integer = 231
    Private Const ERROR_PIPE_CONNECTED As Integer = &H217
    Private Const ERROR_FILE_NOT_FOUND As Integer = 2


    ''' <summary>
    ''' Read once per instance; ListenForClients uses a major version below 6 to pick which
    ''' descriptor string it passes on.
    ''' </summary>
    Private m_WindowsVersion As Integer = System.Environment.OSVersion.Version.Major

    'Functions
    Private Shared Function CreateNamedPipe(ByVal lpName As String,
                                                     ByVal dwOpenMode As Integer,
                                                     ByVal dwPipeMode As Integer,
                                                     ByVal nMaxInstances As Integer,
                                                     ByVal nOutBufferSize As Integer,
                                                     ByVal nInBufferSize As Integer,
                                                     ByVal nDefaultTimeOut As Integer,
                                                     ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES) As Integer
        ' Of the arguments only the name is used. Allowing the maximum number of server instances
        ' lets each listener thread hold its own instance of the same name. A constructor failure
        ' propagates to ListenForClients, which logs it and ends that listener, so -1 is not
        ' returned from here.
        Return AddPipe(New NamedPipeServerStream(BareName(lpName), PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances, PipeTransmissionMode.Byte, PipeOptions.WriteThrough))
    End Function


    Private Shared Function ConnectNamedPipe(ByVal hNamedPipe As Integer,
                                                  ByVal lpOverlapped As Integer) As Integer
        ' Blocks the listener thread until a client connects; StopPipe relies on this by
        ' connecting with an empty message so a blocked listener wakes and sees m_StopPipe. The
        ' result is 1 unless the wait throws.
        CType(Pipe(hNamedPipe), NamedPipeServerStream).WaitForConnection()
        Return 1
    End Function

    Private Shared Function CloseHandle(ByVal hObject As Integer) As Integer
        ' Looked up first so a handle that is already closed returns 0 without touching the table;
        ' CloseThisHandle then leaves its handle variable unchanged.
        Dim stream As PipeStream = Pipe(hObject)
        If stream Is Nothing Then Return 0
        SyncLock s_Pipes
            s_Pipes.Remove(hObject)
        End SyncLock
        ' Disposing after the lock is released keeps other threads' handle lookups from waiting on
        ' the dispose.
        stream.Dispose()
        Return 1
    End Function

    Private Shared Function WriteFile(ByVal hFile As Integer,
                                             ByVal lpBuffer() As Byte,
                                            ByVal nNumberOfBytesToWrite As Integer,
                                             ByRef lpNumberOfBytesWritten As Integer,
                                             ByVal lpOverlapped As Integer) As Integer
        ' The whole count is written in one call and reported as written; failures arrive as
        ' exceptions, not as a 0 result.
        Pipe(hFile).Write(lpBuffer, 0, nNumberOfBytesToWrite)
        lpNumberOfBytesWritten = nNumberOfBytesToWrite
        Return 1
    End Function

    Private Shared Function ReadFile(ByVal hFile As Integer,
                                           ByVal lpBuffer() As Byte,
                                          ByVal nNumberOfBytesToRead As Integer,
                                           ByRef lpNumberOfBytesRead As Integer,
                                           ByVal lpOverlapped As Integer) As Integer
        ' One Read, which returns once some bytes are there and 0 after the other end closes; the
        ' result is 1 whenever it does not throw, so callers that test for 0 only see success.
        lpNumberOfBytesRead = Pipe(hFile).Read(lpBuffer, 0, nNumberOfBytesToRead)
        Return 1
    End Function

    ''' <summary>0, as in Win32, where the client has already gone.</summary>
    Private Shared Function FlushFileBuffers(ByVal hFile As Integer) As Integer
        ' For a closed handle Pipe gives Nothing, the flush throws and the catch turns that into
        ' 0; CloseThisHandle ignores the result and still closes.
        Try
            Pipe(hFile).Flush()
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>CloseHandle ends the connection with the stream.</summary>
    Private Shared Function DisconnectNamedPipe(ByVal hNamedPipe As Integer) As Integer
        Return 1
    End Function

    Private Declare Function CallNamedPipe Lib "kernel32" Alias "CallNamedPipeA" (ByVal lpNamedPipeName As String,
                                                   ByRef lpInBuffer As Byte,
                                                  ByVal nInBufferSize As Integer,
                                                   ByRef lpOutBuffer As Byte,
                                                  ByVal nOutBufferSize As Integer,
                                                   ByRef lpBytesRead As Integer,
                                                  ByVal nTimeOut As Integer) As Integer


    ''' <summary>Writes the message, then reads the reply until the server closes or lpOutBuffer is full.</summary>
    Private Shared Function TransactNamedPipe(ByVal hFile As Integer,
                                                       ByVal lpInBuffer() As Byte,
                                                       ByVal nInBufferSize As Integer,
                                                       ByVal lpOutBuffer() As Byte,
                                                       ByVal nOutBufferSize As Integer,
                                                       ByRef lpBytesRead As Integer,
                                                       ByVal lpOverlapped As Integer) As Integer
        Dim stream As PipeStream = Pipe(hFile)
        stream.Write(lpInBuffer, 0, nInBufferSize)
        lpBytesRead = 0
        ' Starting at -1 lets the first read run. The loop stops on a read of 0, which comes when
        ' the server closes after replying, or when the buffer is full; a 4-byte reply into a
        ' 65536-byte buffer reads 4, then 0, leaving lpBytesRead at 4.
        Dim count As Integer = -1
        While count <> 0 AndAlso lpBytesRead < nOutBufferSize
            ' Each read fills from the current offset, so chunks land one after another; a reply
            ' longer than nOutBufferSize is cut at that length.
            count = stream.Read(lpOutBuffer, lpBytesRead, nOutBufferSize - lpBytesRead)
            lpBytesRead += count
        End While
        Return 1
    End Function

    ''' <summary>The pipes stay in byte mode.</summary>
    Private Shared Function SetNamedPipeHandleState(ByVal lpNamedPipeName As Integer,
                                                    ByRef lpMode As Integer,
                                                    ByVal lpMaxCollectionCount As Integer,
                                                    ByVal lpCollectDataTimeout As Integer) As Integer
        Return 1
    End Function

    ''' <summary>Waits the time out; CreateFile then tries again.</summary>
    Private Shared Function WaitNamedPipe(ByVal lpNamedPipeName As String,
                                          ByVal nTimeOut As Integer) As Integer
        Thread.Sleep(nTimeOut)
        Return 1
    End Function

    ''' <summary>Connects a client to the named pipe; -1 when no server answers within 10 ms.</summary>
    Private Shared Function CreateFile(ByRef lpFileName As String,
                                          ByVal dwDesiredAccess As Integer,
                                          ByVal dwShareMode As Integer,
                                          ByVal lpSecurityAttributes As IntPtr,
                                          ByVal dwCreationDisposition As Integer,
                                          ByVal dwFlagsAndAttributes As Integer,
                                          ByVal hTemplateFile As IntPtr) As Integer
        ' Connects to a server on the local machine. The caller retries in its own loop, so each
        ' try waits only 10 ms, and a failed try disposes the unconnected stream before returning
        ' -1.
        Dim client As New NamedPipeClientStream(".", BareName(lpFileName), PipeDirection.InOut)
        Try
            client.Connect(10)
        Catch ex As Exception
            client.Dispose()
            Return -1
        End Try
        ' Only a connected stream enters the handle table.
        Return AddPipe(client)
    End Function
#End Region

#Region " Private internal only class/structures "
    Public Class PipeClient
        Public sessionID As Integer = -1
        ''' <summary>
        ''' Key into s_Pipes; CloseThisHandle sets it to -1 after closing, so later closes of the
        ''' same client skip it.
        ''' </summary>
        Public handle As Integer = -1
        ''' <summary>
        ''' Uptime in modMain.SystemUpTime units when the object is created; the stuck-client timer
        ''' compares it with the current uptime.
        ''' </summary>
        Public connectionTime As ULong = modMain.SystemUpTime
        ''' <summary>
        ''' Thread running ProcessPipeMessage for this client; the timer drops an old client only
        ''' after this thread has ended, and StopPipe aborts it if it is still alive.
        ''' </summary>
        Public ReadThread As Thread = Nothing
    End Class

    ''' <summary>
    ''' Meant for Using blocks: Lock enters the monitor or throws, and Dispose at the end of the
    ''' block exits it, so the lock is released even when the block throws.
    ''' </summary>
    Private Structure TimedLock

        Implements IDisposable

        ''' <summary>
        ''' Object whose monitor is held; Nothing when Lock was given Nothing, and Dispose then does
        ''' nothing.
        ''' </summary>
        Private target As Object

        Public Shared Function Lock(ByVal p_LockObject As Object) As TimedLock
            Return Lock(p_LockObject, 10)
        End Function

        Public Shared Function Lock(ByVal p_LockObject As Object, ByVal p_TimeoutInSeconds As Double) As TimedLock
            ' Exit Function returns the default structure with no target, so a Using on Nothing
            ' runs its block without any lock.
            If p_LockObject Is Nothing Then
                Exit Function
            End If
            ' Built before TryEnter but returned only once the monitor is held, so on a timeout no
            ' Dispose runs and Monitor.Exit is never called for a lock that was not taken.
            Dim l_TimedLock As New TimedLock(p_LockObject)
            ' FromSeconds accepts fractions: 0.5 waits half a second and the default overload
            ' waits 10.
            If Not System.Threading.Monitor.TryEnter(p_LockObject, System.TimeSpan.FromSeconds(p_TimeoutInSeconds)) Then
                'Timeout
                Throw New LockTimeoutException
            End If
            Return l_TimedLock
        End Function

        Private Sub New(ByVal o As Object)
            Try
                target = o
            Catch ex As Exception

            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If target IsNot Nothing Then
                    ' Monitor.Exit must run on the thread that entered; each Using in this class
                    ' disposes on the thread that called Lock.
                    Monitor.Exit(target)
                End If

                System.GC.SuppressFinalize(Me)
            Catch ex As Exception

            End Try
        End Sub

    End Structure

    ''' <summary>
    ''' Thrown by TimedLock.Lock on timeout; the general catch blocks of the callers absorb it,
    ''' logging it only in SendMessageToPipeServer.
    ''' </summary>
    Private Class LockTimeoutException
        Inherits Exception

        Public Sub New()
            MyBase.New("Timeout waiting for lock")
        End Sub

    End Class

#End Region

    Public Delegate Sub ErrorOccuredHandler(ByVal strException As String)
    ''' <summary>
    ''' Raised by LogError with the exception text, on whichever thread hit the error, often a
    ''' listener, reader or worker thread.
    ''' </summary>
    Public Event ErrorOccured As ErrorOccuredHandler
    Public Delegate Sub PipeStoppedListeningHandler(ByVal bPipeStoppedByApplicationExit As Boolean)
    ''' <summary>
    ''' Raised when a listener thread ends; True when m_StopPipe was set, False when it stopped
    ''' after an error or a failed connect.
    ''' </summary>
    Public Event PipeStoppedListening As PipeStoppedListeningHandler
    ''' <summary>
    ''' Size of every read buffer and the unit SendMessageBackToClient uses to decide on a trailing
    ''' zero byte.
    ''' </summary>
    Public Const BUFFER_SIZE As Integer = 65536

    ''' <summary>
    ''' Expects "COMMAND" &amp; ChrW(1) &amp; fields separated by ChrW(1). Returns "FALSE" if
    ''' handling throws, otherwise "True", so the reply is never empty. A program with commands of
    ''' its own (004) overrides it.
    ''' </summary>
    Protected Overridable Function ParsePipeCommand(ByVal pPipeData As String) As String
        Try
            Dim strPipeCommand As String = ""
            Dim strPipeVariable As String = ""
            Dim intIndex As Integer = 0
            ' An index of 0 or -1 (separator first or missing) skips all handling and still
            ' answers True. For example "LOCK" & ChrW(1) & "a" & ChrW(1) & "b" gives command LOCK,
            ' field text "a" & ChrW(1) & "b" and strvalue {"a", "b"}.
            intIndex = pPipeData.IndexOf(ChrW(1))
            If intIndex > 0 Then
                strPipeCommand = pPipeData.Substring(0, intIndex)
                strPipeVariable = pPipeData.Substring(intIndex + 1, pPipeData.Length - intIndex - 1)
                Dim strvalue() As String = strPipeVariable.Split(ChrW(1))
                ' A command not listed here falls through and is still answered True.
                Select Case strPipeCommand
                    Case "NETAVAILCHG"
                        ' CType accepts "True", "False" or numeric text; other text throws and the
                        ' reply becomes FALSE.
                        modMain.isNetworkAvailble = CType(strvalue(0), Boolean)
                    Case "BEGINBROADCAST"
                        ' The lock keeps the check and creation of thisParent to one thread when
                        ' several readers get commands together; DoAction then runs outside the
                        ' lock with the whole field text.
                        SyncLock m_ParsePipeLockObject
                            If thisParent Is Nothing Then
                                thisParent = New frmUtilsParent
                            End If
                        End SyncLock
                        thisParent.DoAction(strPipeCommand, strPipeVariable)
                    ' Accepted and answered True with no action.
                    Case "ENDBROADCAST"
                    Case "SHOWAUP"
                        SyncLock m_ParsePipeLockObject
                            If thisParent Is Nothing Then
                                thisParent = New frmUtilsParent
                            End If
                        End SyncLock
                        thisParent.DoAction(strPipeCommand, strPipeVariable)
                    Case "LOCK"
                        SyncLock m_ParsePipeLockObject
                            If thisParent Is Nothing Then
                                thisParent = New frmUtilsParent
                            End If
                        End SyncLock
                        thisParent.DoAction(strPipeCommand, strPipeVariable)
                    Case "UNLOCK"
                        SyncLock m_ParsePipeLockObject
                            If thisParent Is Nothing Then
                                thisParent = New frmUtilsParent
                            End If
                        End SyncLock
                        thisParent.DoAction(strPipeCommand, strPipeVariable)

                End Select

            End If

        Catch ex As Exception
            Return "FALSE"
        End Try
        Return "True"
    End Function
#Region " Private Variables "
    ''' <summary>
    ''' Full name with the \\.\pipe\ prefix, set by StartPipe and used by StopPipe to reach its own
    ''' listeners.
    ''' </summary>
    Private m_pipeName As String
    ''' <summary>
    ''' One slot per listener; StartPipe fills empty or finished slots, so the length caps how many
    ''' listeners run.
    ''' </summary>
    Private listenThreads() As Thread
    ''' <summary>
    ''' Set when StartPipe starts a listener and cleared at the end of StopPipe; StopPipe does
    ''' nothing while it is False.
    ''' </summary>
    Private m_running As Boolean
    ''' <summary>
    ''' Clients being served; every access goes through TimedLock on the list itself.
    ''' </summary>
    Private m_pipeClients As List(Of PipeClient)
    ''' <summary>
    ''' Checked by each listener after a client connects; set by StopPipe, cleared by StartPipe.
    ''' </summary>
    Private m_StopPipe As Boolean = False
    ''' <summary>
    ''' Created with a 5000 ms interval; started when a client is registered and stopped by its own
    ''' handler once the list is empty.
    ''' </summary>
    Private WithEvents m_TmrCheckIfClientStreamIsStuck As System.Timers.Timer
    Private m_ParsePipeLockObject As New Object
#End Region

#Region " Private Internal Class functions "

    Private m_PipeInstancesToCreate As Integer = 0
    ''' <summary>
    ''' One is taken off the count because ReDim takes an upper bound, so 3 gives slots 0 to 2; a
    ''' value of 0 is kept and still gives one slot. The timer is created here but not started.
    ''' </summary>
    Public Sub New(ByRef pRefTaltetraServerObject As Object, ByVal pPipeInstancesToCreate As Integer)
        m_PipeInstancesToCreate = pPipeInstancesToCreate
        If pPipeInstancesToCreate > 0 Then
            m_PipeInstancesToCreate = m_PipeInstancesToCreate - 1
        End If
        ReDim listenThreads(m_PipeInstancesToCreate)
        m_pipeClients = New List(Of PipeClient)
        m_TmrCheckIfClientStreamIsStuck = New System.Timers.Timer(5000)
    End Sub

    Private Sub ListenForClients()
        Dim SDRevision As Integer = 1
        Dim SDSize As Integer = SECURITY_DESCRIPTOR_MIN_LENGTH
        ' Chosen by Windows major version below;
        ' ConvertStringSecurityDescriptorToSecurityDescriptor returns 0 for either string, which
        ' leaves SD at IntPtr.Zero.
        Dim sPermList As String = "S:(ML;;NW;;;LW)"
        Dim sDacl As String = "D:(D;;GA;;;NU)(A;;GA;;;SY)(A;;GA;;;BA)(A;;GA;;;SU)(A;;GA;;;OW)"
        Dim SA As New SECURITY_ATTRIBUTES
        Dim temp As Integer
        Dim SD As IntPtr = IntPtr.Zero
        Dim TempBuffer As IntPtr = IntPtr.Zero
        Dim lJustThenBuildNumber As Integer = 0
        Dim PipeHandle As Integer = -1
        Try

            'Need to set its security attributes to allow the service and this user to connect
            SA = New SECURITY_ATTRIBUTES
            If m_WindowsVersion < 6 Then 'Not Vista or higher
                temp = ConvertStringSecurityDescriptorToSecurityDescriptor(sDacl, SDRevision, SD, 0)
            Else 'Vista+
                temp = ConvertStringSecurityDescriptorToSecurityDescriptor(sPermList & sDacl, SDRevision, SD, 0)
            End If
            If temp <> 1 Then
                'Fall back to the default security of the process token
                SD = IntPtr.Zero
            End If

            ' Marshal.SizeOf gives the unmanaged size of the structure, the value nLength carries.
            SA.nLength = Marshal.SizeOf(SA)
            SA.bInheritHandle = 0
            SA.lpSecurityDescriptor = SD
            Dim lOpenMode As Integer
            Dim lPipeMode As Integer
            Dim bConnected As Boolean
            lOpenMode = FILE_FLAG_WRITE_THROUGH Or PIPE_ACCESS_DUPLEX
            ' Message mode, which the byte-mode CreateNamedPipe above does not take: a short read
            ' ends a message.
            lPipeMode = PIPE_TYPE_MESSAGE Or PIPE_READMODE_MESSAGE Or PIPE_WAIT
' Each pass makes a fresh server instance, since the connected one now belongs to the reader
' thread that serves it.
L_Again:
            ' The instance count, buffer sizes and timeout are passed in Win32 form, but the
            ' managed CreateNamedPipe uses only the name; a value other than -1 is a live handle.
            PipeHandle = CreateNamedPipe(m_pipeName, lOpenMode, lPipeMode, 255, BUFFER_SIZE, BUFFER_SIZE, 500, SA)
            If PipeHandle <> -1 Then
                'This makes the calling thread will be blocked until a client process connects to the pipe using the CreateFile or CallNamedPipe function
                Dim lConnectResult As Integer = ConnectNamedPipe(PipeHandle, 0)
                ' Only matters when the result is 0, which this ConnectNamedPipe does not return;
                ' a failed wait throws into the catch instead.
                Dim lLastError As Integer = Marshal.GetLastWin32Error
                bConnected = False
                If lConnectResult = 0 Then
                    'The function returns zero if there is an error. The GetLastError function will be set to either ERROR_PIPE_CONNECTED (535) if a client connected before this function was called, or ERROR_NO_DATA (232),
                    If lLastError = ERROR_PIPE_CONNECTED Then
                        bConnected = True
                    Else
                        bConnected = False
                    End If
                Else
                    bConnected = True
                End If
                If Not bConnected Then
                    'The function returns nonzero if a client connects to the named pipe.
                    CloseHandle(PipeHandle)
                    GoTo L_exit
                End If

                ' A connect made by StopPipe to wake this thread ends here: the instance is closed
                ' without a reader and the listener exits.
                If m_StopPipe Then
                    CloseHandle(PipeHandle)
                    GoTo L_exit
                End If


                ' Starting the reader while the list lock is held means its final Remove, which
                ' takes the same lock, waits until the Add below, so a fast client leaves no stale
                ' entry.
                Using l_TimedLock As TimedLock = TimedLock.Lock(m_pipeClients)
                    Dim pipeClient As PipeClient = New PipeClient
                    pipeClient.handle = PipeHandle
                    pipeClient.ReadThread = New Thread(AddressOf ProcessPipeMessage)
                    pipeClient.ReadThread.IsBackground = True
                    pipeClient.ReadThread.Start(pipeClient)
                    ' Starting a running timer has no effect; its handler stops it again when the
                    ' list empties.
                    m_TmrCheckIfClientStreamIsStuck.Start()
                    m_pipeClients.Add(pipeClient)

                End Using
                GoTo L_Again 'Here we need to create another pipe instance for listenning for the next client
            End If

        Catch ex As Exception
            ' Any exception, such as a lock timeout or a failed create, ends this listener after
            ' logging; StartPipe can later refill its slot.
            LogError(ex)
        End Try
L_exit:
        'Free allocated space
        Try
            ' SD is freed only when it is not IntPtr.Zero, which is the case whenever conversion
            ' gave a result other than 1.
            If SD <> IntPtr.Zero Then
                Marshal.FreeHGlobal(SD)
                SD = IntPtr.Zero
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

        Try
            ' Handlers learn whether the stop was asked for (True) or the listener ended on its
            ' own (False).
            RaiseEvent PipeStoppedListening(m_StopPipe)
        Catch ex As Exception
            'Don round not being able to rais event
        End Try

    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread every five seconds while started, so it touches m_pipeClients
    ''' only under TimedLock.
    ''' </summary>
    Private Sub m_TmrCheckIfClientStreamIsStuck_Elapsed(sender As Object, e As ElapsedEventArgs) Handles m_TmrCheckIfClientStreamIsStuck.Elapsed
        Try
            'Here we need to check if the connection is still alive if not  close and remove it
            Dim lCurrentScreenUpTime As ULong = modMain.SystemUpTime
            Dim z As Integer
            Using mPipeClientLock As TimedLock = TimedLock.Lock(m_pipeClients)
                ' Stopping here keeps the timer idle until ListenForClients registers the next
                ' client.
                If m_pipeClients.Count = 0 Then
                    m_TmrCheckIfClientStreamIsStuck.Stop()
                    Exit Sub
                End If
                ' Walking from the end keeps the indices of unvisited entries valid after
                ' RemoveAt.
                For z = m_pipeClients.Count - 1 To 0 Step -1
                    If m_pipeClients(z) Is Nothing Then
                        m_pipeClients.RemoveAt(z)
                        Continue For
                    End If
                    ' Clamping avoids an unsigned subtraction below zero, which throws
                    ' OverflowException; connectionTime 100 with uptime 90 becomes 90, giving an
                    ' age of 0.
                    If m_pipeClients(z).connectionTime > lCurrentScreenUpTime Then
                        m_pipeClients(z).connectionTime = lCurrentScreenUpTime
                    End If
                    ' An entry older than 15 uptime units is dropped only if its reader thread has
                    ' ended; a reader still running stays listed.
                    If lCurrentScreenUpTime - m_pipeClients(z).connectionTime > 15 Then
                        'Connection could be terminated as well so in that case we need to remove it from my collection as well.
                        If Not m_pipeClients(z).ReadThread.IsAlive Then
                            Try
                                'finally lets remove all 
                                m_pipeClients.RemoveAt(z)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Next

            End Using

        Catch ex As Exception

        End Try

    End Sub
    Public ReadOnly Property PipeThreadAlive() As Boolean
        Get
            If NumberOfThreadsListening() > 0 Then
                Return True
            Else

                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Counts live threads among the slots, skipping never-used ones; StartPipe compares the count
    ''' with the slot count and StopPipe polls it.
    ''' </summary>
    Private Function NumberOfThreadsListening() As Integer
        Dim intNumberOfThreadsListening As Integer = 0
        For i As Integer = 0 To listenThreads.Length - 1
            If listenThreads(i) Is Nothing Then
                Continue For
            End If
            If listenThreads(i).IsAlive Then
                intNumberOfThreadsListening += 1
            End If
        Next
        Return intNumberOfThreadsListening
    End Function
    Public ReadOnly Property PipeThreadActive() As String
        Get
            If NumberOfThreadsListening() > 0 Then
                Return "Active: True"
            Else
                Return "Active: False"
            End If
        End Get
    End Property
    Public ReadOnly Property Running() As Boolean
        Get
            Return m_running
        End Get
    End Property

    ''' <summary>
    ''' Errors go only to ErrorOccured handlers; an exception from a handler is swallowed so logging
    ''' cannot interrupt the caller's cleanup.
    ''' </summary>
    Private Sub LogError(ByVal pException As Exception)
        Try
            RaiseEvent ErrorOccured(pException.ToString())
        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region " Public Class functions "

    Public Sub StopPipe()
        If Not m_running Then
            Exit Sub
        End If

        Dim c = 0
        ' Set before waking listeners so each one, once connected, sees it and exits instead of
        ' serving.
        m_StopPipe = True
        Try
            ' Each pass makes one empty connect, which wakes one blocked listener; with
            ' pWaitForResponse False the call returns at once while its worker runs on. The
            ' counter ends the loop after 101 passes, about a second of sleeps, even if a listener
            ' stays alive.
            While NumberOfThreadsListening() <> 0
                SendMessageToPipeServer(m_pipeName, "", False) 'setting pipe to null will just close the pipe no communication 'the reason we are sending a message to the pipe is to actualy disconnect the pipe headle. that is the real problem it keeps hanging   
                System.Threading.Thread.Sleep(10) 'Give the windows a chance to process messages so the stop pipe command works without hanging.... otherwise it will hang
                c += 1
                If c > 100 Then
                    Exit While
                End If
            End While
        Catch ex As Exception

        End Try

        Try

            Dim lClients() As PipeClient
            ' Copying under the lock lets the closes below run without holding it, since each
            ' reader thread takes the same lock to remove itself.
            Using l_TimedLock As TimedLock = TimedLock.Lock(m_pipeClients)
                lClients = m_pipeClients.ToArray()
            End Using
            For Each client As PipeClient In lClients
                Try
                    ' The field is passed ByRef, so after the close the client's handle is -1 and
                    ' the reader's own close skips it; the 50 ms pause gives the reader time to
                    ' finish before the IsAlive check.
                    CloseThisHandle(client.handle, True, True)
                    System.Threading.Thread.Sleep(50)
                    If client.ReadThread IsNot Nothing Then
                        If client.ReadThread.IsAlive Then
                            client.ReadThread.Abort()
                        End If
                    End If

                Catch ex As Exception
                End Try
            Next
            m_running = False
        Catch ex As Exception
            'Dont think we need to do anything
        End Try
        Try

        Catch ex As Exception

        End Try
    End Sub
    Private m_AlreadyStartingPipe As Boolean = False
    Public Sub StartPipe(ByVal pPipeName As String)
        Try
            If m_AlreadyStartingPipe Then
                Exit Sub 'only allow one thread at a time to start this pipe.
            End If
            m_AlreadyStartingPipe = True
            ' InStr gives 0 when the prefix is absent, so Foo becomes \\.\pipe\Foo and a full name
            ' is kept as is.
            If InStr(pPipeName, "\\.\pipe") = 0 Then
                pPipeName = "\\.\pipe\" & pPipeName
            End If
            m_pipeName = pPipeName
            ' Nothing to start when every slot holds a live listener, for example 3 slots with 3
            ' live threads.
            If NumberOfThreadsListening() = listenThreads.Length Then
                m_AlreadyStartingPipe = False
                Exit Sub
            End If
            ' Cleared so listeners started now serve clients instead of exiting on their first
            ' connect.
            m_StopPipe = False
            Dim bthreadExistsAndIsActive As Boolean = True
            For i As Integer = 0 To listenThreads.Length - 1
                bthreadExistsAndIsActive = True
                If listenThreads(i) Is Nothing Then
                    bthreadExistsAndIsActive = False
                ElseIf listenThreads(i).IsAlive = False Then
                    bthreadExistsAndIsActive = False
                End If
                ' Only empty or finished slots get a new thread, so repeated calls never put two
                ' listeners in one slot.
                If Not bthreadExistsAndIsActive Then
                    listenThreads(i) = New Thread(AddressOf ListenForClients)
                    listenThreads(i).IsBackground = True
                    listenThreads(i).Start()
                    m_running = True
                End If
            Next
        Catch ex As Exception
            LogError(ex)
        End Try

        ' Outside the Try, so the guard is cleared even after an exception.
        m_AlreadyStartingPipe = False
    End Sub

    ''' <summary>
    ''' Runs on the client's ReadThread, started by ListenForClients with the PipeClient as its
    ''' argument.
    ''' </summary>
    Private Sub ProcessPipeMessage(ByVal clientObj As Object)
        Dim bytesRead As Integer
        Dim tempClient As PipeClient = Nothing
        Try
            tempClient = clientObj
            Dim bMoreItemsToRead As Boolean = False
            Dim tempReadBuffer() As Byte = New Byte(BUFFER_SIZE - 1) {}

            Dim m_MessageRead As New List(Of Byte)
            Dim strPacketData As String
            Try
                Dim readResult As Integer
                Dim lastError As Integer
                strPacketData = ""
                bMoreItemsToRead = True
                Do While bMoreItemsToRead
                    ' ReadFile returns 1 unless it throws, so this pass clears bMoreItemsToRead
                    ' and the loop makes one read; the error 234 path applies only to a 0 result.
                    ' A request must therefore arrive in one read of up to BUFFER_SIZE bytes.
                    readResult = ReadFile(tempClient.handle, tempReadBuffer, BUFFER_SIZE, bytesRead, 0)
                    lastError = System.Runtime.InteropServices.Marshal.GetLastWin32Error
                    If readResult <> 0 Then
                        bMoreItemsToRead = False
                    Else
                        If System.Runtime.InteropServices.Marshal.GetLastWin32Error() = 234 Then
                            bMoreItemsToRead = True
                        Else
                            bMoreItemsToRead = False
                        End If
                    End If
                    ' 0 bytes means the client closed without sending, as an empty send does; a
                    ' lone zero byte is the end marker SendMessageBackToClient writes after a
                    ' reply that fills whole buffers.
                    If bytesRead = 0 Then Exit Do
                    If bytesRead = 1 Then
                        If tempReadBuffer(0) = 0 Then
                            Exit Do
                        End If
                    End If
                    Dim byteMessage() As Byte = New Byte(bytesRead - 1) {}
                    Array.Copy(tempReadBuffer, byteMessage, bytesRead)
                    m_MessageRead.AddRange(byteMessage)
                    If bytesRead < BUFFER_SIZE Then Exit Do
                Loop

                If m_MessageRead.Count > 0 Then
                    ' Decoded as UTF-8, the encoding the client side uses.
                    Dim strReplyHandle As String = ParsePipeCommand(System.Text.UTF8Encoding.UTF8.GetString(m_MessageRead.ToArray))
                    ' An override may return an empty string; the client then still gets True.
                    If strReplyHandle.Length > 0 Then
                        SendMessageBackToClient(strReplyHandle, tempClient)
                    Else
                        SendMessageBackToClient("True", tempClient)
                    End If

                    m_MessageRead.Clear()
                End If
            Catch ex As Exception

            Finally
                strPacketData = ""
                ' Runs after the reply or any error; closing the server end is what ends the
                ' client's read loop with a 0 read.
                CloseThisHandle(tempClient.handle, True, True)
            End Try
        Catch ex As Exception
            Try
                CloseThisHandle(tempClient.handle, True, True)
            Catch ex2 As Exception

            End Try

        End Try
        Try
            ' Waits on the list lock, which ListenForClients holds until its Add, so the entry is
            ' present to remove.
            Using l_tmLock As TimedLock = TimedLock.Lock(m_pipeClients)
                m_pipeClients.Remove(tempClient)
            End Using
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' p_Handle is ByRef, so passing a PipeClient field resets the field itself to -1 after a
    ''' successful close and a second call for the same client does nothing.
    ''' </summary>
    Private Function CloseThisHandle(ByRef p_Handle As Integer, ByVal p_FlushBuffer As Boolean, ByVal p_DisconnectFromHandle As Boolean) As Integer

        If p_Handle <> -1 Then
            If p_FlushBuffer Then
                FlushFileBuffers(p_Handle) 'Wait for the client to read all bytes 
            End If
            If p_DisconnectFromHandle Then
                DisconnectNamedPipe(p_Handle)      'Disconnect the pipe to reinitialize the client
            End If
            ' CloseHandle gives 0 for a handle already gone from the table, and p_Handle is then
            ' left as it was.
            If CloseHandle(p_Handle) > 0 Then
                p_Handle = -1
            End If

        End If
    End Function

    ''' <summary>
    ''' The whole reply is sent in one write.
    ''' </summary>
    Private Sub SendMessageBackToClient(ByVal message As String, ByVal Client As PipeClient)
        Try
            Dim numBytesWritten As Integer = 0
            Dim buffer() As Byte = Encoding.UTF8.GetBytes(message)

            ' Integer.TryParse succeeds only when the ratio prints as a whole number. For 4 bytes
            ' it is 6.103515625E-05, parsing fails and intTest stays 0; for 65536 bytes it is 1,
            ' so after 200 ms a single zero byte follows. An empty reply gives 0 and no marker.
            Dim lBufferCalValue As Double = buffer.Length / BUFFER_SIZE
            Dim largestIndex As Integer = -1
            Dim intvalue As Integer = -1
            intvalue = WriteFile(Client.handle, buffer, buffer.Length, numBytesWritten, 0)
            Dim intTest As Integer = 0
            Integer.TryParse(lBufferCalValue.ToString, intTest)
            If intTest = 0 Then

            Else
                System.Threading.Thread.Sleep(200)
                buffer = New Byte(0) {}
                buffer(0) = 0
                ' The zero byte tells a reader that stops on a short read that the last full-size
                ' chunk closed the message.
                intvalue = WriteFile(Client.handle, buffer, buffer.Length, numBytesWritten, 0)
            End If

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private m_SendMessageToServerLockObject As New Object
    ''' <summary>
    ''' Returns the reply text, or an empty string when not waiting, on a lock or join timeout, or
    ''' when the server sends nothing back.
    ''' </summary>
    Public Function SendMessageToPipeServer(ByVal pPipeName As String, ByVal pMessage As String, ByVal pWaitForResponse As Boolean) As String
        Dim strHandleReply As String = ""
        Dim lThread As Thread
        Try
            ' Items 0 to 2 carry the arguments to the worker; the worker appends the reply as item
            ' 3.
            Dim lList As New List(Of Object)
            ' Only one send starts at a time. The reply comes back in this send's own list, so an
            ' earlier send that is still running cannot change it.
            Using l_TimedLock As TimedLock = TimedLock.Lock(m_SendMessageToServerLockObject, 10)
                lList.Add(pPipeName)
                lList.Add(pMessage)
                lList.Add(pWaitForResponse)
                lThread = New Thread(AddressOf SendMessageToPipeServerThread)
                lThread.Name = "SendMessageToPipeServerThread"
                lThread.IsBackground = True
                lThread.Start(lList)
                ' The reply is taken from this send's own list, so another send cannot change it
                ' before it is read.
                If pWaitForResponse Then 'never wait longer than 15 seconds for response
                    ' Join can wait up to 15 s while the send lock is held, so another caller,
                    ' limited to 10 s on that lock, can time out and get an empty string.
                    If lThread.Join(15000) Then 'returns true if thread exited not false if it timed out
                        ' A count of 3 means the worker added no reply, for example after a failed
                        ' connect.
                        If lList.Count > 3 Then
                            strHandleReply = CStr(lList.Item(3))
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            LogError(ex)
        End Try
        Return strHandleReply
    End Function
    ''' <summary>
    ''' Runs on the worker started by SendMessageToPipeServer, filling the list that caller passed
    ''' in.
    ''' </summary>
    Private Sub SendMessageToPipeServerThread(ByVal pThreadObject As Object)
        Dim lHandle As Integer = -1
        Try
            Dim lList As List(Of Object) = pThreadObject

            Dim pPipeName As String = lList.Item(0)
            Dim pMessage As String = lList.Item(1)
            Dim pWaitForResponse As Boolean = lList.Item(2)

            Dim lCounter As Integer = 0

            Dim lReturn As Integer = -1

            If InStr(pPipeName, "\\.\pipe") = 0 Then
                pPipeName = "\\.\pipe\" & pPipeName

            End If
            ' Retries the connect: after a not-found error it gives up on the fourth failure with
            ' 10 ms pauses, and after errors other than busy it gives up on the fourth with 30 ms
            ' pauses; each try also spends up to 10 ms inside CreateFile.
            While True

                lHandle = CreateFile(pPipeName, GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, IntPtr.Zero)
                If lHandle <> -1 Then
                    'CreateFile gaurantees that we have connect and have to read data
                    Exit While
                ElseIf Marshal.GetLastWin32Error() = ERROR_PIPE_BUSY Then
                    lCounter += 1
                    lReturn = WaitNamedPipe(pPipeName, 500)
                    If lReturn = 1 Then
                        'OK now go back and create the pipe connection
                    Else
                        System.Threading.Thread.Sleep(500)
                        If lCounter > 10 Then
                            Exit While
                        End If
                    End If
                ElseIf Marshal.GetLastWin32Error() = ERROR_FILE_NOT_FOUND Then
                    lCounter += 1
                    System.Threading.Thread.Sleep(10)
                    If lCounter > 3 Then
                        Exit While
                    End If
                Else
                    lCounter += 1
                    System.Threading.Thread.Sleep(30)
                    If lCounter > 3 Then
                        Exit While
                    End If
                End If
            End While
            ' No connection: the worker ends with no reply and the caller sees three items.
            If lHandle = -1 Then
                Exit Sub
            End If

            ' An empty message skips the exchange, since connecting and closing is all StopPipe
            ' needs to wake a listener.
            If pMessage.Length Then
                Dim buffer() As Byte = Encoding.UTF8.GetBytes(pMessage)

                Dim lBufferCalValue As Double = buffer.Length / BUFFER_SIZE
                Dim lGoAgain As Integer = 0
                Dim lTransferMode As Integer = PIPE_READMODE_MESSAGE
                Dim bMoreItemsToRead As Boolean = False
                Dim lMessageRead As New List(Of Byte)


                Dim lastError As Integer = -1
                Dim bufferRead As Integer = 0
                Dim tempReadBuffer() As Byte = New Byte(BUFFER_SIZE - 1) {}
                ' Message read mode, which the byte-mode stand-in does not need.
                lReturn = SetNamedPipeHandleState(lHandle, lTransferMode, 0, 0)

                ' Writes the request and reads until the server closes its end, which
                ' ProcessPipeMessage does right after replying; at most tempReadBuffer.Length
                ' bytes are kept.
                lReturn = TransactNamedPipe(lHandle, buffer, buffer.Length, tempReadBuffer, tempReadBuffer.Length, bufferRead, 0)
                ' TransactNamedPipe returns 1 unless it throws, so this branch takes the reply;
                ' the 234 branch runs only on a 0 result.
                If lReturn Then
                    bMoreItemsToRead = False
                    'We hav all data into buffer
                    Dim byteMessage() As Byte = New Byte(bufferRead - 1) {}
                    Array.Copy(tempReadBuffer, byteMessage, bufferRead)
                    lMessageRead.AddRange(byteMessage)
                Else
                    lastError = Marshal.GetLastWin32Error()

                    If lastError = 234 Then
                        Dim byteMessage() As Byte = New Byte(bufferRead - 1) {}
                        Array.Copy(tempReadBuffer, byteMessage, bufferRead)
                        lMessageRead.AddRange(byteMessage)
                        Do
                            lReturn = ReadFile(lHandle, tempReadBuffer, tempReadBuffer.Length, bufferRead, 0)
                            If lReturn Then
                                bMoreItemsToRead = False
                                Dim byteMessage2() As Byte = New Byte(bufferRead - 1) {}
                                Array.Copy(tempReadBuffer, byteMessage2, bufferRead)
                                lMessageRead.AddRange(byteMessage2)
                            Else
                                If Marshal.GetLastWin32Error() = 234 Then
                                    bMoreItemsToRead = True
                                    Dim byteMessage3() As Byte = New Byte(bufferRead - 1) {}
                                    Array.Copy(tempReadBuffer, byteMessage3, bufferRead)
                                    lMessageRead.AddRange(byteMessage3)

                                Else
                                    bMoreItemsToRead = False
                                End If

                            End If
                        Loop While bMoreItemsToRead

                    End If
                End If


                ' Item 3 is added only for a reply with at least one byte.
                If lMessageRead.Count > 0 Then
                    'Here is our reply from the server

                    lList.Add(System.Text.UTF8Encoding.UTF8.GetString(lMessageRead.ToArray))
                End If

            End If

        Catch ex As Exception
            LogError(ex)
        End Try
        Try
            ' Runs after success or a logged failure; CloseHandle finds no entry for -1 and just
            ' returns 0.
            CloseHandle(lHandle)

        Catch ex As Exception
        End Try

    End Sub



#End Region

End Class
