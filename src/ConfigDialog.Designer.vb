<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigDialog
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
        Me.CancelDialogButton = New System.Windows.Forms.Button
        Me.RankingInfoLabel = New System.Windows.Forms.Label
        Me.XSpeedListGroupBox = New System.Windows.Forms.GroupBox
        Me.XSpeedListLabel = New System.Windows.Forms.Label
        Me.XSpeed5TextBox = New System.Windows.Forms.TextBox
        Me.XSpeed4TextBox = New System.Windows.Forms.TextBox
        Me.XSpeed3TextBox = New System.Windows.Forms.TextBox
        Me.XSpeed2TextBox = New System.Windows.Forms.TextBox
        Me.XSpeed1TextBox = New System.Windows.Forms.TextBox
        Me.OkButton = New System.Windows.Forms.Button
        Me.InitButton = New System.Windows.Forms.Button
        Me.NetConnectCheckBox = New System.Windows.Forms.CheckBox
        Me.FpsTrackBar = New System.Windows.Forms.TrackBar
        Me.RankingNameTextBox = New System.Windows.Forms.TextBox
        Me.FpsLabel = New System.Windows.Forms.Label
        Me.BgmVolumeLabel = New System.Windows.Forms.Label
        Me.BgmVolumeTrackBar = New System.Windows.Forms.TrackBar
        Me.SeVolumeTrackBar = New System.Windows.Forms.TrackBar
        Me.SeVolumeLabel = New System.Windows.Forms.Label
        Me.ShowFpsCheckBox = New System.Windows.Forms.CheckBox
        Me.FullWindowCheckBox = New System.Windows.Forms.CheckBox
        Me.FpsMaxLabel = New System.Windows.Forms.Label
        Me.BgmValueLabel = New System.Windows.Forms.Label
        Me.SeValueLabel = New System.Windows.Forms.Label
        Me.ShowEventCheckBox = New System.Windows.Forms.CheckBox
        Me.RankingNameBackLabel = New System.Windows.Forms.Label
        Me.RankingKeyCodeTextBox = New System.Windows.Forms.TextBox
        Me.RankingKeyCodeBackLabel = New System.Windows.Forms.Label
        Me.RankingKeyCodeLabel = New System.Windows.Forms.Label
        Me.RankingNameLabel = New System.Windows.Forms.Label
        Me.XSpeedListGroupBox.SuspendLayout()
        CType(Me.FpsTrackBar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BgmVolumeTrackBar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SeVolumeTrackBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CancelDialogButton
        '
        Me.CancelDialogButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CancelDialogButton.BackColor = System.Drawing.Color.LightGray
        Me.CancelDialogButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelDialogButton.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.CancelDialogButton.Location = New System.Drawing.Point(505, 461)
        Me.CancelDialogButton.Margin = New System.Windows.Forms.Padding(0, 20, 30, 20)
        Me.CancelDialogButton.Name = "B_Cancel"
        Me.CancelDialogButton.Size = New System.Drawing.Size(160, 40)
        Me.CancelDialogButton.TabIndex = 1
        Me.CancelDialogButton.TabStop = False
        Me.CancelDialogButton.Text = "取　消"
        Me.CancelDialogButton.UseVisualStyleBackColor = False
        '
        'RankingInfoLabel
        '
        Me.RankingInfoLabel.BackColor = System.Drawing.SystemColors.Control
        Me.RankingInfoLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.RankingInfoLabel.Location = New System.Drawing.Point(39, 43)
        Me.RankingInfoLabel.Margin = New System.Windows.Forms.Padding(30, 30, 0, 0)
        Me.RankingInfoLabel.Name = "L_RankingInfo"
        Me.RankingInfoLabel.Size = New System.Drawing.Size(224, 37)
        Me.RankingInfoLabel.TabIndex = 39
        Me.RankingInfoLabel.Text = "ランキング"
        Me.RankingInfoLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'XSpeedListGroupBox
        '
        Me.XSpeedListGroupBox.Controls.Add(Me.XSpeedListLabel)
        Me.XSpeedListGroupBox.Controls.Add(Me.XSpeed5TextBox)
        Me.XSpeedListGroupBox.Controls.Add(Me.XSpeed4TextBox)
        Me.XSpeedListGroupBox.Controls.Add(Me.XSpeed3TextBox)
        Me.XSpeedListGroupBox.Controls.Add(Me.XSpeed2TextBox)
        Me.XSpeedListGroupBox.Controls.Add(Me.XSpeed1TextBox)
        Me.XSpeedListGroupBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.XSpeedListGroupBox.ForeColor = System.Drawing.Color.Black
        Me.XSpeedListGroupBox.Location = New System.Drawing.Point(39, 251)
        Me.XSpeedListGroupBox.Margin = New System.Windows.Forms.Padding(30, 15, 0, 0)
        Me.XSpeedListGroupBox.Name = "GB_xSpeedList"
        Me.XSpeedListGroupBox.Size = New System.Drawing.Size(626, 142)
        Me.XSpeedListGroupBox.TabIndex = 4
        Me.XSpeedListGroupBox.TabStop = False
        Me.XSpeedListGroupBox.Text = "ゲーム速度リスト"
        '
        'XSpeedListLabel
        '
        Me.XSpeedListLabel.BackColor = System.Drawing.SystemColors.Control
        Me.XSpeedListLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.XSpeedListLabel.Location = New System.Drawing.Point(23, 101)
        Me.XSpeedListLabel.Margin = New System.Windows.Forms.Padding(0, 10, 0, 0)
        Me.XSpeedListLabel.Name = "L_xSpeedList"
        Me.XSpeedListLabel.Size = New System.Drawing.Size(580, 27)
        Me.XSpeedListLabel.TabIndex = 64
        Me.XSpeedListLabel.Text = "※ゲーム速度はSpaceキーで切り替わります"
        Me.XSpeedListLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'XSpeed5TextBox
        '
        Me.XSpeed5TextBox.BackColor = System.Drawing.Color.Wheat
        Me.XSpeed5TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.XSpeed5TextBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 24.0!)
        Me.XSpeed5TextBox.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.XSpeed5TextBox.Location = New System.Drawing.Point(503, 37)
        Me.XSpeed5TextBox.Margin = New System.Windows.Forms.Padding(20, 15, 20, 0)
        Me.XSpeed5TextBox.MaxLength = 3
        Me.XSpeed5TextBox.Multiline = True
        Me.XSpeed5TextBox.Name = "TB_xSpeed5"
        Me.XSpeed5TextBox.Size = New System.Drawing.Size(100, 37)
        Me.XSpeed5TextBox.TabIndex = 9
        Me.XSpeed5TextBox.Tag = "999"
        Me.XSpeed5TextBox.Text = "0"
        Me.XSpeed5TextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'XSpeed4TextBox
        '
        Me.XSpeed4TextBox.BackColor = System.Drawing.Color.Wheat
        Me.XSpeed4TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.XSpeed4TextBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 24.0!)
        Me.XSpeed4TextBox.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.XSpeed4TextBox.Location = New System.Drawing.Point(383, 37)
        Me.XSpeed4TextBox.Margin = New System.Windows.Forms.Padding(20, 15, 0, 0)
        Me.XSpeed4TextBox.MaxLength = 3
        Me.XSpeed4TextBox.Multiline = True
        Me.XSpeed4TextBox.Name = "TB_xSpeed4"
        Me.XSpeed4TextBox.Size = New System.Drawing.Size(100, 37)
        Me.XSpeed4TextBox.TabIndex = 8
        Me.XSpeed4TextBox.Tag = "999"
        Me.XSpeed4TextBox.Text = "16"
        Me.XSpeed4TextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'XSpeed3TextBox
        '
        Me.XSpeed3TextBox.BackColor = System.Drawing.Color.Wheat
        Me.XSpeed3TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.XSpeed3TextBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 24.0!)
        Me.XSpeed3TextBox.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.XSpeed3TextBox.Location = New System.Drawing.Point(263, 37)
        Me.XSpeed3TextBox.Margin = New System.Windows.Forms.Padding(20, 15, 0, 0)
        Me.XSpeed3TextBox.MaxLength = 3
        Me.XSpeed3TextBox.Multiline = True
        Me.XSpeed3TextBox.Name = "TB_xSpeed3"
        Me.XSpeed3TextBox.Size = New System.Drawing.Size(100, 37)
        Me.XSpeed3TextBox.TabIndex = 7
        Me.XSpeed3TextBox.Tag = "999"
        Me.XSpeed3TextBox.Text = "8"
        Me.XSpeed3TextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'XSpeed2TextBox
        '
        Me.XSpeed2TextBox.BackColor = System.Drawing.Color.Wheat
        Me.XSpeed2TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.XSpeed2TextBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 24.0!)
        Me.XSpeed2TextBox.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.XSpeed2TextBox.Location = New System.Drawing.Point(143, 37)
        Me.XSpeed2TextBox.Margin = New System.Windows.Forms.Padding(20, 15, 0, 0)
        Me.XSpeed2TextBox.MaxLength = 3
        Me.XSpeed2TextBox.Multiline = True
        Me.XSpeed2TextBox.Name = "TB_xSpeed2"
        Me.XSpeed2TextBox.Size = New System.Drawing.Size(100, 37)
        Me.XSpeed2TextBox.TabIndex = 6
        Me.XSpeed2TextBox.Tag = "999"
        Me.XSpeed2TextBox.Text = "4"
        Me.XSpeed2TextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'XSpeed1TextBox
        '
        Me.XSpeed1TextBox.BackColor = System.Drawing.Color.Wheat
        Me.XSpeed1TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.XSpeed1TextBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 24.0!)
        Me.XSpeed1TextBox.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.XSpeed1TextBox.Location = New System.Drawing.Point(23, 37)
        Me.XSpeed1TextBox.Margin = New System.Windows.Forms.Padding(20, 15, 0, 0)
        Me.XSpeed1TextBox.MaxLength = 3
        Me.XSpeed1TextBox.Multiline = True
        Me.XSpeed1TextBox.Name = "TB_xSpeed1"
        Me.XSpeed1TextBox.Size = New System.Drawing.Size(100, 37)
        Me.XSpeed1TextBox.TabIndex = 5
        Me.XSpeed1TextBox.Tag = "999"
        Me.XSpeed1TextBox.Text = "2"
        Me.XSpeed1TextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'OkButton
        '
        Me.OkButton.BackColor = System.Drawing.Color.LightGray
        Me.OkButton.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.OkButton.Location = New System.Drawing.Point(315, 461)
        Me.OkButton.Margin = New System.Windows.Forms.Padding(0, 20, 30, 20)
        Me.OkButton.Name = "B_OK"
        Me.OkButton.Size = New System.Drawing.Size(160, 40)
        Me.OkButton.TabIndex = 13
        Me.OkButton.Text = "決　定"
        Me.OkButton.UseVisualStyleBackColor = False
        '
        'InitButton
        '
        Me.InitButton.BackColor = System.Drawing.Color.LightGray
        Me.InitButton.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.InitButton.Location = New System.Drawing.Point(40, 461)
        Me.InitButton.Margin = New System.Windows.Forms.Padding(30, 20, 30, 20)
        Me.InitButton.Name = "B_Init"
        Me.InitButton.Size = New System.Drawing.Size(160, 40)
        Me.InitButton.TabIndex = 60
        Me.InitButton.TabStop = False
        Me.InitButton.Text = "初期化"
        Me.InitButton.UseVisualStyleBackColor = False
        '
        'NetConnectCheckBox
        '
        Me.NetConnectCheckBox.AutoSize = True
        Me.NetConnectCheckBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.NetConnectCheckBox.Location = New System.Drawing.Point(62, 411)
        Me.NetConnectCheckBox.Margin = New System.Windows.Forms.Padding(53, 15, 0, 10)
        Me.NetConnectCheckBox.Name = "CB_NetConnect"
        Me.NetConnectCheckBox.Size = New System.Drawing.Size(112, 20)
        Me.NetConnectCheckBox.TabIndex = 10
        Me.NetConnectCheckBox.Text = "ネット接続"
        Me.NetConnectCheckBox.UseVisualStyleBackColor = True
        '
        'FpsTrackBar
        '
        Me.FpsTrackBar.AutoSize = False
        Me.FpsTrackBar.Location = New System.Drawing.Point(273, 95)
        Me.FpsTrackBar.Margin = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.FpsTrackBar.Maximum = 30
        Me.FpsTrackBar.Minimum = 10
        Me.FpsTrackBar.Name = "Tr_FPS"
        Me.FpsTrackBar.Size = New System.Drawing.Size(332, 37)
        Me.FpsTrackBar.TabIndex = 1
        Me.FpsTrackBar.TickStyle = System.Windows.Forms.TickStyle.Both
        Me.FpsTrackBar.Value = 30
        '
        'RankingNameTextBox
        '
        Me.RankingNameTextBox.BackColor = System.Drawing.Color.Wheat
        Me.RankingNameTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RankingNameTextBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.RankingNameTextBox.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.RankingNameTextBox.Location = New System.Drawing.Point(251, 49)
        Me.RankingNameTextBox.Margin = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.RankingNameTextBox.MaxLength = 10
        Me.RankingNameTextBox.Name = "TB_RankingName"
        Me.RankingNameTextBox.Size = New System.Drawing.Size(283, 24)
        Me.RankingNameTextBox.TabIndex = 0
        Me.RankingNameTextBox.Tag = "N123456789"
        Me.RankingNameTextBox.Text = "へたぴのぎゃくしゅう！"
        Me.RankingNameTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'FpsLabel
        '
        Me.FpsLabel.BackColor = System.Drawing.SystemColors.Control
        Me.FpsLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!)
        Me.FpsLabel.Location = New System.Drawing.Point(39, 95)
        Me.FpsLabel.Margin = New System.Windows.Forms.Padding(30, 15, 0, 0)
        Me.FpsLabel.Name = "L_FPS"
        Me.FpsLabel.Size = New System.Drawing.Size(224, 37)
        Me.FpsLabel.TabIndex = 65
        Me.FpsLabel.Text = "ＦＰＳ"
        Me.FpsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BgmVolumeLabel
        '
        Me.BgmVolumeLabel.BackColor = System.Drawing.SystemColors.Control
        Me.BgmVolumeLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!)
        Me.BgmVolumeLabel.Location = New System.Drawing.Point(39, 147)
        Me.BgmVolumeLabel.Margin = New System.Windows.Forms.Padding(30, 15, 0, 0)
        Me.BgmVolumeLabel.Name = "L_BGMVolume"
        Me.BgmVolumeLabel.Size = New System.Drawing.Size(224, 37)
        Me.BgmVolumeLabel.TabIndex = 66
        Me.BgmVolumeLabel.Text = "ＢＧＭ音量"
        Me.BgmVolumeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BgmVolumeTrackBar
        '
        Me.BgmVolumeTrackBar.AutoSize = False
        Me.BgmVolumeTrackBar.Location = New System.Drawing.Point(273, 147)
        Me.BgmVolumeTrackBar.Margin = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.BgmVolumeTrackBar.Maximum = 100
        Me.BgmVolumeTrackBar.Name = "Tr_BGMVolume"
        Me.BgmVolumeTrackBar.Size = New System.Drawing.Size(332, 37)
        Me.BgmVolumeTrackBar.TabIndex = 2
        Me.BgmVolumeTrackBar.TickFrequency = 10
        Me.BgmVolumeTrackBar.TickStyle = System.Windows.Forms.TickStyle.Both
        '
        'SeVolumeTrackBar
        '
        Me.SeVolumeTrackBar.AutoSize = False
        Me.SeVolumeTrackBar.Location = New System.Drawing.Point(273, 199)
        Me.SeVolumeTrackBar.Margin = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.SeVolumeTrackBar.Maximum = 100
        Me.SeVolumeTrackBar.Name = "Tr_SEVolume"
        Me.SeVolumeTrackBar.Size = New System.Drawing.Size(332, 37)
        Me.SeVolumeTrackBar.TabIndex = 3
        Me.SeVolumeTrackBar.TickFrequency = 10
        Me.SeVolumeTrackBar.TickStyle = System.Windows.Forms.TickStyle.Both
        '
        'SeVolumeLabel
        '
        Me.SeVolumeLabel.BackColor = System.Drawing.SystemColors.Control
        Me.SeVolumeLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 18.0!)
        Me.SeVolumeLabel.Location = New System.Drawing.Point(39, 199)
        Me.SeVolumeLabel.Margin = New System.Windows.Forms.Padding(30, 15, 0, 0)
        Me.SeVolumeLabel.Name = "L_SEVolume"
        Me.SeVolumeLabel.Size = New System.Drawing.Size(224, 37)
        Me.SeVolumeLabel.TabIndex = 68
        Me.SeVolumeLabel.Text = "ＳＥ音量"
        Me.SeVolumeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ShowFpsCheckBox
        '
        Me.ShowFpsCheckBox.AutoSize = True
        Me.ShowFpsCheckBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ShowFpsCheckBox.Location = New System.Drawing.Point(362, 411)
        Me.ShowFpsCheckBox.Margin = New System.Windows.Forms.Padding(74, 0, 0, 20)
        Me.ShowFpsCheckBox.Name = "CB_ShowFPS"
        Me.ShowFpsCheckBox.Size = New System.Drawing.Size(112, 20)
        Me.ShowFpsCheckBox.TabIndex = 11
        Me.ShowFpsCheckBox.Text = "ＦＰＳ表示"
        Me.ShowFpsCheckBox.UseVisualStyleBackColor = True
        '
        'FullWindowCheckBox
        '
        Me.FullWindowCheckBox.AutoSize = True
        Me.FullWindowCheckBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FullWindowCheckBox.Location = New System.Drawing.Point(512, 411)
        Me.FullWindowCheckBox.Margin = New System.Windows.Forms.Padding(74, 0, 0, 20)
        Me.FullWindowCheckBox.Name = "CB_FullWindow"
        Me.FullWindowCheckBox.Size = New System.Drawing.Size(146, 20)
        Me.FullWindowCheckBox.TabIndex = 12
        Me.FullWindowCheckBox.Text = "フルスクリーン"
        Me.FullWindowCheckBox.UseVisualStyleBackColor = True
        '
        'FpsMaxLabel
        '
        Me.FpsMaxLabel.BackColor = System.Drawing.SystemColors.Control
        Me.FpsMaxLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FpsMaxLabel.Location = New System.Drawing.Point(615, 95)
        Me.FpsMaxLabel.Margin = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.FpsMaxLabel.Name = "L_FPSMax"
        Me.FpsMaxLabel.Size = New System.Drawing.Size(50, 37)
        Me.FpsMaxLabel.TabIndex = 72
        Me.FpsMaxLabel.Text = "30"
        Me.FpsMaxLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BgmValueLabel
        '
        Me.BgmValueLabel.BackColor = System.Drawing.SystemColors.Control
        Me.BgmValueLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BgmValueLabel.Location = New System.Drawing.Point(615, 149)
        Me.BgmValueLabel.Margin = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.BgmValueLabel.Name = "L_BGMValue"
        Me.BgmValueLabel.Size = New System.Drawing.Size(50, 37)
        Me.BgmValueLabel.TabIndex = 73
        Me.BgmValueLabel.Text = "100"
        Me.BgmValueLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SeValueLabel
        '
        Me.SeValueLabel.BackColor = System.Drawing.SystemColors.Control
        Me.SeValueLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.SeValueLabel.Location = New System.Drawing.Point(615, 199)
        Me.SeValueLabel.Margin = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.SeValueLabel.Name = "L_SEValue"
        Me.SeValueLabel.Size = New System.Drawing.Size(50, 37)
        Me.SeValueLabel.TabIndex = 74
        Me.SeValueLabel.Text = "100"
        Me.SeValueLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ShowEventCheckBox
        '
        Me.ShowEventCheckBox.AutoSize = True
        Me.ShowEventCheckBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ShowEventCheckBox.Location = New System.Drawing.Point(212, 411)
        Me.ShowEventCheckBox.Margin = New System.Windows.Forms.Padding(74, 0, 0, 20)
        Me.ShowEventCheckBox.Name = "CB_ShowEvent"
        Me.ShowEventCheckBox.Size = New System.Drawing.Size(129, 20)
        Me.ShowEventCheckBox.TabIndex = 75
        Me.ShowEventCheckBox.Text = "イベント表示"
        Me.ShowEventCheckBox.UseVisualStyleBackColor = True
        '
        'RankingNameBackLabel
        '
        Me.RankingNameBackLabel.BackColor = System.Drawing.Color.White
        Me.RankingNameBackLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.RankingNameBackLabel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RankingNameBackLabel.Location = New System.Drawing.Point(250, 43)
        Me.RankingNameBackLabel.Name = "L_RankingNameBack"
        Me.RankingNameBackLabel.Size = New System.Drawing.Size(286, 37)
        Me.RankingNameBackLabel.TabIndex = 76
        '
        'RankingKeyCodeTextBox
        '
        Me.RankingKeyCodeTextBox.BackColor = System.Drawing.Color.Wheat
        Me.RankingKeyCodeTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RankingKeyCodeTextBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.RankingKeyCodeTextBox.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.RankingKeyCodeTextBox.Location = New System.Drawing.Point(543, 48)
        Me.RankingKeyCodeTextBox.Margin = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.RankingKeyCodeTextBox.MaxLength = 4
        Me.RankingKeyCodeTextBox.Name = "TB_RankingKeyCode"
        Me.RankingKeyCodeTextBox.Size = New System.Drawing.Size(100, 29)
        Me.RankingKeyCodeTextBox.TabIndex = 77
        Me.RankingKeyCodeTextBox.Tag = "0000"
        Me.RankingKeyCodeTextBox.Text = "0000"
        Me.RankingKeyCodeTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'RankingKeyCodeBackLabel
        '
        Me.RankingKeyCodeBackLabel.BackColor = System.Drawing.Color.White
        Me.RankingKeyCodeBackLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.RankingKeyCodeBackLabel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RankingKeyCodeBackLabel.Location = New System.Drawing.Point(542, 43)
        Me.RankingKeyCodeBackLabel.Name = "L_RankingKeyCodeBack"
        Me.RankingKeyCodeBackLabel.Size = New System.Drawing.Size(104, 37)
        Me.RankingKeyCodeBackLabel.TabIndex = 79
        '
        'RankingKeyCodeLabel
        '
        Me.RankingKeyCodeLabel.BackColor = System.Drawing.SystemColors.Control
        Me.RankingKeyCodeLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.RankingKeyCodeLabel.Location = New System.Drawing.Point(542, 11)
        Me.RankingKeyCodeLabel.Margin = New System.Windows.Forms.Padding(30, 30, 0, 0)
        Me.RankingKeyCodeLabel.Name = "L_RankingKeyCode"
        Me.RankingKeyCodeLabel.Size = New System.Drawing.Size(104, 32)
        Me.RankingKeyCodeLabel.TabIndex = 78
        Me.RankingKeyCodeLabel.Text = "キーコード"
        Me.RankingKeyCodeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RankingNameLabel
        '
        Me.RankingNameLabel.BackColor = System.Drawing.SystemColors.Control
        Me.RankingNameLabel.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.RankingNameLabel.Location = New System.Drawing.Point(250, 11)
        Me.RankingNameLabel.Margin = New System.Windows.Forms.Padding(30, 30, 0, 0)
        Me.RankingNameLabel.Name = "L_RankingName"
        Me.RankingNameLabel.Size = New System.Drawing.Size(286, 32)
        Me.RankingNameLabel.TabIndex = 80
        Me.RankingNameLabel.Text = "プレイヤーネーム"
        Me.RankingNameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ConfigDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelDialogButton
        Me.ClientSize = New System.Drawing.Size(704, 536)
        Me.Controls.Add(Me.RankingNameLabel)
        Me.Controls.Add(Me.RankingKeyCodeTextBox)
        Me.Controls.Add(Me.RankingKeyCodeBackLabel)
        Me.Controls.Add(Me.RankingKeyCodeLabel)
        Me.Controls.Add(Me.RankingNameTextBox)
        Me.Controls.Add(Me.RankingNameBackLabel)
        Me.Controls.Add(Me.ShowEventCheckBox)
        Me.Controls.Add(Me.SeValueLabel)
        Me.Controls.Add(Me.BgmValueLabel)
        Me.Controls.Add(Me.FpsMaxLabel)
        Me.Controls.Add(Me.FullWindowCheckBox)
        Me.Controls.Add(Me.ShowFpsCheckBox)
        Me.Controls.Add(Me.SeVolumeTrackBar)
        Me.Controls.Add(Me.SeVolumeLabel)
        Me.Controls.Add(Me.BgmVolumeTrackBar)
        Me.Controls.Add(Me.BgmVolumeLabel)
        Me.Controls.Add(Me.FpsLabel)
        Me.Controls.Add(Me.FpsTrackBar)
        Me.Controls.Add(Me.NetConnectCheckBox)
        Me.Controls.Add(Me.InitButton)
        Me.Controls.Add(Me.XSpeedListGroupBox)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.RankingInfoLabel)
        Me.Controls.Add(Me.CancelDialogButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogConfigSetting"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ニュースレ・ディフェンス！　- ゲームコンフィグ -"
        Me.TopMost = True
        Me.XSpeedListGroupBox.ResumeLayout(False)
        Me.XSpeedListGroupBox.PerformLayout()
        CType(Me.FpsTrackBar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BgmVolumeTrackBar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SeVolumeTrackBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CancelDialogButton As System.Windows.Forms.Button
    Friend WithEvents RankingInfoLabel As System.Windows.Forms.Label
    Friend WithEvents XSpeedListGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents XSpeed1TextBox As System.Windows.Forms.TextBox
    Friend WithEvents InitButton As System.Windows.Forms.Button
    Friend WithEvents NetConnectCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents FpsTrackBar As System.Windows.Forms.TrackBar
    Friend WithEvents XSpeedListLabel As System.Windows.Forms.Label
    Friend WithEvents XSpeed5TextBox As System.Windows.Forms.TextBox
    Friend WithEvents XSpeed4TextBox As System.Windows.Forms.TextBox
    Friend WithEvents XSpeed3TextBox As System.Windows.Forms.TextBox
    Friend WithEvents XSpeed2TextBox As System.Windows.Forms.TextBox
    Friend WithEvents RankingNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FpsLabel As System.Windows.Forms.Label
    Friend WithEvents BgmVolumeLabel As System.Windows.Forms.Label
    Friend WithEvents BgmVolumeTrackBar As System.Windows.Forms.TrackBar
    Friend WithEvents SeVolumeTrackBar As System.Windows.Forms.TrackBar
    Friend WithEvents SeVolumeLabel As System.Windows.Forms.Label
    Friend WithEvents ShowFpsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents FullWindowCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents FpsMaxLabel As System.Windows.Forms.Label
    Friend WithEvents BgmValueLabel As System.Windows.Forms.Label
    Friend WithEvents SeValueLabel As System.Windows.Forms.Label
    Friend WithEvents ShowEventCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents RankingNameBackLabel As System.Windows.Forms.Label
    Friend WithEvents RankingKeyCodeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents RankingKeyCodeBackLabel As System.Windows.Forms.Label
    Friend WithEvents RankingKeyCodeLabel As System.Windows.Forms.Label
    Friend WithEvents RankingNameLabel As System.Windows.Forms.Label

End Class
