/*
 * A Windows form that acts as a plain text terminal to one device, over TCP port 5074 or a
 * 9600-baud 8N1 serial port, chosen by connectType. The caller must set connectType and IPAdrs or
 * PortName before the form loads, because Load opens the link from them. TCP data is polled on a
 * dedicated thread; serial data arrives through the port's DataReceived event. Both paths decode
 * bytes as ASCII and append them to the receive box through SetTxt, which marshals to the UI
 * thread. The shared fReceive flag stops both loops when the user disconnects or closes the
 * window.
 */
using System.Net.Sockets;
using System.IO.Ports;
using System.Net;
using System.Text;

namespace GarvoVel;


public class Terminal : System.Windows.Forms.Form
{
    //接続タイプ(0=無線、1=有線)
    public int connectType;
    //シリアルポート関連
    private SerialPort SerialPort;
    public string PortName;

    //ソケット関連
    private NetworkStream mStream;
    private TcpClient mClient;
    /// <summary>
    /// Stays null when the connect wait fails, hence the null-conditional calls on disconnect.
    /// </summary>
    private Thread? ReceiveThread;
    public string IPAdrs;

    private System.ComponentModel.IContainer? components = null;
    delegate void SetTxtCallback(System.Windows.Forms.TextBox Txt, string text);


    private System.Windows.Forms.Label label1;
    private System.Windows.Forms.Label label2;
    private System.Windows.Forms.TextBox TxtSendData;
    private System.Windows.Forms.TextBox TxtRecvData;
    private System.Windows.Forms.Button BtnSend;
    private System.Windows.Forms.Button BtnRecvClear;
    private System.Windows.Forms.Button BtnDisconnect;

    /// <summary>
    /// 指定したテキストボックスに値を追加するメソッドです。
    /// </summary>
    /// <param name="Txt">追加先のテキストボックス</param>
    /// <param name="text">追加する値</param>
    void SetTxt(System.Windows.Forms.TextBox Txt, string text)
    {
        // Receivers call this off the UI thread, so the call re-enters SetTxt on the UI thread
        // through BeginInvoke, without waiting for it.
        if (Txt.InvokeRequired)
        {
            SetTxtCallback d = new SetTxtCallback(SetTxt);
            this.BeginInvoke(d, new object[] { Txt, text });
        }
        else
        {
            Txt.AppendText(text);
        }
    }

    /// <summary>
    /// 通信切断用
    /// </summary>
    bool fReceive = true;

    public Terminal()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Gathers one burst into a 1024-byte buffer and shows it when a 50 ms pause brings no new
    /// bytes. For example, if 30 bytes are waiting, the first pass reads 30, the second reads 0,
    /// and 30 characters are shown.
    /// </summary>
    void SerialPort_DataReceived(object sender, SerialDataReceivedEventArgs e)
    {
        int ReadLength = 0;
        byte[] packet = new byte[1024];
        int pStartPos = 0;

        while (fReceive)
        {
            // Capped to the free space, so a full buffer reads 0 and ends the loop; anything
            // beyond 1024 bytes is left for a later event.
            ReadLength = Math.Min(SerialPort.BytesToRead, packet.Length - pStartPos);
            SerialPort.Read(packet, pStartPos, ReadLength);
            pStartPos += ReadLength;
            // The pause lets the rest of the same burst arrive so it is shown together.
            Thread.Sleep(50);
            if (ReadLength <= 0)
            {
                break;
            }
        }
        if (pStartPos > 0)
        {
            SetTxt(TxtRecvData, Encoding.ASCII.GetString(packet, 0, pStartPos));
        }
    }

