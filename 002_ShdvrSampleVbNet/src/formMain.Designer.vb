<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.btnS6F11Stop = New System.Windows.Forms.Button
        Me.btnS6F11Cont = New System.Windows.Forms.Button
        Me.btnGetSN = New System.Windows.Forms.Button
        Me.btnES1F13 = New System.Windows.Forms.Button
        Me.cbChanel = New System.Windows.Forms.ComboBox
        Me.btnStatus = New System.Windows.Forms.Button
        Me.grbEquip = New System.Windows.Forms.GroupBox
        Me.btnS6F11 = New System.Windows.Forms.Button
        Me.btnS5F1 = New System.Windows.Forms.Button
        Me.btnTerminate = New System.Windows.Forms.Button
        Me.btnErase = New System.Windows.Forms.Button
        Me.txtLog = New System.Windows.Forms.TextBox
        Me.timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.btnChStatus = New System.Windows.Forms.Button
        Me.grbChSelect = New System.Windows.Forms.GroupBox
        Me.grbHost = New System.Windows.Forms.GroupBox
        Me.btnS8F1 = New System.Windows.Forms.Button
        Me.btnS2F41 = New System.Windows.Forms.Button
        Me.btnS3F17 = New System.Windows.Forms.Button
        Me.btnS2F31 = New System.Windows.Forms.Button
        Me.btnS1F17 = New System.Windows.Forms.Button
        Me.btnS1F15 = New System.Windows.Forms.Button
        Me.btnHS1F13 = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.btnStart = New System.Windows.Forms.Button
        Me.grbChanel = New System.Windows.Forms.GroupBox
        Me.btnOpen = New System.Windows.Forms.Button
        Me.grbDriver = New System.Windows.Forms.GroupBox
        Me.grbEquip.SuspendLayout()
        Me.grbChSelect.SuspendLayout()
        Me.grbHost.SuspendLayout()
        Me.grbChanel.SuspendLayout()
        Me.grbDriver.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnS6F11Stop
        '
        Me.btnS6F11Stop.Location = New System.Drawing.Point(21, 192)
        Me.btnS6F11Stop.Name = "btnS6F11Stop"
        Me.btnS6F11Stop.Size = New System.Drawing.Size(92, 23)
        Me.btnS6F11Stop.TabIndex = 6
        Me.btnS6F11Stop.Text = "連続送信停止"
        Me.btnS6F11Stop.UseVisualStyleBackColor = True
        '
        'btnS6F11Cont
        '
        Me.btnS6F11Cont.Location = New System.Drawing.Point(21, 163)
        Me.btnS6F11Cont.Name = "btnS6F11Cont"
        Me.btnS6F11Cont.Size = New System.Drawing.Size(97, 23)
        Me.btnS6F11Cont.TabIndex = 5
        Me.btnS6F11Cont.Text = "S6F11連続送信"
        Me.btnS6F11Cont.UseVisualStyleBackColor = True
        '
        'btnGetSN
        '
        Me.btnGetSN.Location = New System.Drawing.Point(201, 43)
        Me.btnGetSN.Name = "btnGetSN"
        Me.btnGetSN.Size = New System.Drawing.Size(92, 23)
        Me.btnGetSN.TabIndex = 15
        Me.btnGetSN.Text = "製品情報取得"
        Me.btnGetSN.UseVisualStyleBackColor = True
        '
        'btnES1F13
        '
        Me.btnES1F13.Location = New System.Drawing.Point(21, 18)
        Me.btnES1F13.Name = "btnES1F13"
        Me.btnES1F13.Size = New System.Drawing.Size(92, 23)
        Me.btnES1F13.TabIndex = 4
        Me.btnES1F13.Text = "S1F13送信"
        Me.btnES1F13.UseVisualStyleBackColor = True
        '
        'cbChanel
        '
        Me.cbChanel.Font = New System.Drawing.Font("ＭＳ 明朝", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.cbChanel.Items.AddRange(New Object() {"CH-1", "CH-2", "CH-3", "CH-4", "CH-5", "CH-6", "CH-7", "CH-8"})
        Me.cbChanel.Location = New System.Drawing.Point(6, 20)
        Me.cbChanel.Name = "cbChanel"
        Me.cbChanel.Size = New System.Drawing.Size(56, 20)
        Me.cbChanel.TabIndex = 75
        '
        'btnStatus
        '
        Me.btnStatus.Location = New System.Drawing.Point(6, 50)
        Me.btnStatus.Name = "btnStatus"
        Me.btnStatus.Size = New System.Drawing.Size(92, 23)
        Me.btnStatus.TabIndex = 4
        Me.btnStatus.Text = "Ch 状態取得"
        Me.btnStatus.UseVisualStyleBackColor = True
        '
        'grbEquip
        '
        Me.grbEquip.Controls.Add(Me.btnS6F11Stop)
        Me.grbEquip.Controls.Add(Me.btnS6F11Cont)
        Me.grbEquip.Controls.Add(Me.btnES1F13)
        Me.grbEquip.Controls.Add(Me.btnS6F11)
        Me.grbEquip.Controls.Add(Me.btnS5F1)
        Me.grbEquip.Location = New System.Drawing.Point(152, 220)
        Me.grbEquip.Name = "grbEquip"
        Me.grbEquip.Size = New System.Drawing.Size(139, 241)
        Me.grbEquip.TabIndex = 12
        Me.grbEquip.TabStop = False
        Me.grbEquip.Text = "装置サイド送信"
        '
        'btnS6F11
        '
        Me.btnS6F11.Location = New System.Drawing.Point(21, 76)
        Me.btnS6F11.Name = "btnS6F11"
        Me.btnS6F11.Size = New System.Drawing.Size(92, 23)
        Me.btnS6F11.TabIndex = 3
        Me.btnS6F11.Text = "S6F11送信"
        Me.btnS6F11.UseVisualStyleBackColor = True
        '
        'btnS5F1
        '
        Me.btnS5F1.Location = New System.Drawing.Point(21, 47)
        Me.btnS5F1.Name = "btnS5F1"
        Me.btnS5F1.Size = New System.Drawing.Size(92, 23)
        Me.btnS5F1.TabIndex = 2
        Me.btnS5F1.Text = "S5F1送信"
        Me.btnS5F1.UseVisualStyleBackColor = True
        '
        'btnTerminate
        '
        Me.btnTerminate.Location = New System.Drawing.Point(21, 50)
        Me.btnTerminate.Name = "btnTerminate"
        Me.btnTerminate.Size = New System.Drawing.Size(92, 23)
        Me.btnTerminate.TabIndex = 3
        Me.btnTerminate.Text = "終了"
        Me.btnTerminate.UseVisualStyleBackColor = True
        '
        'btnErase
        '
        Me.btnErase.Location = New System.Drawing.Point(201, 14)
        Me.btnErase.Name = "btnErase"
        Me.btnErase.Size = New System.Drawing.Size(92, 23)
        Me.btnErase.TabIndex = 14
        Me.btnErase.Text = "ﾛｸﾞ表示ｸﾘｱ"
        Me.btnErase.UseVisualStyleBackColor = True
        '
        'txtLog
        '
        Me.txtLog.Font = New System.Drawing.Font("ＭＳ 明朝", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtLog.Location = New System.Drawing.Point(299, 2)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(492, 460)
        Me.txtLog.TabIndex = 13
        '
        'btnChStatus
        '
        Me.btnChStatus.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.btnChStatus.Location = New System.Drawing.Point(74, 18)
        Me.btnChStatus.Name = "btnChStatus"
        Me.btnChStatus.Size = New System.Drawing.Size(59, 23)
        Me.btnChStatus.TabIndex = 76
        Me.btnChStatus.Text = "selected"
        Me.btnChStatus.UseVisualStyleBackColor = False
        '
        'grbChSelect
        '
        Me.grbChSelect.Controls.Add(Me.btnChStatus)
        Me.grbChSelect.Controls.Add(Me.cbChanel)
        Me.grbChSelect.Controls.Add(Me.btnStatus)
        Me.grbChSelect.Location = New System.Drawing.Point(152, 111)
        Me.grbChSelect.Name = "grbChSelect"
        Me.grbChSelect.Size = New System.Drawing.Size(139, 90)
        Me.grbChSelect.TabIndex = 11
        Me.grbChSelect.TabStop = False
        Me.grbChSelect.Text = "ﾁｬﾝﾈﾙ選択"
        '
        'grbHost
        '
        Me.grbHost.Controls.Add(Me.btnS8F1)
        Me.grbHost.Controls.Add(Me.btnS2F41)
        Me.grbHost.Controls.Add(Me.btnS3F17)
        Me.grbHost.Controls.Add(Me.btnS2F31)
        Me.grbHost.Controls.Add(Me.btnS1F17)
        Me.grbHost.Controls.Add(Me.btnS1F15)
        Me.grbHost.Controls.Add(Me.btnHS1F13)
        Me.grbHost.Location = New System.Drawing.Point(1, 220)
        Me.grbHost.Name = "grbHost"
        Me.grbHost.Size = New System.Drawing.Size(139, 241)
        Me.grbHost.TabIndex = 10
        Me.grbHost.TabStop = False
        Me.grbHost.Text = "ホストサイド送信"
        '
        'btnS8F1
        '
        Me.btnS8F1.Location = New System.Drawing.Point(21, 192)
        Me.btnS8F1.Name = "btnS8F1"
        Me.btnS8F1.Size = New System.Drawing.Size(92, 23)
        Me.btnS8F1.TabIndex = 8
        Me.btnS8F1.Text = "S8F1送信(test)"
        Me.btnS8F1.UseVisualStyleBackColor = True
        '
        'btnS2F41
        '
        Me.btnS2F41.Location = New System.Drawing.Point(21, 163)
        Me.btnS2F41.Name = "btnS2F41"
        Me.btnS2F41.Size = New System.Drawing.Size(92, 23)
        Me.btnS2F41.TabIndex = 7
        Me.btnS2F41.Text = "S2F41送信"
        Me.btnS2F41.UseVisualStyleBackColor = True
        '
        'btnS3F17
        '
        Me.btnS3F17.Location = New System.Drawing.Point(21, 134)
        Me.btnS3F17.Name = "btnS3F17"
        Me.btnS3F17.Size = New System.Drawing.Size(92, 23)
        Me.btnS3F17.TabIndex = 6
        Me.btnS3F17.Text = "S3F17送信"
        Me.btnS3F17.UseVisualStyleBackColor = True
        '
        'btnS2F31
        '
        Me.btnS2F31.Location = New System.Drawing.Point(21, 105)
        Me.btnS2F31.Name = "btnS2F31"
        Me.btnS2F31.Size = New System.Drawing.Size(92, 23)
        Me.btnS2F31.TabIndex = 5
        Me.btnS2F31.Text = "S2F31送信"
        Me.btnS2F31.UseVisualStyleBackColor = True
        '
        'btnS1F17
        '
        Me.btnS1F17.Location = New System.Drawing.Point(21, 76)
        Me.btnS1F17.Name = "btnS1F17"
        Me.btnS1F17.Size = New System.Drawing.Size(92, 23)
        Me.btnS1F17.TabIndex = 4
        Me.btnS1F17.Text = "S1F17送信"
        Me.btnS1F17.UseVisualStyleBackColor = True
        '
        'btnS1F15
        '
        Me.btnS1F15.Location = New System.Drawing.Point(21, 47)
        Me.btnS1F15.Name = "btnS1F15"
        Me.btnS1F15.Size = New System.Drawing.Size(92, 23)
        Me.btnS1F15.TabIndex = 3
        Me.btnS1F15.Text = "S1F15送信"
        Me.btnS1F15.UseVisualStyleBackColor = True
        '
        'btnHS1F13
        '
        Me.btnHS1F13.Location = New System.Drawing.Point(21, 18)
        Me.btnHS1F13.Name = "btnHS1F13"
        Me.btnHS1F13.Size = New System.Drawing.Size(92, 23)
        Me.btnHS1F13.TabIndex = 2
        Me.btnHS1F13.Text = "S1F13送信"
        Me.btnHS1F13.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(21, 50)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(92, 23)
        Me.btnClose.TabIndex = 3
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(21, 18)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(92, 23)
        Me.btnStart.TabIndex = 2
        Me.btnStart.Text = "開始"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'grbChanel
        '
        Me.grbChanel.Controls.Add(Me.btnClose)
        Me.grbChanel.Controls.Add(Me.btnOpen)
        Me.grbChanel.Location = New System.Drawing.Point(1, 111)
        Me.grbChanel.Name = "grbChanel"
        Me.grbChanel.Size = New System.Drawing.Size(139, 90)
        Me.grbChanel.TabIndex = 9
        Me.grbChanel.TabStop = False
        Me.grbChanel.Text = "ﾁｬﾝﾈﾙ Open / Close"
        '
        'btnOpen
        '
        Me.btnOpen.Location = New System.Drawing.Point(21, 18)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(92, 23)
        Me.btnOpen.TabIndex = 2
        Me.btnOpen.Text = "Open"
        Me.btnOpen.UseVisualStyleBackColor = True
        '
        'grbDriver
        '
        Me.grbDriver.Controls.Add(Me.btnTerminate)
        Me.grbDriver.Controls.Add(Me.btnStart)
        Me.grbDriver.Location = New System.Drawing.Point(1, 5)
        Me.grbDriver.Name = "grbDriver"
        Me.grbDriver.Size = New System.Drawing.Size(139, 90)
        Me.grbDriver.TabIndex = 8
        Me.grbDriver.TabStop = False
        Me.grbDriver.Text = "ﾄﾞﾗｲﾊﾞｰ開始/終了"
        '
        'formMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(792, 464)
        Me.Controls.Add(Me.btnGetSN)
        Me.Controls.Add(Me.grbEquip)
        Me.Controls.Add(Me.btnErase)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.grbChSelect)
        Me.Controls.Add(Me.grbHost)
        Me.Controls.Add(Me.grbChanel)
        Me.Controls.Add(Me.grbDriver)
        Me.Name = "formMain"
        Me.Text = "SHDvr VB HSMS通信ドライバーサンプルプログラム"
        Me.grbEquip.ResumeLayout(False)
        Me.grbChSelect.ResumeLayout(False)
        Me.grbHost.ResumeLayout(False)
        Me.grbChanel.ResumeLayout(False)
        Me.grbDriver.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents btnS6F11Stop As System.Windows.Forms.Button
    Private WithEvents btnS6F11Cont As System.Windows.Forms.Button
    Private WithEvents btnGetSN As System.Windows.Forms.Button
    Private WithEvents btnES1F13 As System.Windows.Forms.Button
    Friend WithEvents cbChanel As System.Windows.Forms.ComboBox
    Private WithEvents btnStatus As System.Windows.Forms.Button
    Private WithEvents grbEquip As System.Windows.Forms.GroupBox
    Private WithEvents btnS6F11 As System.Windows.Forms.Button
    Private WithEvents btnS5F1 As System.Windows.Forms.Button
    Private WithEvents btnTerminate As System.Windows.Forms.Button
    Private WithEvents btnErase As System.Windows.Forms.Button
    Private WithEvents txtLog As System.Windows.Forms.TextBox
    Private WithEvents timer2 As System.Windows.Forms.Timer
    Private WithEvents timer1 As System.Windows.Forms.Timer
    Private WithEvents btnChStatus As System.Windows.Forms.Button
    Private WithEvents grbChSelect As System.Windows.Forms.GroupBox
    Private WithEvents grbHost As System.Windows.Forms.GroupBox
    Private WithEvents btnS8F1 As System.Windows.Forms.Button
    Private WithEvents btnS2F41 As System.Windows.Forms.Button
    Private WithEvents btnS3F17 As System.Windows.Forms.Button
    Private WithEvents btnS2F31 As System.Windows.Forms.Button
    Private WithEvents btnS1F17 As System.Windows.Forms.Button
    Private WithEvents btnS1F15 As System.Windows.Forms.Button
    Private WithEvents btnHS1F13 As System.Windows.Forms.Button
    Private WithEvents btnClose As System.Windows.Forms.Button
    Private WithEvents btnStart As System.Windows.Forms.Button
    Private WithEvents grbChanel As System.Windows.Forms.GroupBox
    Private WithEvents btnOpen As System.Windows.Forms.Button
    Private WithEvents grbDriver As System.Windows.Forms.GroupBox

End Class
