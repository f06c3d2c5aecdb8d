<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SplashForm
   Inherits System.Windows.Forms.Form

   'Form overrides dispose to clean up the component list.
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

   'Required by the Windows Form Designer
   Private components As System.ComponentModel.IContainer

   'NOTE: The following procedure is required by the Windows Form Designer
   'It can be modified using the Windows Form Designer.  
   'Do not modify it using the code editor.
   <System.Diagnostics.DebuggerStepThrough()> _
   Private Sub InitializeComponent()
      Me.StatusLabel = New System.Windows.Forms.Label()
      Me.SuspendLayout()
      '
      'StatusLabel
      '
      Me.StatusLabel.Dock = System.Windows.Forms.DockStyle.Fill
      Me.StatusLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!)
      Me.StatusLabel.Name = "lblStatus"
      Me.StatusLabel.TabIndex = 0
      Me.StatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
      '
      'SplashForm
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.BackColor = System.Drawing.Color.White
      Me.ClientSize = New System.Drawing.Size(360, 120)
      Me.Controls.Add(Me.StatusLabel)
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
      Me.ControlBox = False
      Me.Name = "SplashForm"
      Me.ShowInTaskbar = False
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
      Me.ResumeLayout(False)

   End Sub
   Friend WithEvents StatusLabel As System.Windows.Forms.Label
End Class
