Friend Module AppState

   ''' <summary>
   ''' Shows text in the status window while work goes on.
   ''' </summary>
   Friend Sub ShowStatus(ByVal text As String, ByVal topMost As Boolean, ByVal useWaitCursor As Boolean)
      Dim window As SplashForm = AppHost.Instance().SplashWindow()
      window.StatusLabel.Text = text
      window.TopMost = topMost
      Application.UseWaitCursor = useWaitCursor
      window.Show()
      window.Refresh()
   End Sub
   '-----------------------------
   ''' <summary>
   ''' Takes the status window away; does nothing when none is shown.
   ''' </summary>
   Friend Sub HideStatus()
      AppHost.Instance().SplashWindow().Hide()
      Application.UseWaitCursor = False
   End Sub

End Module
