<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.cmbComPort = New System.Windows.Forms.ComboBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.btnProgram = New System.Windows.Forms.Button()
        Me.timerState = New System.Windows.Forms.Timer(Me.components)
        Me.btnFileOpen = New System.Windows.Forms.Button()
        Me.pgrbWrite = New System.Windows.Forms.ProgressBar()
        Me.cbxSafeSerial = New System.Windows.Forms.CheckBox()
        Me.lblPortDesc = New System.Windows.Forms.Label()
        Me.txtTemp = New System.Windows.Forms.TextBox()
        Me.lblWarnFileOpen = New System.Windows.Forms.Label()
        Me.btnCheckTwe = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblTweSerial = New System.Windows.Forms.Label()
        Me.btnReset = New System.Windows.Forms.Button()
        Me.pboxLogo = New System.Windows.Forms.PictureBox()
        CType(Me.pboxLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmbComPort
        '
        Me.cmbComPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbComPort.FormattingEnabled = True
        Me.cmbComPort.Location = New System.Drawing.Point(28, 18)
        Me.cmbComPort.Margin = New System.Windows.Forms.Padding(4)
        Me.cmbComPort.Name = "cmbComPort"
        Me.cmbComPort.Size = New System.Drawing.Size(317, 23)
        Me.cmbComPort.TabIndex = 1
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(28, 294)
        Me.TextBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(753, 85)
        Me.TextBox1.TabIndex = 3
        '
        'btnProgram
        '
        Me.btnProgram.Location = New System.Drawing.Point(611, 136)
        Me.btnProgram.Margin = New System.Windows.Forms.Padding(4)
        Me.btnProgram.Name = "btnProgram"
        Me.btnProgram.Size = New System.Drawing.Size(172, 42)
        Me.btnProgram.TabIndex = 4
        Me.btnProgram.Text = "(再)書き込み"
        Me.btnProgram.UseVisualStyleBackColor = True
        '
        'timerState
        '
        Me.timerState.Enabled = True
        Me.timerState.Interval = 33
        '
        'btnFileOpen
        '
        Me.btnFileOpen.AllowDrop = True
        Me.btnFileOpen.Location = New System.Drawing.Point(28, 78)
        Me.btnFileOpen.Margin = New System.Windows.Forms.Padding(4)
        Me.btnFileOpen.Name = "btnFileOpen"
        Me.btnFileOpen.Size = New System.Drawing.Size(755, 41)
        Me.btnFileOpen.TabIndex = 5
        Me.btnFileOpen.Text = "ソフトウェアを選択して書き込む(ファイルドロップ可能)"
        Me.btnFileOpen.UseVisualStyleBackColor = True
        '
        'pgrbWrite
        '
        Me.pgrbWrite.Location = New System.Drawing.Point(29, 118)
        Me.pgrbWrite.Margin = New System.Windows.Forms.Padding(4)
        Me.pgrbWrite.Name = "pgrbWrite"
        Me.pgrbWrite.Size = New System.Drawing.Size(752, 12)
        Me.pgrbWrite.TabIndex = 6
        '
        'cbxSafeSerial
        '
        Me.cbxSafeSerial.AutoSize = True
        Me.cbxSafeSerial.Location = New System.Drawing.Point(531, 20)
        Me.cbxSafeSerial.Margin = New System.Windows.Forms.Padding(4)
        Me.cbxSafeSerial.Name = "cbxSafeSerial"
        Me.cbxSafeSerial.Size = New System.Drawing.Size(234, 19)
        Me.cbxSafeSerial.TabIndex = 7
        Me.cbxSafeSerial.Text = "38400bpsで通信する(セーフモード)"
        Me.cbxSafeSerial.UseVisualStyleBackColor = True
        '
        'lblPortDesc
        '
        Me.lblPortDesc.AutoSize = True
        Me.lblPortDesc.Location = New System.Drawing.Point(40, 351)
        Me.lblPortDesc.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPortDesc.Name = "lblPortDesc"
        Me.lblPortDesc.Size = New System.Drawing.Size(119, 15)
        Me.lblPortDesc.TabIndex = 8
        Me.lblPortDesc.Text = "COMポート未選択"
        Me.lblPortDesc.Visible = False
        '
        'txtTemp
        '
        Me.txtTemp.AllowDrop = True
        Me.txtTemp.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtTemp.Location = New System.Drawing.Point(-16, 0)
        Me.txtTemp.Margin = New System.Windows.Forms.Padding(4)
        Me.txtTemp.Multiline = True
        Me.txtTemp.Name = "txtTemp"
        Me.txtTemp.ReadOnly = True
        Me.txtTemp.Size = New System.Drawing.Size(848, 216)
        Me.txtTemp.TabIndex = 10
        Me.txtTemp.TabStop = False
        '
        'lblWarnFileOpen
        '
        Me.lblWarnFileOpen.AutoSize = True
        Me.lblWarnFileOpen.Location = New System.Drawing.Point(183, 149)
        Me.lblWarnFileOpen.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblWarnFileOpen.Name = "lblWarnFileOpen"
        Me.lblWarnFileOpen.Size = New System.Drawing.Size(272, 15)
        Me.lblWarnFileOpen.TabIndex = 12
        Me.lblWarnFileOpen.Text = "！COM ポートとソフトウェアを選択してください"
        '
        'btnCheckTwe
        '
        Me.btnCheckTwe.Location = New System.Drawing.Point(355, 18)
        Me.btnCheckTwe.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCheckTwe.Name = "btnCheckTwe"
        Me.btnCheckTwe.Size = New System.Drawing.Size(148, 25)
        Me.btnCheckTwe.TabIndex = 13
        Me.btnCheckTwe.Text = "接続再チェック"
        Me.btnCheckTwe.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(183, 170)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(46, 15)
        Me.lblStatus.TabIndex = 14
        Me.lblStatus.Text = "status"
        '
        'lblTweSerial
        '
        Me.lblTweSerial.AutoSize = True
        Me.lblTweSerial.Location = New System.Drawing.Point(27, 46)
        Me.lblTweSerial.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTweSerial.Name = "lblTweSerial"
        Me.lblTweSerial.Size = New System.Drawing.Size(236, 15)
        Me.lblTweSerial.TabIndex = 15
        Me.lblTweSerial.Text = "TWE-Lite シリアル番号：--- NA --- "
        '
        'btnReset
        '
        Me.btnReset.Location = New System.Drawing.Point(355, 46)
        Me.btnReset.Margin = New System.Windows.Forms.Padding(4)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(148, 25)
        Me.btnReset.TabIndex = 16
        Me.btnReset.Text = "TWE-Lite のリセット"
        Me.btnReset.UseVisualStyleBackColor = True
        Me.btnReset.Visible = False
        '
        'pboxLogo
        '
        Me.pboxLogo.BackColor = System.Drawing.Color.Transparent
        Me.pboxLogo.BackgroundImage = CType(resources.GetObject("pboxLogo.BackgroundImage"), System.Drawing.Image)
        Me.pboxLogo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.pboxLogo.Location = New System.Drawing.Point(4, 135)
        Me.pboxLogo.Margin = New System.Windows.Forms.Padding(4)
        Me.pboxLogo.Name = "pboxLogo"
        Me.pboxLogo.Size = New System.Drawing.Size(179, 56)
        Me.pboxLogo.TabIndex = 17
        Me.pboxLogo.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(811, 194)
        Me.Controls.Add(Me.pboxLogo)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.lblTweSerial)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnCheckTwe)
        Me.Controls.Add(Me.pgrbWrite)
        Me.Controls.Add(Me.btnProgram)
        Me.Controls.Add(Me.lblWarnFileOpen)
        Me.Controls.Add(Me.lblPortDesc)
        Me.Controls.Add(Me.cbxSafeSerial)
        Me.Controls.Add(Me.btnFileOpen)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.cmbComPort)
        Me.Controls.Add(Me.txtTemp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "frmMain"
        Me.Text = "TWE-Lite プログラマ"
        CType(Me.pboxLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbComPort As System.Windows.Forms.ComboBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents btnProgram As System.Windows.Forms.Button
    Friend WithEvents timerState As System.Windows.Forms.Timer
    Friend WithEvents btnFileOpen As System.Windows.Forms.Button
    Friend WithEvents pgrbWrite As System.Windows.Forms.ProgressBar
    Friend WithEvents cbxSafeSerial As System.Windows.Forms.CheckBox
    Friend WithEvents lblPortDesc As System.Windows.Forms.Label
    Friend WithEvents txtTemp As System.Windows.Forms.TextBox
    Friend WithEvents lblWarnFileOpen As System.Windows.Forms.Label
    Friend WithEvents btnCheckTwe As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblTweSerial As System.Windows.Forms.Label
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents pboxLogo As System.Windows.Forms.PictureBox
End Class
