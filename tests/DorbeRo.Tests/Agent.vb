Imports System.Collections.Concurrent
Imports System.IO.Pipes
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the service agent: serves the agent's pipe (IMPERONPC + session id) one message and one
''' reply per connection, keeps what arrives, and answers through Reply.
''' </summary>
Public Class FakeAgent
    Public ReadOnly Received As New BlockingCollection(Of String)
    Public Reply As Func(Of String, String) = Function(m) "True"

    Private ReadOnly listening As New ManualResetEvent(False)

    Public Sub New()
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
        listening.WaitOne()
    End Sub

    Private Sub Serve()
        Dim name As String = "IMPERONPC" & DorbeRo.clsUtils.GetSessionIDOfApplication()
        Dim server As New NamedPipeServerStream(name, PipeDirection.InOut, -1, PipeTransmissionMode.Byte)
        listening.Set()
        Do
            server.WaitForConnection()
            Dim connected As NamedPipeServerStream = server
            ' The next instance is made before this one closes, so the pipe never goes away.
            server = New NamedPipeServerStream(name, PipeDirection.InOut, -1, PipeTransmissionMode.Byte)
            ThreadPool.QueueUserWorkItem(Sub() Answer(connected))
        Loop
    End Sub

    Private Sub Answer(ByVal server As NamedPipeServerStream)
        Using server
            Dim buffer(65535) As Byte
            Dim count As Integer = server.Read(buffer, 0, buffer.Length)
            If count = 0 Then Return
            Dim message As String = Encoding.UTF8.GetString(buffer, 0, count)
            Dim answer As Byte() = Encoding.UTF8.GetBytes(Reply(message))
            server.Write(answer, 0, answer.Length)
            Received.Add(message)
        End Using
    End Sub

    ''' <summary>The next message the agent received, or Nothing after 15 seconds.</summary>
    Public Function Take() As String
        Dim message As String = Nothing
        Received.TryTake(message, 15000)
        Return message
    End Function

    ''' <summary>Drops what arrived so far.</summary>
    Public Sub Clear()
        Dim message As String = Nothing
        While Received.TryTake(message)
        End While
    End Sub
End Class

Public Module Shared_
    Public ReadOnly Agent As New FakeAgent

    ''' <summary>Sends COMMAND Chr(1) fields to the helper's pipe and returns the reply.</summary>
    Public Function Send(ByVal command As String, ParamArray fields() As Object) As String
        Return New DorbeRo.clsNamedPipes(Nothing, 1).SendMessageToPipeServer(DorbeRo.UtilsPipePrefix & DorbeRo.clsUtils.GetSessionIDOfApplication(), command & ChrW(1) & String.Join(ChrW(1), fields), True)
    End Function

    ''' <summary>Runs Main with the arguments on a UI thread of its own and returns its first window.</summary>
    Public Function StartMain(Of T As Form)(ParamArray args() As String) As T
        Dim ui As New Thread(Sub() DorbeRo.modMain.Main(args)) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Dim form As T = Nothing
        WaitFor(Function()
                    form = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                    Return form IsNot Nothing AndAlso form.IsHandleCreated AndAlso form.Visible
                End Function)
        Application.DoEvents()
        Thread.Sleep(300)
        Return form
    End Function

    Public Function OnUi(Of T)(ByVal form As Control, ByVal work As Func(Of T)) As T
        Return CType(form.Invoke(work), T)
    End Function

    Public Sub OnUi(ByVal form As Control, ByVal work As Action)
        form.Invoke(work)
    End Sub

    ''' <summary>Waits up to 15 seconds for the condition.</summary>
    Public Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(15)
        While Not condition()
            If Now > until Then Throw New TimeoutException("condition not met")
            Thread.Sleep(50)
        End While
    End Sub

    Public Function FormsOf(Of T As Form)(ByVal uiForm As Control) As List(Of T)
        Return OnUi(uiForm, Function() Application.OpenForms.OfType(Of T)().ToList())
    End Function

    ''' <summary>A fresh empty folder under the temp folder.</summary>
    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "dorbero-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module
