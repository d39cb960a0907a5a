using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Windows.Forms;
using GarvoVel;
using Xunit;

namespace GarvoVel.Tests;

public class TerminalTests
{
    /// <summary>
    /// Pumps this thread's messages (the receive thread posts onto it) until cond holds.
    /// </summary>
    static void WaitFor(Func<bool> cond, int seconds)
    {
        var limit = DateTime.Now.AddSeconds(seconds);
        while (!cond())
        {
            if (DateTime.Now > limit)
            {
                throw new TimeoutException();
            }
            Application.DoEvents();
            Thread.Sleep(10);
        }
    }

    static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true)[0];

    [Fact]
    public void TcpTerminalSendsReceivesClearsAndDisconnects()
    {
        var listener = new TcpListener(IPAddress.Parse("127.0.0.21"), 5074);
        listener.Start();
        try
        {
            var form = new Terminal { connectType = 0, IPAdrs = "127.0.0.21" };
            form.Show();
            using var peer = listener.AcceptTcpClient();
            var stream = peer.GetStream();
            stream.ReadTimeout = 5000;
            var hello = Encoding.ASCII.GetBytes("CMD\r\n");
            stream.Write(hello, 0, hello.Length);
            var recvData = Find<TextBox>(form, "TxtRecvData");
            WaitFor(() => recvData.Text == "CMD\r\n", 10);

            Find<TextBox>(form, "TxtSendData").Text = "get wlan";
            Find<Button>(form, "BtnSend").PerformClick();
            var buf = new byte[64];
            int len = stream.Read(buf, 0, buf.Length);
            Assert.Equal("get wlan", Encoding.ASCII.GetString(buf, 0, len));

            Find<Button>(form, "BtnRecvClear").PerformClick();
            Assert.Equal("", recvData.Text);

            // The click joins the receive thread, so it returns only once that thread has ended.
            Find<Button>(form, "BtnDisconnect").PerformClick();
            Assert.True(form.IsDisposed);
            Assert.Equal(0, stream.Read(buf, 0, buf.Length));

            // Closing by the title bar stops the receive thread too, or the program never ends.
            var closed = new Terminal { connectType = 0, IPAdrs = "127.0.0.21" };
            closed.Show();
            using var peer2 = listener.AcceptTcpClient();
            var receiveThread = (Thread)typeof(Terminal).GetField("ReceiveThread", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)!.GetValue(closed)!;
            closed.Close();
            Assert.True(receiveThread.Join(5000));
            listener.Stop();

            // A refused connection leaves the window open with no stream, and 切断 still closes it.
            var refused = new Terminal { connectType = 0, IPAdrs = "127.0.0.21" };
            refused.Show();
            Assert.False(refused.IsDisposed);
            Find<Button>(refused, "BtnDisconnect").PerformClick();
            Assert.True(refused.IsDisposed);
        }
        finally
        {
            listener.Stop();
        }
    }

    [Fact]
    public void ComTerminalWritesAndDisconnects()
    {
        // A pty made by socat stands in for the COM port; what arrives at its other end goes to a file.
        var dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        Directory.CreateDirectory(dir);
        var port = Path.Combine(dir, "com");
        var line = Path.Combine(dir, "line");
        var start = new System.Diagnostics.ProcessStartInfo("socat", $"-u pty,raw,echo=0,wait-slave,link={port} CREATE:{line}") { UseShellExecute = false };
        using (var socat = System.Diagnostics.Process.Start(start))
        {
            WaitFor(() => File.Exists(port), 10);
            var form = new Terminal { connectType = 1, PortName = port };
            form.Show();

            Find<TextBox>(form, "TxtSendData").Text = "show net";
            Find<Button>(form, "BtnSend").PerformClick();
            WaitFor(() => File.Exists(line) && File.ReadAllText(line) == "show net", 10);

            // socat ends when the port's side of the line is closed.
            Find<Button>(form, "BtnDisconnect").PerformClick();
            Assert.True(form.IsDisposed);
            WaitFor(() => socat.HasExited, 10);
        }
        Directory.Delete(dir, true);
    }

    [Fact]
    public void WriteCommandReportsWhetherTheBufferWasWritten()
    {
        var stream = new MemoryStream();
        Assert.False(Terminal.writeCommand(stream, null!));
        Assert.False(Terminal.writeCommand(null!, new byte[] { 1 }));
        Assert.Equal(0, stream.Length);

        var readOnly = new MemoryStream(new byte[4], false);
        Assert.False(Terminal.writeCommand(readOnly, new byte[] { 1, 2 }));
        Assert.Equal(new byte[4], readOnly.ToArray());

        Assert.True(Terminal.writeCommand(stream, new byte[] { 1, 2, 3 }));
        Assert.Equal(new byte[] { 1, 2, 3 }, stream.ToArray());
    }
}
