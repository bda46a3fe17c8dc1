<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MenuForm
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

    'Windows フォーム　デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MenuForm))
        Me.BasePanel = New System.Windows.Forms.Panel()
        Me.Canvas = New System.Windows.Forms.PictureBox()
        Me.SpsCheckTimer = New System.Windows.Forms.Timer(Me.components)
        Me.SpsTimer = New System.Windows.Forms.Timer(Me.components)
        Me.FpsTimer = New System.Windows.Forms.Timer(Me.components)
        Me.BasePanel.SuspendLayout()
        CType(Me.Canvas, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BasePanel
        '
        Me.BasePanel.BackColor = System.Drawing.Color.Black
        Me.BasePanel.Controls.Add(Me.Canvas)
        Me.BasePanel.Location = New System.Drawing.Point(0, 0)
        Me.BasePanel.Name = "P_Base"
        Me.BasePanel.Size = New System.Drawing.Size(800, 600)
        Me.BasePanel.TabIndex = 9
        '
        'Canvas
        '
        Me.Canvas.BackColor = System.Drawing.Color.Black
        Me.Canvas.Location = New System.Drawing.Point(0, 0)
        Me.Canvas.Name = "PB_Canvas"
        Me.Canvas.Size = New System.Drawing.Size(800, 600)
        Me.Canvas.TabIndex = 8
        Me.Canvas.TabStop = False
        '
        'SpsCheckTimer
        '
        Me.SpsCheckTimer.Interval = 1
        '
        'SpsTimer
        '
        Me.SpsTimer.Interval = 1
        '
        'FpsTimer
        '
        Me.FpsTimer.Interval = 1
        '
        'FormMenu
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.Controls.Add(Me.BasePanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormMenu"
        Me.Text = "ニュースレ・ディフェンス！"
        Me.BasePanel.ResumeLayout(False)
        CType(Me.Canvas, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BasePanel As System.Windows.Forms.Panel
    Friend WithEvents Canvas As System.Windows.Forms.PictureBox
    Friend WithEvents SpsCheckTimer As System.Windows.Forms.Timer
    Friend WithEvents SpsTimer As System.Windows.Forms.Timer
    Friend WithEvents FpsTimer As System.Windows.Forms.Timer

End Class
