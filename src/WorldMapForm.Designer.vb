<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WorldMapForm
    Inherits System.Windows.Forms.Form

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

    ''' <summary>
    ''' Windows Formデザイナーで必要です。
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' デザイナー サポートに必要なメソッドです。このメソッドの内容を
    ''' コード エディターで変更しないでください。
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WorldMapForm))
        Me.P_Base = New System.Windows.Forms.Panel()
        Me.PB_Canvas = New System.Windows.Forms.PictureBox()
        Me.CheckTimer = New System.Windows.Forms.Timer(Me.components)
        Me.SpsTimer = New System.Windows.Forms.Timer(Me.components)
        Me.TimerFPS = New System.Windows.Forms.Timer(Me.components)
        Me.P_Base.SuspendLayout()
        CType(Me.PB_Canvas, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'P_Base
        '
        Me.P_Base.BackColor = System.Drawing.Color.Black
        Me.P_Base.Controls.Add(Me.PB_Canvas)
        Me.P_Base.Location = New System.Drawing.Point(0, 0)
        Me.P_Base.Name = "P_Base"
        Me.P_Base.Size = New System.Drawing.Size(800, 600)
        Me.P_Base.TabIndex = 9
        '
        'PB_Canvas
        '
        Me.PB_Canvas.BackColor = System.Drawing.Color.Black
        Me.PB_Canvas.Location = New System.Drawing.Point(0, 0)
        Me.PB_Canvas.Name = "PB_Canvas"
        Me.PB_Canvas.Size = New System.Drawing.Size(800, 600)
        Me.PB_Canvas.TabIndex = 8
        Me.PB_Canvas.TabStop = False
        '
        'CheckTimer
        '
        Me.CheckTimer.Interval = 1
        '
        'SpsTimer
        '
        Me.SpsTimer.Interval = 1
        '
        'TimerFPS
        '
        Me.TimerFPS.Interval = 1
        '
        'FormWorldMap
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.Controls.Add(Me.P_Base)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormWorldMap"
        Me.Text = "ニュースレ・ディフェンス！"
        Me.P_Base.ResumeLayout(False)
        CType(Me.PB_Canvas, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents P_Base As System.Windows.Forms.Panel
    Friend WithEvents PB_Canvas As System.Windows.Forms.PictureBox
    Friend WithEvents CheckTimer As System.Windows.Forms.Timer
    Friend WithEvents SpsTimer As System.Windows.Forms.Timer
    Friend WithEvents TimerFPS As System.Windows.Forms.Timer
End Class
