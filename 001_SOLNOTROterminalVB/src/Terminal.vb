' Opens a text terminal to a device over TCP or a serial port, chosen by connectType before the
' form loads, and shows received ASCII text in TxtRecvData. Load connects. For TCP it starts a
' background loop that calls readResponse repeatedly, while for serial the port's DataReceived
' event drives DataReceivedHandler. Both receive paths pass text to the UI thread through the
' SetTxt delegate and stop once fReceive is cleared. Sending writes TxtSendData's text to
' whichever link is open, and disconnecting or closing the form clears fReceive and releases the
' stream, client or port.
Imports System.IO
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class Terminal
    Public IPAdrs As String                        '' ホスト名
    ''' <summary>
    ''' The caller must set this before the form loads; any value other than 0 or 1 opens no
    ''' connection.
    ''' </summary>
    Public connectType As Integer                  '' 0:ETH, 1:SERIAL
    Public PortName As String                      '' COM名
    Public port As Integer                         '' port番号
    Public ip As IPAddress                         '' IPアドレス
    Public client As TcpClient                     '' TCPクライアント
    Public mStream As NetworkStream                '' ネットワークストリーム
    ''' <summary>
    ''' The UI thread and the receive paths share this flag; setting it to False ends the TCP loop
    ''' and the serial read loop.
    ''' </summary>
    Public fReceive As Boolean = True              '' 受信スレッドフラグ
    Public serial As IO.Ports.SerialPort           '' シリアル
