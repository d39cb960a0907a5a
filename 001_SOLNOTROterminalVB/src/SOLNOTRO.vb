' Finds devices on the local network by listening for UDP packets on port 5073, lists them next to
' the COM ports named in the registry, and for the chosen entry either opens a Terminal dialog
' over TCP/IP or serial, or runs a fixed LED command sequence over TCP port 5074. Slow work runs
' in Task.Run background tasks. Each one disables the five buttons first, shows a modal progress
' form on its own thread, and turns the buttons back on through Control.Invoke with the delegate
' fields. Scanning is coordinated through WaitHandle: SearchDevice resets it, starts udpReceive,
' and blocks until udpReceive sets it; the results pass between them in the shared foundList.
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32

Public Class SOLNOTRO
    Delegate Sub ClearLstDataDelegate()
    Delegate Sub SetLstDataDelegate(ByVal Id As Integer, ByVal ssid As String, ByVal ipAdrs As String, ByVal mode As String, ByVal version As String)
    Delegate Function GetLstDataDelegate() As String
    Delegate Sub ClearCmbDataDelegate()
    Delegate Sub SetCmbDataDelegate(ByVal portName As String)
    Delegate Sub EnableBtnDataDelegate(ByVal btn As System.Windows.Forms.Button, ByVal fEnable As Boolean)
    ''' <summary>
    ''' Opened by udpReceive on each scan and closed when it ends; it is public, so other code can
    ''' close it to end a pending Receive.
    ''' </summary>
    Public rcvClient As UdpClient
    Private LedThread As Thread
    Private ScanThread As Thread
    Public FrmLEDMsg As FrmLED
    Public FrmScanMsg As FrmScan
    ''' <summary>
    ''' Manual-reset signal that udpReceive sets when receiving ends; it must exist before the first
    ''' ReScan, which is why Load creates it.
    ''' </summary>
    Public WaitHandle As EventWaitHandle
    ''' <summary>
    ''' One discovered device, built from a single UDP packet in udpReceive and stored in foundList.
    ''' </summary>
    Public Structure DeviceInfo
        ''' <summary>
        ''' SSID
        ''' </summary>
        Public SSID As String
        ''' <summary>
        ''' MACアドレス
        ''' </summary>
        Public MacAdrs As String
        ''' <summary>
        ''' バージョン
        ''' </summary>
        Public Version As String
        ''' <summary>
        ''' Wi-Fiモード
        ''' </summary>
        Public Mode As String
        ''' <summary>
        ''' IPアドレス
        ''' </summary>
        Public IPAdrs As String
    End Structure
    ''' <summary>
    ''' デバイスリスト
    ''' </summary>
    Public foundList As New Dictionary(Of Integer, DeviceInfo)
    ''' <summary>
    ''' These delegate instances are what the background tasks pass to Control.Invoke, so the list,
    ''' combo box and buttons are only touched on the UI thread.
    ''' </summary>
    Private ClearLst As New ClearLstDataDelegate(AddressOf ClearLstData)
    Private SetLst As New SetLstDataDelegate(AddressOf SetLstData)
    Private GetLst As New GetLstDataDelegate(AddressOf GetLstData)
    Private ClearCmb As New ClearCmbDataDelegate(AddressOf ClearCmbData)
    Private SetCmb As New SetCmbDataDelegate(AddressOf SetCmbData)
    Private EnableBtn As New EnableBtnDataDelegate(AddressOf EnableBtnData)

    ''' <summary>
    ''' Listをクリアします
    ''' </summary>
    Private Sub ClearLstData()
        LstDevice.Items.Clear()
    End Sub

    ''' <summary>
    ''' Listにデータをセットします
    ''' </summary>
    ''' <param name="ssid">SSID</param>
    ''' <param name="ipAdrs">IPアドレス</param>
    Private Sub SetLstData(ByVal Id As Integer, ByVal ssid As String, ByVal ipAdrs As String, ByVal mode As String, ByVal version As String)
        ' Items(Id) below assumes Id is the index of the item just added, which holds because
        ' SearchDevice clears the list and then passes Id counting up from 0.
        LstDevice.Items.Add(ssid)
        LstDevice.Items(Id).SubItems.Add(ipAdrs)
        LstDevice.Items(Id).SubItems.Add(mode)
        LstDevice.Items(Id).SubItems.Add(version)
    End Sub

    ''' <summary>
    ''' リスト選択されたIPアドレスを取得します
    ''' </summary>
    ''' <returns></returns>
    Private Function GetLstData() As String
        ' Reads the IP address column of the first selected row; callers check that a row is
        ' selected before calling it.
        Return LstDevice.SelectedItems(0).SubItems(1).Text
    End Function

    ''' <summary>
    ''' COMポートのListをクリアします
    ''' </summary>
    Private Sub ClearCmbData()
        CmbComPort.Items.Clear()
    End Sub

    ''' <summary>
    ''' COMポートのリストに追加します
    ''' </summary>
    ''' <param name="portName">COMポート名</param>
    Private Sub SetCmbData(ByVal portName As String)
        CmbComPort.Items.Add(portName)
        ' Reset after every add, so the first port in the list stays the selected one.
        CmbComPort.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' ボタンの有効、無効を切り替えます
    ''' </summary>
    ''' <param name="btn">ボタン名</param>
    ''' <param name="fEnable">ボタン有効・無効</param>
    Private Sub EnableBtnData(ByVal btn As Button, ByVal fEnable As Boolean)
        btn.Enabled = fEnable
    End Sub

    ''' <summary>
    ''' Form Load時の処理です
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub SOLNOTRO_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Manual reset means the handle stays signalled until it is reset again, so SearchDevice
        ' resets it before each scan.
        WaitHandle = New EventWaitHandle(False, EventResetMode.ManualReset)
        WaitHandle.Reset()
        ReScan()
    End Sub

    ''' <summary>
    ''' Form Closing時の処理です
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub SOLNOTRO_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If FrmScanMsg IsNot Nothing Then
            If FrmScanMsg.IsDisposed = False Then
                FrmScanMsg.Close()
            End If
        End If
        If FrmLEDMsg IsNot Nothing Then
            If FrmLEDMsg.IsDisposed = False Then
                FrmLEDMsg.Close()
            End If
        End If
        ' Message forms are closed first because the background procs that own them may still be
        ' running.
        WaitHandle.Close()
    End Sub

    ''' <summary>
    ''' ReScanボタンクリック時の処理です
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub BtnReScan_Click(sender As Object, e As EventArgs) Handles BtnReScan.Click
        ReScan()
    End Sub

    ''' <summary>
    ''' 終了ボタンクリック時の処理です
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub BtnExit_Click(sender As Object, e As EventArgs) Handles BtnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' LED確認ボタンクリック時の処理です
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub BtnLED_Click(sender As Object, e As EventArgs) Handles BtnLED.Click
        If (LstDevice.Items.Count > 0) Then
            If (LstDevice.SelectedIndices.Count = 0) Then
                MessageBox.Show("デバイスを選択していません")
                Return
            End If

            ' Buttons stay disabled until LEDProc turns them back on, on both its success path and
            ' its failure path, which prevents a second LED run or scan meanwhile.
            BtnReScan.Enabled = False
            BtnLED.Enabled = False
            BtnTCPIP.Enabled = False
            BtnComPort.Enabled = False
            BtnExit.Enabled = False

            Task.Run(Sub() LEDProc())
        Else
            MessageBox.Show("デバイスがありません")
        End If
    End Sub

    ''' <summary>
    ''' LED確認モードに遷移します
    ''' </summary>
    Private Sub LEDProc()
        Dim tcpClient As TcpClient
        Dim stream As NetworkStream
        Dim sendBytes() As Byte
        Dim ipAdrs As String
        Dim ip As IPAddress
        Dim port As Integer

        Try
            ' Runs on a pool thread, so the selected address is read on the UI thread through
            ' Invoke.
            ipAdrs = CStr(LstDevice.Invoke(GetLst))
            ip = IPAddress.Parse(ipAdrs)
            port = 5074
            tcpClient = New TcpClient(ip.ToString, port)
            stream = tcpClient.GetStream()
            ' The 1000 ms read timeout is what ends each writeReadCommand read loop if the device
            ' keeps the connection open.
            stream.ReadTimeout = 1000
            stream.WriteTimeout = 1000

            ' The progress dialog runs modally on its own thread, so this thread can keep sending
            ' commands while it is shown.
            LedThread = New Thread(AddressOf LEDMsgProc) '新しいスレッドを作成します
            LedThread.Start() 'スレッドを開始します
            sendBytes = New Byte(5) {&H24, &H24, &H24, &H0D, &H0A, &H00} '$$$<CR><LF>
            Call writeReadCommand(stream, sendBytes) 'コマンド送信
            ' Three cycles of two commands, each followed by a 1 s sleep, so this loop takes at
            ' least 6 s plus read time.
            For i As Integer = 0 To 2
                sendBytes = New Byte(17) {&H73, &H65, &H74, &H20, &H73, &H79, &H73, &H20, &H6C, &H65, &H64, &H20, &H30, &H78, &H32, &H0D, &H0A, &H00} 'set sys led 0x2<CR><LF>
                Call writeReadCommand(stream, sendBytes) 'コマンド送信
                Thread.Sleep(1000)
                sendBytes = New Byte(17) {&H73, &H65, &H74, &H20, &H73, &H79, &H73, &H20, &H6C, &H65, &H64, &H20, &H30, &H78, &H33, &H0D, &H0A, &H00} 'set sys led 0x3<CR><LF>
                Call writeReadCommand(stream, sendBytes) 'コマンド送信
                Thread.Sleep(1000)
            Next
            sendBytes = New Byte(6) {&H65, &H78, &H69, &H74, &H0D, &H0A, &H00} 'exit<CR><LF>
            Call writeReadCommand(stream, sendBytes) 'コマンド送信
            stream.Close()
            tcpClient.Close()
            BtnReScan.Invoke(EnableBtn, BtnReScan, True)
            BtnLED.Invoke(EnableBtn, BtnLED, True)
            BtnTCPIP.Invoke(EnableBtn, BtnTCPIP, True)
            BtnComPort.Invoke(EnableBtn, BtnComPort, True)
            BtnExit.Invoke(EnableBtn, BtnExit, True)
            ' The FrmLED field is set by LEDMsgProc on its own thread.
            FrmLEDMsg.Close()
        Catch ex As Exception
            BtnReScan.Invoke(EnableBtn, BtnReScan, True)
            BtnLED.Invoke(EnableBtn, BtnLED, True)
            BtnTCPIP.Invoke(EnableBtn, BtnTCPIP, True)
            BtnComPort.Invoke(EnableBtn, BtnComPort, True)
            BtnExit.Invoke(EnableBtn, BtnExit, True)
            ' A refused connection fails before the message dialog is shown.
            FrmLEDMsg?.Close()
        End Try
    End Sub

    ''' <summary>
    ''' LED確認中のメッセージを表示します
    ''' </summary>
    Private Sub LEDMsgProc()
        FrmLEDMsg = New FrmLED()
        FrmLEDMsg.ShowDialog()
    End Sub

    ''' <summary>
    ''' コマンド送信
    ''' </summary>
    ''' <param name="mStream">ネットワークストリーム</param>
    ''' <param name="writeBuf">送信データ</param>
    ''' <returns>受信データ</returns>
    Public Function writeReadCommand(mStream As NetworkStream, writeBuf() As Byte) As Byte()
        Dim readBuf() As Byte
        Dim ms As New System.IO.MemoryStream()
        Dim buf(256) As Byte
        Dim len As Integer
        Dim total As Integer

        len = 0
        total = 0
        If writeBuf.Length <> 0 Then
            Try
                ' Length - 1 leaves out the trailing &H00 of each command array, so only the text
                ' and CR LF are sent.
                mStream.Write(writeBuf, 0, writeBuf.Length - 1)
                ' Reads until Read returns 0 (peer closed) or throws, for example on the stream's
                ' read timeout. The Catch then drops the error, and the bytes gathered so far are
                ' returned by the final ToArray. The 257-byte buffer only sets the chunk size.
                len = mStream.Read(buf, 0, buf.Length)
                Do While len > 0
                    ms.Write(buf, 0, len)
                    total += len
                    len = mStream.Read(buf, 0, buf.Length)
                Loop
                readBuf = ms.ToArray()
                Return readBuf
            Catch ex As Exception
                If total > 0 Then
                    readBuf = ms.ToArray()
                End If
            End Try
        End If

        readBuf = ms.ToArray()
        Return readBuf
    End Function

    ''' <summary>
    ''' TCP/IPボタンクリック時の処理です
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub BtnTCPIP_Click(sender As Object, e As EventArgs) Handles BtnTCPIP.Click
        If (LstDevice.Items.Count > 0) Then
            If (LstDevice.SelectedIndices.Count = 0) Then
                MessageBox.Show("デバイスを選択していません")
                Return
            End If

            ' connectType 0 tells Terminal to use IPAdrs, and 1 (below) to use PortName; the main
            ' form stays hidden until the modal dialog returns.
            Dim form As New Terminal()
            Me.Visible = False
            form.IPAdrs = LstDevice.SelectedItems(0).SubItems(1).Text
            form.connectType = 0
            form.ShowDialog(Me)
            form.Dispose()
            Me.Visible = True
        Else
            MessageBox.Show("デバイスがありません")
        End If
    End Sub

    ''' <summary>
    ''' COMポートのCBOXに接続ボタンクリック時の処理です
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub BtnComPort_Click(sender As Object, e As EventArgs) Handles BtnComPort.Click
        Dim form As New Terminal()
        Me.Visible = False
        ' CmbComPort.Text is used as it is, so an empty combo box passes an empty port name.
        form.PortName = CmbComPort.Text
        form.connectType = 1
        form.ShowDialog(Me)
        form.Dispose()
        Me.Visible = True
    End Sub

    ''' <summary>
    ''' デバイスの再スキャンを行います
    ''' </summary>
    Private Sub ReScan()
        TxtSelectDevice.Text = String.Empty
        BtnReScan.Enabled = False
        BtnLED.Enabled = False
        BtnTCPIP.Enabled = False
        BtnComPort.Enabled = False
        BtnExit.Enabled = False
        ' The device scan runs off the UI thread; DeviceScanProc turns the buttons back on when it
        ' finishes.
        Task.Run(Sub() DeviceScanProc())
    End Sub

    Private Sub DeviceScanProc()
        ScanThread = New Thread(AddressOf DeviceScanMsgProc) '新しいスレッドを作成します
        ScanThread.Start() 'スレッドを開始します
        ' Network devices are searched first and COM ports second; SearchDevice blocks until the
        ' UDP receive ends.
        SearchDevice()
        SearchCom()
        BtnReScan.Invoke(EnableBtn, BtnReScan, True)
        BtnLED.Invoke(EnableBtn, BtnLED, True)
        BtnTCPIP.Invoke(EnableBtn, BtnTCPIP, True)
        BtnComPort.Invoke(EnableBtn, BtnComPort, True)
        BtnExit.Invoke(EnableBtn, BtnExit, True)
        ' FrmScanMsg is assigned by DeviceScanMsgProc on the progress thread started above.
        FrmScanMsg.Close()
    End Sub

    Private Sub DeviceScanMsgProc()
        FrmScanMsg = New FrmScan()
        FrmScanMsg.ShowDialog()
    End Sub

    ''' <summary>
    ''' デバイスの検索を行います
    ''' </summary>
    Private Sub SearchDevice()
        Dim isRecived As Boolean = False

        'Listをクリアします
        LstDevice.Invoke(ClearLst)
        ' Cleared before udpReceive starts, because udpReceive uses TryAdd and would keep entries
        ' from the last scan.
        foundList.Clear()
        WaitHandle.Reset()
        ' udpReceive runs on another task, and WaitOne blocks here until it sets WaitHandle.
        Task.Run(Sub() udpReceive(True))
        WaitHandle.WaitOne()
        ' foundList holds only this scan's devices. With no entries, this loop sleeps 10 times at
        ' 1 s each.
        For cnt As Integer = 0 To 9
            Dim Id As Integer = 0
            For Each dic In foundList
                isRecived = True
                Dim ssid As String = dic.Value.SSID
                Dim version As String = dic.Value.Version
                Dim mode As String = dic.Value.Mode
                Dim ipAdrs As String = dic.Value.IPAdrs

                ' Id restarts at 0 on each pass, matching the row index SetLstData expects in the
                ' cleared list.
                LstDevice.Invoke(SetLst, Id, ssid, ipAdrs, mode, version)
                Id += 1
            Next
            If isRecived Then
                Exit For
            End If
            Thread.Sleep(1000)
        Next
    End Sub

    ''' <summary>
    ''' UDPマルチキャストパケットの受信を行います
    ''' </summary>
    ''' <param name="getWiFiMode">Wi-Fiモードを取得するかのフラグ</param>
    Public Sub udpReceive(getWiFiMode As Boolean)
        Dim info As DeviceInfo
        Dim i As Integer
        Dim k As Integer
        Dim j As Integer
        Dim temp_version As Byte()
        Dim ssid As String
        Dim mac As String
        Dim version As String
        Dim mode As String
        Dim con As Byte
        Dim getCount As Byte
        Dim ePort As Integer

        Dim n As Integer = 0
        con = 0
        Try
            ' Binds every local interface on port 5073. ReceiveTimeout makes Receive throw a
            ' SocketException after 20 s with no packet, which the Catch below turns into a normal
            ' end of the scan.
            rcvClient = New UdpClient(New System.Net.IPEndPoint(System.Net.IPAddress.Any, 5073))
            rcvClient.Client.ReceiveTimeout = 20000
            ' At most 11 packets are read per scan, counting the ones that fail the checks below.
            For getCount = 0 To 10
                Dim ep As System.Net.IPEndPoint = Nothing

                Dim rcvBytes As Byte() = rcvClient.Receive(ep)
                ' Accepts only packets sent from port 5073 that are at least 138 bytes long, so
                ' the fixed fields at offsets 0 to 5, 6, and 106 to 137 all exist.
                If ep.Port = 5073 AndAlso rcvBytes.Length >= 106 + 32 Then
                    'MACアドレス
                    mac = String.Format("{0:X2}:{1:X2}:{2:X2}:{3:X2}:{4:X2}:{5:X2}", rcvBytes(0), rcvBytes(1), rcvBytes(2), rcvBytes(3), rcvBytes(4), rcvBytes(5))
                    'SSID
                    ssid = Encoding.ASCII.GetString(rcvBytes, 106, 32)
                    j = 0
                    k = 0
                    ' Keeps the position just after the last occurrence of the three-byte marker;
                    ' j stays 0 when the marker is absent.
                    For i = 0 To rcvBytes.Length - 3
                        'Verと一致したら
                        If rcvBytes(i) = &H56 AndAlso rcvBytes(i + 1) = &H65 AndAlso rcvBytes(i + 2) = &H72 Then
                            'その場所を記録
                            j = i + 3
                        End If
                    Next
                    ' k ends on the last comma at or after j, so the version is the bytes from j
                    ' up to that comma.
                    For i = j To rcvBytes.Length - 1
                        'コンマがあったらその場所を記録
                        If rcvBytes(i) = &H2C Then
                            k = i
                        End If
                    Next

                    ' With no comma after j, k equals j. ReDim then gets an upper bound of -1,
                    ' which gives an empty array, and the version is an empty string.
                    If k < j Then
                        k = j
                    End If
                    ReDim temp_version(k - j - 1)
                    For i = j To k - 1
                        temp_version(i - j) = rcvBytes(i)
                    Next
                    'バージョン取得
                    version = Encoding.ASCII.GetString(temp_version)
                    ' Byte 6 gives the mode: 0 and 1 each have a name, and any other value is
                    ' shown as Provisioning.
                    If rcvBytes(6) = 0 Then
                        mode = "インフラストラクチャ"
                    ElseIf rcvBytes(6) = 1 Then
                        mode = "アクセスポイント"
                    Else
                        'デフォルトはProvisioning
                        mode = "Provisioning"
                    End If

                    info.SSID = ssid
                    info.MacAdrs = mac
                    info.Mode = mode
                    info.Version = version
                    info.IPAdrs = ep.Address.ToString()

                    Dim s2 As String
                    Dim s3 As String
                    Dim s4 As String

                    '検索
                    s2 = info.IPAdrs
                    ' Three IndexOf/Substring steps remove the first three dotted parts of the
                    ' sender address, so ePort is its last part; for an address ending in .23,
                    ' ePort is 23.
                    j = s2.IndexOf(".")
                    'それ以降の文字列
                    s3 = s2.Substring(j + 1, s2.Length - j - 1)
                    '検索
                    j = s3.IndexOf(".")
                    'それ以降の文字列
                    s4 = s3.Substring(j + 1, s3.Length - j - 1)
                    '検索
                    j = s4.IndexOf(".")
                    'それ以降の文字列
                    ePort = Integer.Parse(s4.Substring(j + 1, s4.Length - j - 1))

                    ' n remembers the first key of the scan; if that key shows up again, the
                    ' device has repeated itself and the loop ends early.
                    If n = 0 Then
                        n = ePort
                    Else
                        If ePort = n Then
                            Exit For
                        End If
                    End If

                    ' Keys are the address's last part, so a repeat from the same sender, or a
                    ' sender on another subnet with the same last part, is not added again.
                    If foundList.TryAdd(ePort, info) Then
                        con += 1
                    End If
                End If
            Next

            rcvClient.Close()
            ' Setting the handle here and in each handled Catch releases SearchDevice's WaitOne.
            ' Exception types not caught here leave it unset.
            WaitHandle.Set()
        Catch ex As ObjectDisposedException
            WaitHandle.Set()
        Catch ex As NullReferenceException
            WaitHandle.Set()
        Catch ex As SocketException
            If rcvClient IsNot Nothing Then
                rcvClient.Close()
            End If
            WaitHandle.Set()
        End Try
    End Sub

    ''' <summary>
    ''' Listのセレクトインデックスが変わった時の処理です
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub LstDevice_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstDevice.SelectedIndexChanged
        If (LstDevice.SelectedItems.Count > 0) Then
            ' Copies the SSID column of the selected row into the text box; with nothing selected,
            ' the box is emptied.
            If (LstDevice.SelectedItems(0).Index >= 0) Then
                TxtSelectDevice.Text = LstDevice.SelectedItems(0).SubItems(0).Text
            End If
        Else
            TxtSelectDevice.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' COMポートの検索を行います
    ''' </summary>
    Private Sub SearchCom()
        CmbComPort.Invoke(ClearCmb)
        ' Read-only open of the registry key that lists serial ports; each value's data is a port
        ' name, and the key can be absent when there are no ports, which the Nothing check covers.
        Dim reg As RegistryKey = Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM", False)

        If reg IsNot Nothing Then
            '取得した値らの名前をすべて取得する場合
            Dim valueNames() As String = reg.GetValueNames()
            For Each valueName As String In valueNames
                ' GetValue returns Object, which the delegate Invoke passes to SetCmbData as its
                ' portName argument.
                CmbComPort.Invoke(SetCmb, reg.GetValue(valueName))
            Next
            reg.Close()
        End If
    End Sub
End Class
