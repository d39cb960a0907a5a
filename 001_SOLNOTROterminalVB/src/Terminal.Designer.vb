<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Terminal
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
        Label1 = New Label()
        Label2 = New Label()
        TxtSendData = New TextBox()
        TxtRecvData = New TextBox()
        BtnSend = New Button()
        BtnRecvClear = New Button()
        BtnDisConnect = New Button()
        SuspendLayout()
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(12, 9)
        Label1.Name = "Label1"
        Label1.Size = New Size(57, 15)
        Label1.TabIndex = 0
        Label1.Text = "送信データ"
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(12, 177)
        Label2.Name = "Label2"
        Label2.Size = New Size(57, 15)
        Label2.TabIndex = 1
        Label2.Text = "受信データ"
        ' 
        ' TxtSendData
        ' 
        TxtSendData.Location = New Point(12, 27)
        TxtSendData.Multiline = True
        TxtSendData.Name = "TxtSendData"
        TxtSendData.Size = New Size(309, 136)
        TxtSendData.TabIndex = 2
        ' 
        ' TxtRecvData
        ' 
        TxtRecvData.Location = New Point(12, 195)
        TxtRecvData.Multiline = True
        TxtRecvData.Name = "TxtRecvData"
        TxtRecvData.Size = New Size(309, 78)
        TxtRecvData.TabIndex = 3
        ' 
        ' BtnSend
        ' 
        BtnSend.Location = New Point(363, 28)
        BtnSend.Name = "BtnSend"
        BtnSend.Size = New Size(75, 23)
        BtnSend.TabIndex = 4
        BtnSend.Text = "送信"
        BtnSend.UseVisualStyleBackColor = True
        ' 
        ' BtnRecvClear
        ' 
        BtnRecvClear.Location = New Point(363, 194)
        BtnRecvClear.Name = "BtnRecvClear"
        BtnRecvClear.Size = New Size(107, 23)
        BtnRecvClear.TabIndex = 5
        BtnRecvClear.Text = "受信データのクリア"
        BtnRecvClear.UseVisualStyleBackColor = True
        ' 
        ' BtnDisConnect
        ' 
        BtnDisConnect.Location = New Point(363, 234)
        BtnDisConnect.Name = "BtnDisConnect"
        BtnDisConnect.Size = New Size(107, 23)
        BtnDisConnect.TabIndex = 6
        BtnDisConnect.Text = "切断"
        BtnDisConnect.UseVisualStyleBackColor = True
        ' 
        ' Terminal
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(498, 285)
        Controls.Add(BtnDisConnect)
        Controls.Add(BtnRecvClear)
        Controls.Add(BtnSend)
        Controls.Add(TxtRecvData)
        Controls.Add(TxtSendData)
        Controls.Add(Label2)
        Controls.Add(Label1)
        Name = "Terminal"
        Text = "Terminal"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents TxtSendData As TextBox
    Friend WithEvents TxtRecvData As TextBox
    Friend WithEvents BtnSend As Button
    Friend WithEvents BtnRecvClear As Button
    Friend WithEvents BtnDisConnect As Button

End Class
