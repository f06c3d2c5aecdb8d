''' <summary>
''' Program entry point. Error reporting is configured before anything else, the splash shows while
''' services start, the main window runs modally, and services shut down once it closes.
''' </summary>
Friend Module Startup

   <STAThread()> _
   Public Sub Main()
      Dim appTitle As String = StringTable.GetString(-1594166669)
      Application.EnableVisualStyles()

      ReportSettings.SetAppName(StringTable.GetString(-1594166682))
      ReportSettings.SetLevel(3)
      Dim buildNumber As Integer = AppInfo.BuildNumber()
      ReportSettings.SetBuild(buildNumber.ToString())
      ReportSettings.InstallHandlers()

      AppHost.Instance().SplashWindow().TopMost = True
      Dim startTime As Date = Now
      AppHost.Instance().SplashWindow().Show()

      AppStartup.InitializeServices()

      Dim currentTime As Date
      Dim elapsed As TimeSpan
      ' Pumps messages until two seconds after the splash appeared, counting the time spent in
      ' InitializeServices; the loop runs at least once.
      Do
         Application.DoEvents()
         Threading.Thread.Sleep(100)
         currentTime = Now
         elapsed = currentTime.Subtract(startTime)
      Loop Until elapsed.TotalSeconds >= 2

      AppHost.Instance().MainWindow().ShowDialog()
      AppStartup.ShutdownServices()
      Application.Exit()
   End Sub

End Module
