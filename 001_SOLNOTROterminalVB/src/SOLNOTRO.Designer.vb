<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SOLNOTRO
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.BtnReScan = New System.Windows.Forms.Button()
        Me.BtnExit = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.BtnTCPIP = New System.Windows.Forms.Button()
        Me.BtnLED = New System.Windows.Forms.Button()
        Me.TxtSelectDevice = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LstDevice = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.BtnComPort = New System.Windows.Forms.Button()
        Me.CmbComPort = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnReScan
        '
        Me.BtnReScan.Location = New System.Drawing.Point(317, 12)
        Me.BtnReScan.Name = "BtnReScan"
        Me.BtnReScan.Size = New System.Drawing.Size(75, 23)
        Me.BtnReScan.TabIndex = 0
        Me.BtnReScan.Text = "再スキャン"
        Me.BtnReScan.UseVisualStyleBackColor = True
        '
        'BtnExit
        '
        Me.BtnExit.Location = New System.Drawing.Point(306, 416)
        Me.BtnExit.Name = "BtnExit"
        Me.BtnExit.Size = New System.Drawing.Size(75, 23)
        Me.BtnExit.TabIndex = 1
        Me.BtnExit.Text = "終了"
        Me.BtnExit.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.BtnTCPIP)
        Me.GroupBox1.Controls.Add(Me.BtnLED)
        Me.GroupBox1.Controls.Add(Me.TxtSelectDevice)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.LstDevice)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 51)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(380, 191)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "TCP/IP"
        '
        'BtnTCPIP
        '
        Me.BtnTCPIP.Location = New System.Drawing.Point(114, 157)
        Me.BtnTCPIP.Name = "BtnTCPIP"
        Me.BtnTCPIP.Size = New System.Drawing.Size(131, 23)
        Me.BtnTCPIP.TabIndex = 4
        Me.BtnTCPIP.Text = "TCP/IPで接続"
        Me.BtnTCPIP.UseVisualStyleBackColor = True
        '
        'BtnLED
        '
        Me.BtnLED.Location = New System.Drawing.Point(277, 128)
        Me.BtnLED.Name = "BtnLED"
        Me.BtnLED.Size = New System.Drawing.Size(75, 23)
        Me.BtnLED.TabIndex = 3
        Me.BtnLED.Text = "LED確認"
        Me.BtnLED.UseVisualStyleBackColor = True
        '
        'TxtSelectDevice
        '
        Me.TxtSelectDevice.Location = New System.Drawing.Point(114, 128)
        Me.TxtSelectDevice.Name = "TxtSelectDevice"
        Me.TxtSelectDevice.ReadOnly = True
        Me.TxtSelectDevice.Size = New System.Drawing.Size(131, 23)
        Me.TxtSelectDevice.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 132)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(90, 15)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "選択中のデバイス"
        '
        'LstDevice
        '
        Me.LstDevice.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4})
        Me.LstDevice.FullRowSelect = True
        Me.LstDevice.Location = New System.Drawing.Point(18, 22)
        Me.LstDevice.Name = "LstDevice"
        Me.LstDevice.Size = New System.Drawing.Size(351, 97)
        Me.LstDevice.TabIndex = 0
        Me.LstDevice.UseCompatibleStateImageBehavior = False
        Me.LstDevice.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Tag = ""
        Me.ColumnHeader1.Text = "デバイス名"
        Me.ColumnHeader1.Width = 90
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "IPアドレス"
        Me.ColumnHeader2.Width = 85
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "接続モード"
        Me.ColumnHeader3.Width = 85
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "バージョン"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.BtnComPort)
        Me.GroupBox2.Controls.Add(Me.CmbComPort)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 248)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(380, 162)
        Me.GroupBox2.TabIndex = 3
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "COMポート"
        '
        'BtnComPort
        '
        Me.BtnComPort.Location = New System.Drawing.Point(114, 64)
        Me.BtnComPort.Name = "BtnComPort"
        Me.BtnComPort.Size = New System.Drawing.Size(131, 23)
        Me.BtnComPort.TabIndex = 3
        Me.BtnComPort.Text = "COMポートに接続"
        Me.BtnComPort.UseVisualStyleBackColor = True
        '
        'CmbComPort
        '
        Me.CmbComPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbComPort.FormattingEnabled = True
        Me.CmbComPort.Location = New System.Drawing.Point(114, 22)
        Me.CmbComPort.Name = "CmbComPort"
        Me.CmbComPort.Size = New System.Drawing.Size(131, 23)
        Me.CmbComPort.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(46, 113)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(278, 30)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "SELDANOR-WF62に割り当てられたCOMポートを選択してください。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "その他のCOMポートは使用できません。"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(18, 31)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 15)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "COMポート"
        '
        'SOLNOTRO
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(404, 452)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.BtnExit)
        Me.Controls.Add(Me.BtnReScan)
        Me.Name = "SOLNOTRO"
        Me.Text = "SELDANOR-WF62通信サンプルプログラム"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BtnReScan As Button
    Friend WithEvents BtnExit As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents LstDevice As ListView
    Friend WithEvents ColumnHeader1 As ColumnHeader
    Friend WithEvents ColumnHeader2 As ColumnHeader
    Friend WithEvents ColumnHeader3 As ColumnHeader
    Friend WithEvents ColumnHeader4 As ColumnHeader
    Friend WithEvents BtnTCPIP As Button
    Friend WithEvents BtnLED As Button
    Friend WithEvents TxtSelectDevice As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label2 As Label
    Private WithEvents Label3 As Label
    Friend WithEvents BtnComPort As Button
    Friend WithEvents CmbComPort As ComboBox
End Class