    private void Terminal_Load(object sender, System.EventArgs e)
    {
        if (connectType == 0)
        {
            int timeout = 3000;

            const int PORT_NO = 5074;

            IPAddress adrs = IPAddress.Parse(IPAdrs);

            mClient = new TcpClient();
            // The same 3000 ms is also used below as the limit for the connect wait.
            mClient.ReceiveTimeout = mClient.SendTimeout = timeout;

            var result = mClient.BeginConnect(adrs, PORT_NO, null, null);

            // On timeout the form stays open with no stream; Send then gets false from
            // writeCommand and nothing is sent.
            if (!result.AsyncWaitHandle.WaitOne(TimeSpan.FromMilliseconds(timeout)))
            {
                return;
            }

            // A refused connection ends the wait at once; the window stays open as above.
            if (!mClient.Connected)
            {
                return;
            }

            if (mStream == null)
            {
                mStream = mClient.GetStream();
            }

            ReceiveThread = new Thread(new ThreadStart(ReceiveProc));
            ReceiveThread.Start();
        }
        else if (connectType == 1)
        {
            SerialPort = new SerialPort();
            SerialPort.PortName = PortName;
            SerialPort.BaudRate = 9600;
            SerialPort.DataBits = 8;
            SerialPort.Parity = Parity.None;
            SerialPort.StopBits = StopBits.One;
            SerialPort.Handshake = Handshake.None;
            SerialPort.ReadTimeout = 5000;
            SerialPort.WriteTimeout = 5000;
            SerialPort.RtsEnable = true;

            SerialPort.DataReceived += new SerialDataReceivedEventHandler(SerialPort_DataReceived);


            SerialPort.Open();
            // Drops bytes queued before the port opened, so only later traffic is shown.
            SerialPort.DiscardInBuffer();
            SerialPort.DiscardOutBuffer();
        }
    }

    private void BtnSend_Click(object sender, System.EventArgs e)
    {
        if (connectType == 0)
        {
            writeCommand(mStream, Encoding.ASCII.GetBytes(TxtSendData.Text));
        }
        else if (connectType == 1)
        {
            byte[] Req_Byte = Encoding.ASCII.GetBytes(TxtSendData.Text);

            SerialPort.Write(Req_Byte, 0, TxtSendData.Text.Length);
        }
        TxtSendData.Text = string.Empty;
    }

    private void BtnRecvClear_Click(object sender, System.EventArgs e)
    {
        TxtRecvData.Text = string.Empty;
    }

    private void BtnDisconnect_Click(object sender, System.EventArgs e)
    {
        // Cleared first, so both loops stop before their stream or port goes away.
        fReceive = false;
        if (connectType == 0)
        {
            if (mStream != null)
            {
                mStream.Dispose();
                mStream = null;
            }
            if (mClient != null)
            {
                mClient.Dispose();
                mClient = null;
            }

            ReceiveThread?.Interrupt();
            // Join blocks until ReceiveProc sees the cleared flag and returns.
            ReceiveThread?.Join();
        }
        else if (connectType == 1)
        {
            SerialPort.Close();
        }

        // Closing raises FormClosed, which clears fReceive again.
        this.Close();
    }

    private void Terminal_FormClosed(object sender, FormClosedEventArgs e)
    {
        // Closing by the title bar must also stop the receive loop, or its thread keeps the
        // program running.
        fReceive = false;
    }

    /// <summary>
    /// ストリームに対してコマンドを送信するメソッドです。
    /// </summary>
    /// <param name="mOutputStream">コマンド送信先ストリーム</param>
    /// <param name="writeBuf">コマンド送信先のuint8_tの配列</param>
    public static bool writeCommand(Stream mOutputStream, byte[] writeBuf)
    {
        if (writeBuf != null)
        {
            try
            {
                if (mOutputStream != null)
                {
                    mOutputStream.Write(writeBuf, 0, writeBuf.Length);
                    return true;
                }
            }
            catch (Exception)
            {
            }
        }

        return false;
    }