#Region "スレッド"
    Delegate Sub SetTxtDataDelegate(ByVal text As String)
    ''' <summary>
    ''' Created once so that both receive paths can pass it to Invoke.
    ''' </summary>
    Dim SetTxt As SetTxtDataDelegate = New SetTxtDataDelegate(AddressOf SetTxtData)
    Private Sub SetTxtData(ByVal text As String)
        TxtRecvData.AppendText(text)
    End Sub
#End Region
    Private Sub Terminal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If (connectType = 0) Then
            ''----------------------------------------------------------
            ''[ETH]
            ''----------------------------------------------------------
            ip = IPAddress.Parse(IPAdrs)                   '' IPアドレス
            ' Any port value set before Load is overwritten here.
            port = 5074                                    '' port番号
            '' 接続
            Try
                client = New TcpClient(ip.ToString, port)  '' TCPソケット
            Catch ex As SocketException
                ' The device is offline or refused the connection, so the terminal closes at once.
                Close()
                Return
            End Try
            mStream = client.GetStream                     '' NetworkStream 
            ' With a 10 ms read timeout, Read throws soon after the device stops sending, which is
            ' how readResponse ends a burst and returns what it has gathered.
            mStream.ReadTimeout = 10
            mStream.WriteTimeout = 1000

            '' スレッド処理
            Task.Run(Sub()

                         ReceiveProc()

                     End Sub)
        ElseIf connectType = 1 Then
            ''----------------------------------------------------------
            ''[WiFi]
            ''----------------------------------------------------------
            serial = New System.IO.Ports.SerialPort
            Try
                '' 通信パラメーター設定
                serial.PortName = PortName                    '' COM名
                serial.BaudRate = 9600                        '' ボーレート
                serial.DataBits = 8                           '' データビット
                serial.Parity = Parity.None                   '' パリティビット
                serial.StopBits = StopBits.One                '' ストップビット
                serial.Handshake = Handshake.None             '' フロー制御
                serial.ReadTimeout = 5000                     '' ミリ秒での受信データタイムアウト値
                serial.WriteTimeout = 5000                    '' ミリ秒での送信データタイムアウト値
                serial.RtsEnable = True                       '' RTS
                '' 受信イベント
                AddHandler serial.DataReceived, AddressOf DataReceivedHandler

                '' 接続
                serial.Open()
            Catch ex As Exception
                ' No port is chosen, or the port cannot be opened, so the terminal closes at once.
                Close()
                Return
            End Try
            ' Bytes left in the driver buffers from before Open are dropped, so the display starts
            ' with fresh data.
            serial.DiscardInBuffer()
            serial.DiscardOutBuffer()
        End If
    End Sub

    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        ''送信 
        If connectType = 0 Then
            '' [etehrnet]
            writeCommand(mStream, Encoding.ASCII.GetBytes(TxtSendData.Text))
        ElseIf connectType = 1 Then
            '' [wifi]
            serial.Write(TxtSendData.Text.ToCharArray(), 0, TxtSendData.Text.Length)
        End If
        TxtSendData.Text = String.Empty
    End Sub

    Private Sub BtnRecvClear_Click(sender As Object, e As EventArgs) Handles BtnRecvClear.Click
        ''受信データクリア
        TxtRecvData.Text = String.Empty
    End Sub

    Private Sub BtnDisConnect_Click(sender As Object, e As EventArgs) Handles BtnDisConnect.Click
        ''切断
        fReceive = False
        If connectType = 0 Then
            '' [ETH]
            mStream.Dispose()
            client.Dispose()
        ElseIf connectType = 1 Then
            '' [WiFi]
            serial.Close()
        End If
        ' Close raises FormClosed, which runs the same cleanup again through its null-conditional
        ' calls.
        Close()
    End Sub

    Private Sub Terminal_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Closing by the title bar ends the session as 切断 does.
        fReceive = False
        ' The null-conditional calls cover a form that closed before any connection was made.
        mStream?.Dispose()
        client?.Dispose()
        serial?.Close()
    End Sub
    ''----------------------------------------------------------
    ''ethernet
    ''----------------------------------------------------------
#Region "送信"
    Public Sub writeCommand(ByVal mOutputStream As NetworkStream, ByVal writeBuf As Byte())
        ' An empty send box writes nothing.
        If writeBuf.Length = 0 Then
            Return
        End If
        Try
            ' Any write failure, such as the 1000 ms write timeout, is caught here, so the caller
            ' gets no signal of it.
            mOutputStream.Write(writeBuf, 0, writeBuf.Length)
        Catch e As System.Exception
        End Try
    End Sub
#End Region
#Region "受信"
    Public Function readResponse(ByVal mInputStream As NetworkStream) As Byte()
        Dim ms = New MemoryStream
        ' VB array bounds are inclusive, so this buffer takes up to 257 bytes per read.
        Dim buffer(256) As Byte
        Dim byteLen As Integer = 0
        Dim headIdx As Integer = 0

        Try
            byteLen = mInputStream.Read(buffer, 0, buffer.Length)

            ' Read returns 0 only when the peer closes the connection; otherwise the loop usually
            ' ends through the timeout exception.
            While byteLen > 0
                ms.Write(buffer, 0, byteLen)
                ' headIdx totals the bytes taken, so every exit path can choose between the
                ' collected bytes and an empty array.
                headIdx += byteLen
                byteLen = mInputStream.Read(buffer, 0, buffer.Length)
            End While

            If headIdx > 0 Then
                Return ms.ToArray
            Else
                Return New Byte() {}
            End If
        Catch e As IOException
            ' A read timeout lands here; for example, reads of 257 and 40 bytes followed by a
            ' timeout return all 297 bytes.
            If headIdx > 0 Then
                Return ms.ToArray
            Else
                Return New Byte() {}
            End If
        Catch e As SocketException
            If headIdx > 0 Then
                Return ms.ToArray
            Else
                Return New Byte() {}
            End If
        Catch e As Exception
            If headIdx > 0 Then
                Return ms.ToArray
            Else
                Return New Byte() {}
            End If
        End Try
    End Function

    Private Sub ReceiveProc()
        If connectType = 0 Then
            Do While (fReceive)
                Try
                    ' readResponse catches its own exceptions, so an empty result just means
                    ' nothing arrived in this pass.
                    Dim readBuf As Byte() = readResponse(mStream)
                    If readBuf.Length > 0 Then
                        ' Invoke runs SetTxt on the UI thread, since this loop runs on a
                        ' thread-pool thread. The new bytes are added to the box's text there.
                        TxtRecvData.Invoke(SetTxt, Encoding.ASCII.GetString(readBuf))
                    End If
                Catch ex As Exception

                End Try
            Loop
        End If

    End Sub
#End Region
    ''----------------------------------------------------------
    ''wifi
    ''----------------------------------------------------------
#Region "シリアル受信"
    Private Sub DataReceivedHandler(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)

        ' The inclusive bound gives this buffer 1025 bytes.
        Dim byte_rcv_all As Byte() = New Byte(1024) {}
        Dim byte_len As Integer = 0                              ' 受信サイズ
        Dim byte_idx As Integer = 0

        If (Me.connectType = 1) Then
            While (Me.fReceive)
                ' Each read is capped by the space left, so once the buffer is full the cap is 0
                ' and the loop exits. For example, 1000 bytes followed by 100 more are read as
                ' 1000, then 25, then 0, which leaves 75 for the next DataReceived event.
                byte_len = Math.Min(Me.serial.BytesToRead, byte_rcv_all.Length - byte_idx)
                Me.serial.Read(byte_rcv_all, byte_idx, byte_len)
                byte_idx += byte_len
                ' The 50 ms pause lets more bytes of the same message arrive before the next
                ' check, so one message usually shows as one piece.
                Threading.Thread.Sleep(50)
                If (byte_len <= 0) Then
                    Exit While
                End If
            End While
            If (byte_idx > 0) Then
                ' The serial event runs on a thread other than the UI thread, so the text goes
                ' through Invoke.
                Me.TxtRecvData.Invoke(Me.SetTxt, Encoding.ASCII.GetString(byte_rcv_all, 0, byte_idx))
            End If
        End If
    End Sub
#End Region
End Class
