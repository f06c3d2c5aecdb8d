''' <summary>
''' The program's forms: the default instances of My.Forms.
''' </summary>
Friend NotInheritable Class AppHost

   ''' <summary>
   ''' The one object Instance returns; each window method hands back the My.Forms default instance,
   ''' so every caller gets the same form.
   ''' </summary>
   Private Shared host As New AppHost

   Friend Shared Function Instance() As AppHost
      Return host
   End Function

   Friend Function ErrorReportWindow() As ErrorReportForm
      Return My.Forms.ErrorReportForm
   End Function

   Friend Function MainWindow() As MainForm
      Return My.Forms.MainForm
   End Function

   Friend Function SplashWindow() As SplashForm
      Return My.Forms.SplashForm
   End Function

End Class
