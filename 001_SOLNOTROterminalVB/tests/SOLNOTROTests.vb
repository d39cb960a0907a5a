Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Win32
Imports SOLNOTRO_terminal_VB
Imports Xunit

' Every SOLNOTRO scans on UDP port 5073 as soon as it is shown, so these tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the SOLNOTRO main window and the Terminal form end to end over loopback. WaitFor pumps
''' this thread's messages while the forms' worker threads finish. Fake devices are UDP beacons
''' built by Beacon and sent by ScanWith from 127.0.0.x addresses. ScanWith first waits for the
''' form's rcvClient, then for all five buttons to be enabled again. TCP peers are TcpListeners on
''' port 5074 at each device's address, and the COM case reads what a socat pty passes into a file.
''' </summary>
Public Class SOLNOTROTests
    ''' <summary>
    ''' Pumps this thread's messages (the forms' worker threads Invoke onto it) until cond holds.
    ''' </summary>
    Private Shared Sub WaitFor(cond As Func(Of Boolean), seconds As Integer)
        ' The deadline is fixed once, and cond is checked before any pumping, so a condition that
        ' already holds returns at once.
        Dim limit As Date = Date.Now.AddSeconds(seconds)
        Do Until cond()
            If Date.Now > limit Then
                Throw New TimeoutException()
            End If
            ' Without DoEvents, the workers' Invoke calls onto this thread would block behind
            ' Sleep and the condition could never become true.
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        ' Searches nested containers too; index 0 throws if no control has the name, and CType
        ' throws if the control has another type.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Private Shared Function ButtonsEnabled(form As Form) As Boolean
        Return {"BtnReScan", "BtnLED", "BtnTCPIP", "BtnComPort", "BtnExit"}.All(Function(n) Find(Of Button)(form, n).Enabled)
    End Function

    ''' <summary>
    ''' A module's beacon as udpReceive reads it: MAC in bytes 0-5, Wi-Fi mode in byte 6,
    ''' "Ver&lt;version&gt;," after it and the SSID in bytes 106-137.
    ''' </summary>
    Private Shared Function Beacon(ssid As String, mode As Byte, version As String) As Byte()
        ' Bounds run from 0 to 137, so the array holds 138 bytes and the 32-byte SSID field ends
        ' exactly at the end; an SSID longer than 32 characters makes CopyTo throw.
        Dim data(137) As Byte
        ' The last MAC byte is the SSID length, for example 5 for "DEV-A".
        Dim mac() As Byte = {&H0, &H6, &H66, &H1, &H2, CByte(ssid.Length)}
        mac.CopyTo(data, 0)
        data(6) = mode
        ' "Ver1.0.2," takes bytes 7 to 15; bytes left unwritten stay zero, which is why the test
        ' trims ChrW(0).
        Encoding.ASCII.GetBytes("Ver" & version & ",").CopyTo(data, 7)
        Encoding.ASCII.GetBytes(ssid).CopyTo(data, 106)
        Return data
    End Function

    ''' <summary>
    ''' Sends each beacon to port 5073 from its device's address, port 5073, once the form's
    ''' scan listens, and waits until the scan has ended.
    ''' </summary>
    Private Shared Sub ScanWith(form As SOLNOTRO, ParamArray beacons() As Tuple(Of String, Byte()))
        ' A beacon sent before the form's socket exists would be lost.
        WaitFor(Function() form.rcvClient IsNot Nothing, 10)
        For Each b In beacons
            Using peer As New UdpClient()
                ' ReuseAddress lets the peer bind port 5073 on 127.0.0.x while the form listens on
                ' that port. The source address becomes the row's IP column.
                peer.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                peer.Client.Bind(New IPEndPoint(IPAddress.Parse(b.Item1), 5073))
                peer.Send(b.Item2, b.Item2.Length, New IPEndPoint(IPAddress.Loopback, 5073))
            End Using
        Next
        ' The longer limit covers the rest of the scan, which ends on its own.
        WaitFor(Function() ButtonsEnabled(form), 30)
    End Sub

    <Fact>
    Public Sub ScanListsDevicesAndComPorts()
        ' Opens the key, or creates it if missing; this needs write access to HKLM.
        Dim serialComm As RegistryKey = Registry.LocalMachine.CreateSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
        serialComm.SetValue("SOLNOTROTests", "/dev/ttyTEST0")
        ' The value must be visible before the form lists the COM ports.
        serialComm.Flush()
        Try
            Using form As New SOLNOTRO()
                form.Show()
                ' Showing the form starts the scan, so the buttons begin disabled.
                Assert.False(ButtonsEnabled(form))
                WaitFor(Function() form.FrmScanMsg IsNot Nothing AndAlso form.FrmScanMsg.Visible, 10)
                ' devA is sent twice from the same address, yet the expected rows hold it once.
                Dim devA As Byte() = Beacon("DEV-A", 0, "1.0.2")
                ' The third beacon is cut to 137 bytes, one short, and its device is expected to
                ' be missing from the list.
                ScanWith(form, Tuple.Create("127.0.0.11", devA),
                         Tuple.Create("127.0.0.12", Beacon("DEV-B", 2, "2.1")),
                         Tuple.Create("127.0.0.13", Beacon("SHORT", 1, "9").Take(137).ToArray()),
                         Tuple.Create("127.0.0.11", devA))
                WaitFor(Function() Not form.FrmScanMsg.Visible, 10)

                Dim list As ListView = Find(Of ListView)(form, "LstDevice")
                ' Each row becomes "SSID|IP|mode|version". Mode 0 shows as インフラストラクチャ and mode 2
                ' as Provisioning.
                Dim rows = list.Items.Cast(Of ListViewItem).Select(Function(item) String.Join("|", item.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text.TrimEnd(ChrW(0)))))
                Assert.Equal({"DEV-A|127.0.0.11|インフラストラクチャ|1.0.2", "DEV-B|127.0.0.12|Provisioning|2.1"}, rows)
                Assert.Contains("/dev/ttyTEST0", Find(Of ComboBox)(form, "CmbComPort").Items.Cast(Of String))

                list.Items(1).Selected = True
                ' Selecting a row fills TxtSelectDevice with its SSID, but not necessarily at
                ' once, so the test waits.
                WaitFor(Function() Find(Of TextBox)(form, "TxtSelectDevice").Text.TrimEnd(ChrW(0)) = "DEV-B", 5)

                ' A rescan lists only the devices heard in it.
                form.rcvClient = Nothing
                Find(Of Button)(form, "BtnReScan").PerformClick()
                ScanWith(form, Tuple.Create("127.0.0.12", Beacon("DEV-B", 2, "2.1")), Tuple.Create("127.0.0.12", Beacon("DEV-B", 2, "2.1")))
                ' DEV-A is gone, and DEV-B, heard twice, fills one row.
                Assert.Equal(1, list.Items.Count)
                Assert.Equal("127.0.0.12", list.Items(0).SubItems(1).Text)

                Find(Of Button)(form, "BtnExit").PerformClick()
                ' Exit disposes the form, so the End Using disposes it a second time.
                Assert.True(form.IsDisposed)
            End Using
        Finally
            ' Runs even when an assertion fails, so the test's value does not stay in SERIALCOMM.
            serialComm.DeleteValue("SOLNOTROTests")
            serialComm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LedCheckSendsTheLedSequence()
        ' The LED check connects to the selected device's address on port 5074.
        Dim listener As New TcpListener(IPAddress.Parse("127.0.0.14"), 5074)
        listener.Start()
        Try
            Using form As New SOLNOTRO()
                form.Show()
                Dim dev As Byte() = Beacon("DEV-LED", 0, "1.0")
                ScanWith(form, Tuple.Create("127.0.0.14", dev), Tuple.Create("127.0.0.14", dev))
                Find(Of ListView)(form, "LstDevice").Items(0).Selected = True
                ' Accepts on another thread because this thread pumps messages. CopyTo reads until
                ' the form closes the connection, so the result holds the whole session.
                Dim received As Task(Of String) = Task.Run(
                    Function()
                        Using peer As TcpClient = listener.AcceptTcpClient(), all As New IO.MemoryStream()
                            peer.GetStream().CopyTo(all)
                            Return Encoding.ASCII.GetString(all.ToArray())
                        End Using
                    End Function)

                Find(Of Button)(form, "BtnLED").PerformClick()
                Assert.False(ButtonsEnabled(form))
                WaitFor(Function() received.IsCompleted, 30)
                ' For example, the session starts "$$$", then "set sys led 0x2" and "set sys led
                ' 0x3" three times, each with CRLF, and ends with "exit".
                Dim led As String = String.Concat(Enumerable.Repeat("set sys led 0x2" & vbCrLf & "set sys led 0x3" & vbCrLf, 3))
                Assert.Equal("$$$" & vbCrLf & led & "exit" & vbCrLf, received.Result)
                WaitFor(Function() ButtonsEnabled(form) AndAlso Not form.FrmLEDMsg.Visible, 10)

                ' The device is gone: the refused connection gives the buttons back.
                listener.Stop()
                Find(Of Button)(form, "BtnLED").PerformClick()
                WaitFor(Function() ButtonsEnabled(form), 10)
            End Using
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TcpTerminalSendsReceivesClearsAndDisconnects()
        Dim listener As New TcpListener(IPAddress.Parse("127.0.0.15"), 5074)
        listener.Start()
        Try
            Dim form As New Terminal()
            ' The value 0 selects TCP here; the COM test uses 1.
            form.connectType = 0
            form.IPAdrs = "127.0.0.15"
            form.Show()
            ' Blocks until Show has made the form connect.
            Using peer As TcpClient = listener.AcceptTcpClient()
                Dim stream As NetworkStream = peer.GetStream()
                ' With a timeout, a send that never arrives fails the Read instead of hanging the
                ' test.
                stream.ReadTimeout = 5000
                Dim hello As Byte() = Encoding.ASCII.GetBytes("CMD" & vbCrLf)
                stream.Write(hello, 0, hello.Length)
                Dim recvData As TextBox = Find(Of TextBox)(form, "TxtRecvData")
                ' The exact match shows that received text is appended unchanged.
                WaitFor(Function() recvData.Text = "CMD" & vbCrLf, 10)

                Find(Of TextBox)(form, "TxtSendData").Text = "get wlan"
                Find(Of Button)(form, "BtnSend").PerformClick()
                Dim buf(63) As Byte
                Dim len As Integer = stream.Read(buf, 0, buf.Length)
                ' No line ending is added to the sent text. A single Read expects the text to
                ' arrive in one piece.
                Assert.Equal("get wlan", Encoding.ASCII.GetString(buf, 0, len))

                Find(Of Button)(form, "BtnRecvClear").PerformClick()
                Assert.Equal("", recvData.Text)

                Find(Of Button)(form, "BtnDisConnect").PerformClick()
                Assert.True(form.IsDisposed)
                ' A Read that returns 0 means the form closed its end.
                Assert.Equal(0, stream.Read(buf, 0, buf.Length))
            End Using

            ' Closing by the title bar also ends the connection.
            Dim closed As New Terminal()
            ' connectType is left unset; the accept below shows that the form still connects over
            ' TCP.
            closed.IPAdrs = "127.0.0.15"
            closed.Show()
            Using peer As TcpClient = listener.AcceptTcpClient()
                peer.GetStream().ReadTimeout = 5000
                closed.Close()
                Assert.Equal(0, peer.GetStream().Read(New Byte(7) {}, 0, 8))
            End Using
            ' Stopping the listener makes the next connection attempt fail.
            listener.Stop()

            ' A refused connection closes the terminal, so the main window's ShowDialog returns.
            Using refused As New Terminal()
                refused.IPAdrs = "127.0.0.15"
                ' The form closes itself without setting DialogResult, so ShowDialog returns
                ' Cancel.
                Assert.Equal(DialogResult.Cancel, refused.ShowDialog())
            End Using
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ComTerminalWritesAndDisconnects()
        ' A pty made by socat stands in for the COM port; what arrives at its other end goes to a file.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(dir)
        Dim port As String = IO.Path.Combine(dir, "com")
        Dim line As String = IO.Path.Combine(dir, "line")
        ' -u copies one way, from the pty to the file. link puts a symlink to the pty at the port
        ' path, and wait-slave holds socat until that side is opened.
        Dim start As New ProcessStartInfo("socat", "-u pty,raw,echo=0,wait-slave,link=" & port & " CREATE:" & line)
        start.UseShellExecute = False
        Using socat As Process = Process.Start(start)
            ' The form must not open the port before socat has created the link.
            WaitFor(Function() IO.File.Exists(port), 10)
            Dim form As New Terminal()
            form.connectType = 1
            form.PortName = port
            form.Show()

            Find(Of TextBox)(form, "TxtSendData").Text = "set sys led 0x2"
            Find(Of Button)(form, "BtnSend").PerformClick()
            ' ReadAllText would throw before socat creates the file.
            WaitFor(Function() IO.File.Exists(line) AndAlso IO.File.ReadAllText(line) = "set sys led 0x2", 10)

            ' socat ends when the port's side of the line is closed.
            Find(Of Button)(form, "BtnDisConnect").PerformClick()
            Assert.True(form.IsDisposed)
            WaitFor(Function() socat.HasExited, 10)
        End Using
        ' Deletes the directory recursively, once socat has exited and released the file.
        IO.Directory.Delete(dir, True)
    End Sub
End Class
