// Stand-in for the Windows ActiveX remote-screen viewer control (AxNRControlViewerLib.AxRViewer and
// NRControlViewerLib.enumSTYLE), which is not to be had here. Written from its callers
// (010_ElneDex RCcontrol/RCWndProc, 007_DorbeRo frmRemoteBroadcast), with only the members they use.
//
// What it does: StartListening(port) waits on 127.0.0.1:port for the remote agent to connect
// (the tile's reverse connection); Connect(host, port, password) connects out to an agent. Either
// way a live TCP connection raises OnConnected. The agent reports its screen size with text lines
// "<width>x<height>" (e.g. "1280x800"); each new size sets RemoteScreenWidth/Height and raises
// OnResolutionChange. When the connection ends (the agent closes it, or Break()) OnBreak is raised.
// Where the remote screen would be, the control paints a plain placeholder.
// Events are raised on the control's UI thread once its handle exists.
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;

namespace NRControlViewerLib
{
    public enum enumSTYLE
    {
        VIEWMODERESIZE = 0
    }
}

namespace AxNRControlViewerLib
{
    public class AxRViewer : Control, ISupportInitialize
    {
        private readonly object gate = new object();
        private TcpListener listener;
        private TcpClient client;

        public event EventHandler OnConnected;
        public event EventHandler OnBreak;
        public event EventHandler OnResolutionChange;

        public bool Tracked { get; set; }
        public bool SupportDropFiles { get; set; }
        public bool Operable { get; set; }
        public bool NeverShowScrollBar { get; set; }
        public bool Stretch { get; set; }
        public string License { get; set; }
        public NRControlViewerLib.enumSTYLE Style { get; set; }
        public AxHost.State OcxState { get; set; }

        public int RemoteScreenWidth { get; private set; }
        public int RemoteScreenHeight { get; private set; }

        public bool Connected { get { lock (gate) return client != null; } }
        public bool InListeningMode { get { lock (gate) return listener != null; } }

        public void BeginInit() { }
        public void EndInit() { }

        public bool StartListening(int port)
        {
            var l = new TcpListener(IPAddress.Loopback, port);
            l.Start();
            lock (gate) listener = l;
            new Thread(() => AcceptLoop(l)) { IsBackground = true }.Start();
            return true;
        }

        public void StopListening()
        {
            TcpListener l;
            lock (gate) { l = listener; listener = null; }
            if (l != null) l.Stop();
        }

        public bool Connect(string host, int port, string password)
        {
            var c = new TcpClient();
            try { c.Connect(host, port); }
            catch (SocketException) { c.Close(); return false; }
            Serve(c);
            return true;
        }

        public void Break()
        {
            TcpClient c;
            lock (gate) c = client;
            if (c != null) c.Close();
        }

        private void AcceptLoop(TcpListener l)
        {
            while (true)
            {
                TcpClient c;
                try { c = l.AcceptTcpClient(); }
                catch (Exception) { return; }
                if (Connected) { c.Close(); continue; }
                Serve(c);
            }
        }

        private void Serve(TcpClient c)
        {
            lock (gate) client = c;
            Raise(OnConnected);
            new Thread(() => ReadLoop(c)) { IsBackground = true }.Start();
        }

        private void ReadLoop(TcpClient c)
        {
            try
            {
                var reader = new StreamReader(c.GetStream());
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    var parts = line.Trim().Split('x');
                    int w, h;
                    if (parts.Length == 2 && int.TryParse(parts[0], out w) && int.TryParse(parts[1], out h)
                        && (w != RemoteScreenWidth || h != RemoteScreenHeight))
                    {
                        RemoteScreenWidth = w;
                        RemoteScreenHeight = h;
                        Raise(OnResolutionChange);
                    }
                }
            }
            catch (Exception) { }
            c.Close();
            lock (gate) if (client == c) client = null;
            Raise(OnBreak);
        }

        private void Raise(EventHandler handler)
        {
            if (handler == null) return;
            MethodInvoker raise = () => { handler(this, EventArgs.Empty); Invalidate(); };
            if (IsHandleCreated && InvokeRequired)
            {
                try { BeginInvoke(raise); }
                catch (InvalidOperationException) { }
            }
            else raise();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            e.Graphics.Clear(Color.DimGray);
            string text = Connected ? RemoteScreenWidth + "x" + RemoteScreenHeight : "";
            TextRenderer.DrawText(e.Graphics, text, Font, ClientRectangle, Color.White,
                TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
            base.OnPaint(e);
        }
    }
}
