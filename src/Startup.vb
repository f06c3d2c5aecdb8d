Friend Module Startup

   <STAThread()> _
   Public Sub Main()
      Dim appTitle As String = StringTable.GetString(-1594166669)
      Application.EnableVisualStyles()

      ReportSettings.hm(StringTable.GetString(-1594166682))
      ReportSettings.ho(CStr(3))
      Dim buildNumber As Integer = AppInfo.aih()
      ReportSettings.hg(buildNumber.ToString())
      ReportSettings.ij()

      AppHost.agw().ahg().TopMost = True
      Dim startTime As Date = Now
      AppHost.agw().ahg().Show()

      AppStartup.InitializeServices()

      Dim currentTime As Date
      Dim elapsed As TimeSpan
      Do
         Application.DoEvents()
         Threading.Thread.Sleep(100)
         currentTime = Now
         elapsed = currentTime.Subtract(startTime)
      Loop Until elapsed.TotalSeconds >= 2

      AppHost.agw().ahf().ShowDialog()
      AppStartup.ShutdownServices()
      Application.Exit()
   End Sub

End Module
