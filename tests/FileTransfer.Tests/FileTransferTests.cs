using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using FileTransferDll;
using FileTransferClient;
using FileTransferServer;
using Xunit;

public class FileTransferTests
{
    static string NewDir()
    {
        string d = Path.Combine(Path.GetTempPath(), "ft" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
        Directory.CreateDirectory(d);
        return d;
    }

    static byte[] WriteSource(string path)
    {
        var data = new byte[250000];
        new Random(5).NextBytes(data);
        File.WriteAllBytes(path, data);
        return data;
    }

    static Server StartServer(FileDirection dir)
    {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        var server = new Server { Port = port, Direction = dir };
        return server;
    }

    static void Listen(Server server)
    {
        server.Listen("TaltetraFileTransfer");
        for (int i = 0; i < 100 && !server.Listening; i++) Thread.Sleep(20);
        Assert.True(server.Listening);
    }

    [Fact]
    public void ServerSendsAFileThatAClientReceives()
    {
        string src = NewDir(), dst = NewDir();
        byte[] data = WriteSource(src + "exam.dat");
        Server server = StartServer(FileDirection.SEND);
        server.FileName = src + "exam.dat";
        Listen(server);

        var done = new ManualResetEvent(false);
        string received = null;
        long progress = 0;
        var client = new Client { RemoteIP = "127.0.0.1", RemotePort = server.Port, RecvFolder = dst };
        client.TheProgressDelegate = (p, total) => progress = p;
        client.TheFileCompleteDelegate = f => { received = f; done.Set(); };
        client.Connect();

        Assert.True(done.WaitOne(20000));
        Assert.Equal(dst + "exam.dat", received);
        Assert.Equal(data, File.ReadAllBytes(received));
        Assert.Equal(data.Length, progress);
        server.Stop();
        Directory.Delete(src, true); Directory.Delete(dst, true);
    }

    [Fact]
    public void ClientSendsAFileThatAServerReceives()
    {
        string src = NewDir(), dst = NewDir();
        byte[] data = WriteSource(src + "answer.bin");
        Server server = StartServer(FileDirection.RECV);
        server.RecvFolder = dst;
        var done = new ManualResetEvent(false);
        string received = null;
        long progress = 0;
        server.TheProgressDelegate = (p, total) => progress = p;
        server.TheFileCompleteDelegate = f => { received = f; done.Set(); };
        Listen(server);

        var client = new Client { RemoteIP = "127.0.0.1", RemotePort = server.Port, FileName = src + "answer.bin", FileNameForServer = "saved.bin" };
        var sent = new ManualResetEvent(false);
        client.TheFileCompleteDelegate = f => { if (f == client.FileName) sent.Set(); };
        client.Connect();
        client.Send();

        Assert.True(done.WaitOne(20000));
        Assert.True(sent.WaitOne(20000));
        Assert.Equal(dst + "saved.bin", received);
        Assert.Equal(data, File.ReadAllBytes(received));
        Assert.Equal(data.Length, progress);
        server.Stop();
        Directory.Delete(src, true); Directory.Delete(dst, true);
    }

    [Fact]
    public void HeaderSplitAcrossReadsIsParsed()
    {
        string dst = NewDir();
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var sender = new TcpClient("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port);
        var ns = new NetworkStream(listener.AcceptSocket(), true);
        var send = new Thread(() =>
        {
            var s = sender.GetStream();
            s.Write(new byte[] { (byte)'a', 0x1b }, 0, 2);
            Thread.Sleep(300);
            s.Write(new byte[] { (byte)'3', 0x1b, 1, 2, 3 }, 0, 5);
            sender.Close();
        });
        send.Start();
        string received = new FileStreamer(ns).RecvFile(dst);
        send.Join();
        listener.Stop();
        Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(received));
        Directory.Delete(dst, true);
    }
}
