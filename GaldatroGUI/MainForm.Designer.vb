<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.openButton = New System.Windows.Forms.Button
        Me.playButton = New System.Windows.Forms.Button
        Me.stopButton = New System.Windows.Forms.Button
        Me.fileSelector = New System.Windows.Forms.OpenFileDialog
        Me.playingTime = New System.Windows.Forms.Label
        Me.fileList = New System.Windows.Forms.ComboBox
        Me.manualButton = New System.Windows.Forms.Button
        Me.seekBar = New MySeekBar
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.volumeValue = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.volumeFader = New System.Windows.Forms.TrackBar
        Me.fineTempo = New System.Windows.Forms.NumericUpDown
        Me.Label2 = New System.Windows.Forms.Label
        Me.finePitch = New System.Windows.Forms.NumericUpDown
        Me.pitchList = New System.Windows.Forms.DomainUpDown
        Me.Label1 = New System.Windows.Forms.Label
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.autoOptimizeSectionLength = New System.Windows.Forms.CheckBox
        Me.samplesPerProcess = New System.Windows.Forms.NumericUpDown
        Me.Label5 = New System.Windows.Forms.Label
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.backToFirst = New System.Windows.Forms.CheckBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.delaySecondsToPlay = New System.Windows.Forms.NumericUpDown
        Me.karaokeMode = New System.Windows.Forms.CheckBox
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.logWindow = New System.Windows.Forms.TextBox
        Me.pauseButton = New System.Windows.Forms.Button
        Me.addressButton = New System.Windows.Forms.Button
        Me.versionNumber = New System.Windows.Forms.Label
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.volumeFader, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fineTempo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.finePitch, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        CType(Me.samplesPerProcess, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        CType(Me.delaySecondsToPlay, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage4.SuspendLayout()
        Me.SuspendLayout()
        '
        'openButton
        '
        Me.openButton.Font = New System.Drawing.Font("MS UI Gothic", 12.0!)
        Me.openButton.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.openButton.Location = New System.Drawing.Point(8, 64)
        Me.openButton.Name = "openButton"
        Me.openButton.Size = New System.Drawing.Size(104, 40)
        Me.openButton.TabIndex = 3
        Me.openButton.Text = "ファイルを開く"
        '
        'playButton
        '
        Me.playButton.Font = New System.Drawing.Font("MS UI Gothic", 12.0!)
        Me.playButton.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.playButton.Location = New System.Drawing.Point(8, 104)
        Me.playButton.Name = "playButton"
        Me.playButton.Size = New System.Drawing.Size(104, 40)
        Me.playButton.TabIndex = 5
        Me.playButton.Text = "再生"
        '
        'stopButton
        '
        Me.stopButton.Enabled = False
        Me.stopButton.Font = New System.Drawing.Font("MS UI Gothic", 12.0!)
        Me.stopButton.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.stopButton.Location = New System.Drawing.Point(216, 104)
        Me.stopButton.Name = "stopButton"
        Me.stopButton.Size = New System.Drawing.Size(104, 40)
        Me.stopButton.TabIndex = 7
        Me.stopButton.Text = "停止"
        '
        'fileSelector
        '
        Me.fileSelector.Filter = resources.GetString("fileSelector.Filter")
        Me.fileSelector.Multiselect = True
        Me.fileSelector.RestoreDirectory = True
        Me.fileSelector.Title = "再生したいファイルをえらんでください"
        '
        'playingTime
        '
        Me.playingTime.BackColor = System.Drawing.SystemColors.Control
        Me.playingTime.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.playingTime.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Italic)
        Me.playingTime.ForeColor = System.Drawing.Color.Black
        Me.playingTime.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.playingTime.Location = New System.Drawing.Point(344, 40)
        Me.playingTime.Name = "playingTime"
        Me.playingTime.Size = New System.Drawing.Size(120, 24)
        Me.playingTime.TabIndex = 2
        Me.playingTime.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'fileList
        '
        Me.fileList.BackColor = System.Drawing.SystemColors.Window
        Me.fileList.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.fileList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.fileList.Font = New System.Drawing.Font("ＭＳ ゴシック", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.fileList.ItemHeight = 21
        Me.fileList.Location = New System.Drawing.Point(8, 8)
        Me.fileList.MaxDropDownItems = 10
        Me.fileList.Name = "fileList"
        Me.fileList.Size = New System.Drawing.Size(456, 27)
        Me.fileList.TabIndex = 0
        '
        'manualButton
        '
        Me.manualButton.Font = New System.Drawing.Font("MS UI Gothic", 12.0!)
        Me.manualButton.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.manualButton.Location = New System.Drawing.Point(360, 104)
        Me.manualButton.Name = "manualButton"
        Me.manualButton.Size = New System.Drawing.Size(104, 40)
        Me.manualButton.TabIndex = 8
        Me.manualButton.Text = "説明書をよむ"
        '
        'seekBar
        '
        Me.seekBar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.seekBar.Duration = System.TimeSpan.Parse("00:00:00")
        Me.seekBar.Location = New System.Drawing.Point(8, 40)
        Me.seekBar.Name = "seekBar"
        Me.seekBar.Playing = False
        Me.seekBar.Position = System.TimeSpan.Parse("00:00:00")
        Me.seekBar.Size = New System.Drawing.Size(328, 16)
        Me.seekBar.TabIndex = 1
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(8, 152)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(456, 176)
        Me.TabControl1.TabIndex = 9
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.volumeValue)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.volumeFader)
        Me.TabPage1.Controls.Add(Me.fineTempo)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.finePitch)
        Me.TabPage1.Controls.Add(Me.pitchList)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 25)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(448, 147)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "効果の設定"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'volumeValue
        '
        Me.volumeValue.Font = New System.Drawing.Font("Courier New", 12.0!)
        Me.volumeValue.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.volumeValue.Location = New System.Drawing.Point(376, 96)
        Me.volumeValue.Name = "volumeValue"
        Me.volumeValue.Size = New System.Drawing.Size(48, 32)
        Me.volumeValue.TabIndex = 7
        Me.volumeValue.Text = "100%"
        Me.volumeValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("MS UI Gothic", 12.0!)
        Me.Label3.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label3.Location = New System.Drawing.Point(8, 96)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(88, 32)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "音のおおきさ"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'volumeFader
        '
        Me.volumeFader.BackColor = System.Drawing.SystemColors.Control
        Me.volumeFader.Font = New System.Drawing.Font("MS UI Gothic", 12.0!)
        Me.volumeFader.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.volumeFader.Location = New System.Drawing.Point(104, 96)
        Me.volumeFader.Maximum = 200
        Me.volumeFader.Name = "volumeFader"
        Me.volumeFader.Size = New System.Drawing.Size(264, 34)
        Me.volumeFader.TabIndex = 6
        Me.volumeFader.TickFrequency = 5
        Me.volumeFader.TickStyle = System.Windows.Forms.TickStyle.Both
        Me.volumeFader.Value = 100
        '
        'fineTempo
        '
        Me.fineTempo.DecimalPlaces = 3
        Me.fineTempo.Font = New System.Drawing.Font("Courier New", 12.0!)
        Me.fineTempo.Location = New System.Drawing.Point(176, 56)
        Me.fineTempo.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.fineTempo.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.fineTempo.Name = "fineTempo"
        Me.fineTempo.Size = New System.Drawing.Size(104, 26)
        Me.fineTempo.TabIndex = 4
        Me.fineTempo.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.fineTempo.Value = New Decimal(New Integer() {100000, 0, 0, 196608})
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("MS UI Gothic", 12.0!)
        Me.Label2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label2.Location = New System.Drawing.Point(16, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(96, 24)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "再生のはやさ"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'finePitch
        '
        Me.finePitch.DecimalPlaces = 3
        Me.finePitch.Font = New System.Drawing.Font("Courier New", 12.0!)
        Me.finePitch.Location = New System.Drawing.Point(184, 16)
        Me.finePitch.Maximum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.finePitch.Minimum = New Decimal(New Integer() {50, 0, 0, 0})
        Me.finePitch.Name = "finePitch"
        Me.finePitch.Size = New System.Drawing.Size(96, 26)
        Me.finePitch.TabIndex = 2
        Me.finePitch.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.finePitch.Value = New Decimal(New Integer() {100000, 0, 0, 196608})
        '
        'pitchList
        '
        Me.pitchList.Font = New System.Drawing.Font("Courier New", 12.0!)
        Me.pitchList.Items.Add("+12")
        Me.pitchList.Items.Add("+11")
        Me.pitchList.Items.Add("+10")
        Me.pitchList.Items.Add("+9")
        Me.pitchList.Items.Add("+8")
        Me.pitchList.Items.Add("+7")
        Me.pitchList.Items.Add("+6")
        Me.pitchList.Items.Add("+5")
        Me.pitchList.Items.Add("+4")
        Me.pitchList.Items.Add("+3")
        Me.pitchList.Items.Add("+2")
        Me.pitchList.Items.Add("+1")
        Me.pitchList.Items.Add("0")
        Me.pitchList.Items.Add("-1")
        Me.pitchList.Items.Add("-2")
        Me.pitchList.Items.Add("-3")
        Me.pitchList.Items.Add("-4")
        Me.pitchList.Items.Add("-5")
        Me.pitchList.Items.Add("-6")
        Me.pitchList.Items.Add("-7")
        Me.pitchList.Items.Add("-8")
        Me.pitchList.Items.Add("-9")
        Me.pitchList.Items.Add("-10")
        Me.pitchList.Items.Add("-11")
        Me.pitchList.Items.Add("-12")
        Me.pitchList.Location = New System.Drawing.Point(120, 16)
        Me.pitchList.Name = "pitchList"
        Me.pitchList.ReadOnly = True
        Me.pitchList.Size = New System.Drawing.Size(56, 26)
        Me.pitchList.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("MS UI Gothic", 12.0!)
        Me.Label1.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label1.Location = New System.Drawing.Point(32, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 24)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "音のたかさ"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.autoOptimizeSectionLength)
        Me.TabPage2.Controls.Add(Me.samplesPerProcess)
        Me.TabPage2.Controls.Add(Me.Label5)
        Me.TabPage2.Location = New System.Drawing.Point(4, 25)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(448, 147)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "音質の調整"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'autoOptimizeSectionLength
        '
        Me.autoOptimizeSectionLength.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.autoOptimizeSectionLength.Checked = True
        Me.autoOptimizeSectionLength.CheckState = System.Windows.Forms.CheckState.Checked
        Me.autoOptimizeSectionLength.Location = New System.Drawing.Point(8, 48)
        Me.autoOptimizeSectionLength.Name = "autoOptimizeSectionLength"
        Me.autoOptimizeSectionLength.Size = New System.Drawing.Size(272, 24)
        Me.autoOptimizeSectionLength.TabIndex = 2
        Me.autoOptimizeSectionLength.Text = "自動的に調整する"
        '
        'samplesPerProcess
        '
        Me.samplesPerProcess.Enabled = False
        Me.samplesPerProcess.Font = New System.Drawing.Font("Courier New", 12.0!)
        Me.samplesPerProcess.Increment = New Decimal(New Integer() {100, 0, 0, 0})
        Me.samplesPerProcess.Location = New System.Drawing.Point(200, 16)
        Me.samplesPerProcess.Maximum = New Decimal(New Integer() {20000, 0, 0, 0})
        Me.samplesPerProcess.Minimum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.samplesPerProcess.Name = "samplesPerProcess"
        Me.samplesPerProcess.Size = New System.Drawing.Size(80, 26)
        Me.samplesPerProcess.TabIndex = 1
        Me.samplesPerProcess.Value = New Decimal(New Integer() {4400, 0, 0, 0})
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("MS UI Gothic", 12.0!)
        Me.Label5.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label5.Location = New System.Drawing.Point(8, 16)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(184, 24)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "一度に処理するサンプル数"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.backToFirst)
        Me.TabPage3.Controls.Add(Me.Label4)
        Me.TabPage3.Controls.Add(Me.delaySecondsToPlay)
        Me.TabPage3.Controls.Add(Me.karaokeMode)
        Me.TabPage3.Location = New System.Drawing.Point(4, 25)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(448, 147)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "再生の方法"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'backToFirst
        '
        Me.backToFirst.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.backToFirst.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.backToFirst.Location = New System.Drawing.Point(8, 48)
        Me.backToFirst.Name = "backToFirst"
        Me.backToFirst.Size = New System.Drawing.Size(256, 24)
        Me.backToFirst.TabIndex = 1
        Me.backToFirst.Text = "おわったら最初にもどる"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("MS UI Gothic", 12.0!)
        Me.Label4.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label4.Location = New System.Drawing.Point(8, 80)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(200, 24)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "次の秒数待ってから再生する:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'delaySecondsToPlay
        '
        Me.delaySecondsToPlay.Font = New System.Drawing.Font("Courier New", 12.0!)
        Me.delaySecondsToPlay.Location = New System.Drawing.Point(216, 80)
        Me.delaySecondsToPlay.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.delaySecondsToPlay.Name = "delaySecondsToPlay"
        Me.delaySecondsToPlay.Size = New System.Drawing.Size(48, 26)
        Me.delaySecondsToPlay.TabIndex = 3
        Me.delaySecondsToPlay.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'karaokeMode
        '
        Me.karaokeMode.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.karaokeMode.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.karaokeMode.Location = New System.Drawing.Point(8, 16)
        Me.karaokeMode.Name = "karaokeMode"
        Me.karaokeMode.Size = New System.Drawing.Size(256, 24)
        Me.karaokeMode.TabIndex = 0
        Me.karaokeMode.Text = "カラオケモードにする"
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.versionNumber)
        Me.TabPage4.Controls.Add(Me.logWindow)
        Me.TabPage4.Location = New System.Drawing.Point(4, 25)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(448, 147)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "追加の情報"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'logWindow
        '
        Me.logWindow.Dock = System.Windows.Forms.DockStyle.Top
        Me.logWindow.Location = New System.Drawing.Point(3, 3)
        Me.logWindow.MaxLength = 0
        Me.logWindow.Multiline = True
        Me.logWindow.Name = "logWindow"
        Me.logWindow.ReadOnly = True
        Me.logWindow.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.logWindow.Size = New System.Drawing.Size(442, 122)
        Me.logWindow.TabIndex = 0
        '
        'pauseButton
        '
        Me.pauseButton.Enabled = False
        Me.pauseButton.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.pauseButton.Location = New System.Drawing.Point(112, 104)
        Me.pauseButton.Name = "pauseButton"
        Me.pauseButton.Size = New System.Drawing.Size(104, 40)
        Me.pauseButton.TabIndex = 6
        Me.pauseButton.Text = "一時停止"
        '
        'addressButton
        '
        Me.addressButton.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.addressButton.Location = New System.Drawing.Point(112, 64)
        Me.addressButton.Name = "addressButton"
        Me.addressButton.Size = New System.Drawing.Size(104, 40)
        Me.addressButton.TabIndex = 4
        Me.addressButton.Text = "直接指定"
        '
        'versionNumber
        '
        Me.versionNumber.Dock = System.Windows.Forms.DockStyle.Fill
        Me.versionNumber.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.versionNumber.Location = New System.Drawing.Point(3, 125)
        Me.versionNumber.Name = "versionNumber"
        Me.versionNumber.Size = New System.Drawing.Size(442, 19)
        Me.versionNumber.TabIndex = 1
        Me.versionNumber.Text = "ver11.0"
        Me.versionNumber.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'MainForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(474, 335)
        Me.Controls.Add(Me.addressButton)
        Me.Controls.Add(Me.pauseButton)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.seekBar)
        Me.Controls.Add(Me.manualButton)
        Me.Controls.Add(Me.fileList)
        Me.Controls.Add(Me.playingTime)
        Me.Controls.Add(Me.stopButton)
        Me.Controls.Add(Me.playButton)
        Me.Controls.Add(Me.openButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "いてふ"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        CType(Me.volumeFader, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fineTempo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.finePitch, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        CType(Me.samplesPerProcess, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        CType(Me.delaySecondsToPlay, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents openButton As System.Windows.Forms.Button
    Friend WithEvents playButton As System.Windows.Forms.Button
    Friend WithEvents stopButton As System.Windows.Forms.Button
    Friend WithEvents fileSelector As System.Windows.Forms.OpenFileDialog
    Friend WithEvents playingTime As System.Windows.Forms.Label
    Friend WithEvents fileList As System.Windows.Forms.ComboBox
    Friend WithEvents manualButton As System.Windows.Forms.Button
    Friend WithEvents seekBar As MySeekBar
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents finePitch As System.Windows.Forms.NumericUpDown
    Friend WithEvents pitchList As System.Windows.Forms.DomainUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents fineTempo As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents volumeValue As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents volumeFader As System.Windows.Forms.TrackBar
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents backToFirst As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents delaySecondsToPlay As System.Windows.Forms.NumericUpDown
    Friend WithEvents karaokeMode As System.Windows.Forms.CheckBox
    Friend WithEvents samplesPerProcess As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents autoOptimizeSectionLength As System.Windows.Forms.CheckBox
    Friend WithEvents pauseButton As System.Windows.Forms.Button
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents logWindow As System.Windows.Forms.TextBox
    Friend WithEvents versionNumber As System.Windows.Forms.Label
    Friend WithEvents addressButton As System.Windows.Forms.Button

End Class
