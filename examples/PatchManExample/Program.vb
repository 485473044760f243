Imports PatchManLib

''' <summary>
''' PatchManExample.exe source target [port]: serves source on the port (default 30090), fetches it
''' from 127.0.0.1 into target and compares the bytes.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: PatchManExample.exe <file to serve> <file to save> [port]")
            Return 2
        End If
        Dim source As String = Path.GetFullPath(args(0))
        Dim target As String = Path.GetFullPath(args(1))
        Dim port As Integer = If(args.Length > 2, CInt(args(2)), 30090)
        ' The client's only sign of completion is the target appearing.
        If File.Exists(target) Then File.Delete(target)

        Dim server As New clsFileServer(port, source)
        server.StartServer()
        ' The server binds on its own thread.
        Threading.Thread.Sleep(500)
        Dim client As New clsFileClient(port, "127.0.0.1", target)
        client.Connect()

        Dim waited As Integer = 0
        While Not File.Exists(target) AndAlso waited < 10000
            Threading.Thread.Sleep(100)
            waited += 100
        End While
        server.StopServer()
        If Not File.Exists(target) Then
            Console.WriteLine("nothing arrived on 127.0.0.1:" & port)
            Return 1
        End If
        Dim sent() As Byte = File.ReadAllBytes(source)
        Dim got() As Byte = File.ReadAllBytes(target)
        Dim same As Boolean = sent.Length = got.Length AndAlso sent.SequenceEqual(got)
        Console.WriteLine("fetched " & got.Length & " bytes from 127.0.0.1:" & port & " into " & target & If(same, ", equal to ", ", DIFFERENT from ") & source)
        Return If(same, 0, 1)
    End Function

End Module
