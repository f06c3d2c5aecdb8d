''' <summary>
''' On load, puts the resource caption in both the title bar and the status label.
''' </summary>
Friend NotInheritable Class SplashForm

   Private Sub SplashForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
      Me.Text = My.Resources.Caption
      Me.StatusLabel.Text = My.Resources.Caption
   End Sub

End Class