    /// <summary>
    /// Each outer pass collects bytes into a fresh MemoryStream until a read times out or returns
    /// 0, then shows what was gathered.
    /// </summary>
    private void ReceiveProc()
    {
        int pStartPos = 0;

        while (fReceive)
        {
            using (MemoryStream stream = new MemoryStream())
            {
                try
                {
                    pStartPos = 0;

                    if (mStream != null)
                    {
                        byte[] packet = new byte[256];
                        // The 10 ms timeout makes a short pause end the inner loop through a
                        // caught exception. It replaces the 3000 ms receive timeout set at
                        // connect.
                        mStream.ReadTimeout = 10;
                        int readSize;
                        while ((readSize = mStream.Read(packet, 0, packet.Length)) > 0)
                        {
                            stream.Write(packet, 0, readSize);
                            pStartPos += readSize;
                        }
                    }
                }
                catch (IOException)
                {
                }
                catch (SocketException)
                {
                }
                catch (Exception)
                {
                }

                // Bytes read before a timeout exception are still counted and shown.
                if (pStartPos > 0)
                {
                    SetTxt(TxtRecvData, Encoding.ASCII.GetString(stream.ToArray()));
                }
            }
        }
    }
    /// <summary>
    /// 使用されているリソースに後処理を実行します。
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        // InitializeComponent never assigns components, so only the base disposal runs.
        if (disposing && (components != null))
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }


    /// <summary>
    /// Besides building the layout, this wires Load and FormClosed, which open the link and stop
    /// the receive loops.
    /// </summary>
    private void InitializeComponent()
    {
        label1 = new System.Windows.Forms.Label();
        label2 = new System.Windows.Forms.Label();
        TxtSendData = new System.Windows.Forms.TextBox();
        TxtRecvData = new System.Windows.Forms.TextBox();
        BtnSend = new System.Windows.Forms.Button();
        BtnRecvClear = new System.Windows.Forms.Button();
        BtnDisconnect = new System.Windows.Forms.Button();
        SuspendLayout();
        // 
        // label1
        // 
        label1.AutoSize = true;
        label1.Location = new System.Drawing.Point(12, 9);
        label1.Name = "label1";
        label1.Size = new System.Drawing.Size(57, 15);
        label1.TabIndex = 0;
        label1.Text = "送信データ";
        // 
        // label2
        // 
        label2.AutoSize = true;
        label2.Location = new System.Drawing.Point(12, 174);
        label2.Name = "label2";
        label2.Size = new System.Drawing.Size(57, 15);
        label2.TabIndex = 0;
        label2.Text = "受信データ";
        // 
        // TxtSendData
        // 
        TxtSendData.Location = new System.Drawing.Point(25, 27);
        TxtSendData.Multiline = true;
        TxtSendData.Name = "TxtSendData";
        TxtSendData.ScrollBars = System.Windows.Forms.ScrollBars.Both;
        TxtSendData.Size = new System.Drawing.Size(247, 130);
        TxtSendData.TabIndex = 1;
        // 
        // TxtRecvData
        // 
        TxtRecvData.Location = new System.Drawing.Point(25, 208);
        TxtRecvData.Multiline = true;
        TxtRecvData.Name = "TxtRecvData";
        TxtRecvData.ScrollBars = System.Windows.Forms.ScrollBars.Both;
        TxtRecvData.Size = new System.Drawing.Size(247, 115);
        TxtRecvData.TabIndex = 2;
        // 
        // BtnSend
        // 
        BtnSend.Location = new System.Drawing.Point(302, 36);
        BtnSend.Name = "BtnSend";
        BtnSend.Size = new System.Drawing.Size(117, 23);
        BtnSend.TabIndex = 3;
        BtnSend.Text = "送信";
        BtnSend.UseVisualStyleBackColor = true;
        BtnSend.Click += new System.EventHandler(BtnSend_Click);
        // 
        // BtnRecvClear
        // 
        BtnRecvClear.Location = new System.Drawing.Point(302, 258);
        BtnRecvClear.Name = "BtnRecvClear";
        BtnRecvClear.Size = new System.Drawing.Size(117, 23);
        BtnRecvClear.TabIndex = 4;
        BtnRecvClear.Text = "受信データのクリア";
        BtnRecvClear.UseVisualStyleBackColor = true;
        BtnRecvClear.Click += new System.EventHandler(BtnRecvClear_Click);
        // 
        // BtnDisconnect
        // 
        BtnDisconnect.Location = new System.Drawing.Point(302, 300);
        BtnDisconnect.Name = "BtnDisconnect";
        BtnDisconnect.Size = new System.Drawing.Size(117, 23);
        BtnDisconnect.TabIndex = 5;
        BtnDisconnect.Text = "切断";
        BtnDisconnect.UseVisualStyleBackColor = true;
        BtnDisconnect.Click += new System.EventHandler(BtnDisconnect_Click);
        // 
        // Terminal
        // 
        AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        ClientSize = new System.Drawing.Size(457, 345);
        Controls.Add(BtnDisconnect);
        Controls.Add(BtnRecvClear);
        Controls.Add(BtnSend);
        Controls.Add(TxtRecvData);
        Controls.Add(TxtSendData);
        Controls.Add(label2);
        Controls.Add(label1);
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
        Name = "Terminal";
        Text = "Terminal";
        Load += new System.EventHandler(Terminal_Load);
        FormClosed += new System.Windows.Forms.FormClosedEventHandler(Terminal_FormClosed);
        ResumeLayout(false);
        PerformLayout();

    }
}
