<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Required by the Windows Form Designer
    'Do not modify the contents of this method with the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = _
              New System.ComponentModel.ComponentResourceManager( _
              GetType(MainForm))
        Me.MainChart = New System.Windows.Forms.PictureBox
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.BtnStart = New System.Windows.Forms.ToolStripDropDownButton
        Me.BtnStop = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.BtnClipboard = New System.Windows.Forms.ToolStripDropDownButton
        Me.CurrentResolutionMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.Width475PixelsMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.Width600PixelsMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.Width900PixelsMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.Width1600PixelsMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.BtnPrint = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.BtnHome = New System.Windows.Forms.ToolStripButton
        Me.TimerRefresh = New System.Windows.Forms.Timer(Me.components)
        Me.TimerLoad = New System.Windows.Forms.Timer(Me.components)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        CType(Me.MainChart, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainChart
        '
        Me.MainChart.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MainChart.Location = New System.Drawing.Point(0, 73)
        Me.MainChart.Name = "MainChart"
        Me.MainChart.Size = New System.Drawing.Size(669, 327)
        Me.MainChart.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.MainChart.TabIndex = 2
        Me.MainChart.TabStop = False
        '
        'ToolStrip1
        '
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(48, 48)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BtnStart, Me.BtnStop, Me.ToolStripSeparator1, Me.BtnClipboard, Me.BtnPrint, Me.ToolStripSeparator2, Me.BtnHome})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.ShowItemToolTips = False
        Me.ToolStrip1.Size = New System.Drawing.Size(669, 70)
        Me.ToolStrip1.TabIndex = 6
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'BtnStart
        '
        Me.BtnStart.Image = CType(resources.GetObject("BtnStart.Image"), System.Drawing.Image)
        Me.BtnStart.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnStart.Name = "BtnStart"
        Me.BtnStart.Size = New System.Drawing.Size(61, 67)
        Me.BtnStart.Text = "Start"
        Me.BtnStart.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'BtnStop
        '
        Me.BtnStop.Enabled = False
        Me.BtnStop.Image = CType(resources.GetObject("BtnStop.Image"), System.Drawing.Image)
        Me.BtnStop.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.BtnStop.Name = "BtnStop"
        Me.BtnStop.Size = New System.Drawing.Size(52, 67)
        Me.BtnStop.Text = "Stop"
        Me.BtnStop.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 70)
        '
        'BtnClipboard
        '
        Me.BtnClipboard.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CurrentResolutionMenuItem, Me.Width475PixelsMenuItem, Me.Width600PixelsMenuItem, Me.Width900PixelsMenuItem, Me.Width1600PixelsMenuItem})
        Me.BtnClipboard.Enabled = False
        Me.BtnClipboard.Image = CType(resources.GetObject("BtnClipboard.Image"), System.Drawing.Image)
        Me.BtnClipboard.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.BtnClipboard.Name = "BtnClipboard"
        Me.BtnClipboard.Size = New System.Drawing.Size(61, 67)
        Me.BtnClipboard.Text = "Copy"
        Me.BtnClipboard.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'CurrentResolutionMenuItem
        '
        Me.CurrentResolutionMenuItem.Name = "CurrentResolutionToolStripMenuItem"
        Me.CurrentResolutionMenuItem.Size = New System.Drawing.Size(165, 22)
        Me.CurrentResolutionMenuItem.Text = "Current resolution"
        '
        'Width475PixelsMenuItem
        '
        Me.Width475PixelsMenuItem.Name = "Width475PixelsToolStripMenuItem"
        Me.Width475PixelsMenuItem.Size = New System.Drawing.Size(165, 22)
        Me.Width475PixelsMenuItem.Text = "475x380 pixels"
        '
        'Width600PixelsMenuItem
        '
        Me.Width600PixelsMenuItem.Name = "Width600PixelsToolStripMenuItem"
        Me.Width600PixelsMenuItem.Size = New System.Drawing.Size(165, 22)
        Me.Width600PixelsMenuItem.Text = "600x480 pixels"
        '
        'Width900PixelsMenuItem
        '
        Me.Width900PixelsMenuItem.Name = "Width900PixelsToolStripMenuItem"
        Me.Width900PixelsMenuItem.Size = New System.Drawing.Size(165, 22)
        Me.Width900PixelsMenuItem.Text = "900x720 pixels"
        '
        'Width1600PixelsMenuItem
        '
        Me.Width1600PixelsMenuItem.Name = "Width1600PixelsToolStripMenuItem"
        Me.Width1600PixelsMenuItem.Size = New System.Drawing.Size(165, 22)
        Me.Width1600PixelsMenuItem.Text = "1600x1280 pixels"
        '
        'BtnPrint
        '
        Me.BtnPrint.Enabled = False
        Me.BtnPrint.Image = CType(resources.GetObject("BtnPrint.Image"), System.Drawing.Image)
        Me.BtnPrint.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.BtnPrint.Name = "BtnPrint"
        Me.BtnPrint.Size = New System.Drawing.Size(52, 67)
        Me.BtnPrint.Text = "Print"
        Me.BtnPrint.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 70)
        '
        'BtnHome
        '
        Me.BtnHome.Image = CType(resources.GetObject("BtnHome.Image"), System.Drawing.Image)
        Me.BtnHome.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.BtnHome.Name = "BtnHome"
        Me.BtnHome.Size = New System.Drawing.Size(56, 67)
        Me.BtnHome.Text = "Home"
        Me.BtnHome.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'TimerRefresh
        '
        Me.TimerRefresh.Interval = 500
        '
        'TimerLoad
        '
        Me.TimerLoad.Interval = 500
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "FreeFall.ico")
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(669, 400)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.MainChart)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SMARTlog - The Storage Condition Monitor Plus"
        CType(Me.MainChart, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MainChart As System.Windows.Forms.PictureBox
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents BtnStop As System.Windows.Forms.ToolStripButton
    Friend WithEvents BtnPrint As System.Windows.Forms.ToolStripButton
    Friend WithEvents TimerRefresh As System.Windows.Forms.Timer
    Friend WithEvents TimerLoad As System.Windows.Forms.Timer
    Friend WithEvents BtnClipboard As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents CurrentResolutionMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Width475PixelsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Width600PixelsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Width900PixelsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Width1600PixelsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents BtnStart As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BtnHome As System.Windows.Forms.ToolStripButton

End Class
