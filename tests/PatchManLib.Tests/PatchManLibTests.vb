Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports PatchManLib
Imports Xunit

Public Class PatchManLibTests

    <Fact>
    Public Sub FileServer_serves_a_file_that_FileClient_fetches_on_loopback()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "patchman-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim source As String = Path.Combine(dir, "patch.msu")
        Dim target As String = Path.Combine(dir, "fetched.msu")
        Dim data(200000) As Byte
        Call New Random(9).NextBytes(data)
        File.WriteAllBytes(source, data)
        ' A port the system has just handed out and taken back is free.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        Dim server As New clsFileServer(port, source)
        server.StartServer()
        Threading.Thread.Sleep(500)
        Dim client As New clsFileClient(port, "127.0.0.1", target)
        Assert.True(client.Connect())
        Dim waited As Integer = 0
        While Not File.Exists(target) AndAlso waited < 10000
            Threading.Thread.Sleep(100)
            waited += 100
        End While
        server.StopServer()
        Assert.Equal(data, File.ReadAllBytes(target))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub FileClient_keeps_the_old_target_when_the_server_closes_without_data()
        Dim target As String = Path.Combine(Path.GetTempPath(), "patchman-" & Guid.NewGuid().ToString("N") & ".msu")
        File.WriteAllText(target, "good")
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        Dim client As New clsFileClient(CType(server.LocalEndpoint, IPEndPoint).Port, "127.0.0.1", target)
        Assert.True(client.Connect())
        server.AcceptSocket().Close()
        Dim waited As Integer = 0
        While File.Exists(target & ".taltetra") AndAlso waited < 10000
            Threading.Thread.Sleep(100)
            waited += 100
        End While
        server.Stop()
        Assert.Equal("good", File.ReadAllText(target))
        File.Delete(target)
    End Sub

    <Fact>
    Public Sub PatchRequest_goes_to_XML_and_back()
        Dim request As New clsPatchRequest({"PC1", "PC2"}, "d1g/est", "kb1.msu", "http://updates/kb1.msu", "Office", "Critical")
        request.HotFixName = "KB1"
        request.PartNumber = 2
        request.TotalParts = 3

        Dim xml As String = clsPatchUtils.SerialiseToString(request, GetType(clsPatchRequest))
        Dim back As clsPatchRequest = CType(clsPatchUtils.DeserialiseFromString(xml, GetType(clsPatchRequest)), clsPatchRequest)

        Assert.True(back = request)
        Assert.Equal({"Office", "Critical", "KB1"}, {back.Product_Name, back.Severity, back.HotFixName})
        Assert.Equal({2, 3}, {back.PartNumber, back.TotalParts})
        ' The target computers are XmlIgnore and stay behind.
        Assert.DoesNotContain("PC1", xml)
        Assert.Null(back.Computers)
    End Sub

    <Fact>
    Public Sub Profile_goes_to_XML_and_back()
        Dim profile As New clsProfile("Lab", 1300, "True", "False")
        profile.Computers.Add("PC7")
        profile.Products.Add(New clsAuthorisedProducts())

        Dim xml As String = clsPatchUtils.SerialiseToString(profile, GetType(clsProfile))
        Dim back As clsProfile = CType(clsPatchUtils.DeserialiseFromString(xml, GetType(clsProfile)), clsProfile)

        Assert.Equal("Lab", back.Name)
        Assert.Equal(1300UI, back.DeployStartTime)
        Assert.True(back.DoWOL)
        Assert.False(back.DoShutdown)
        Assert.True(back.containsComputer("PC7"))
        Assert.False(back.containsComputer("pc7"))
        Assert.Single(back.Products)
    End Sub

    <Fact>
    Public Sub Compress_and_Decompress_round_trip_and_pass_plain_text_through()
        Dim text As String = New String("a"c, 500) & " ünïcode"
        Dim packed As String = clsPatchUtils.Compress(text)

        Assert.True(packed.Length < text.Length)
        Assert.Equal(text, clsPatchUtils.Decompress(packed))
        ' Text that is not compressed Base64 comes back unchanged.
        Assert.Equal("not base64!", clsPatchUtils.Decompress("not base64!"))
        Assert.Equal("", clsPatchUtils.Compress(""))
    End Sub

    <Fact>
    Public Sub ReplacePatchDigestWithUnderScores_clears_every_character_a_file_name_cannot_hold()
        Assert.Equal("a_b_c_d_e_f_g_h_i", clsPatchUtils.ReplacePatchDigestWithUnderScores("a/b\c:d*e""f<g>h|i"))
    End Sub

End Class
