''' <summary>
''' The program started as its users start it, in a process of its own.
''' </summary>
Public Class ProgramTests

   ''' <summary>
   ''' Start: splash, main window, devices listed; /log:FILE gets the log's lines; closing the
   ''' window ends the program with exit code 0.
   ''' </summary>
   <Fact>
   Public Sub Start_LogsTheDisks_AndClosingExitsWithCode0()
      Dim disks As New TestDisks()
      disks.AddDisk(0, TestDisks.Identify(8192, "Log Disk", "LOG-1"), New Byte(8192 * 512 - 1) {})
      Dim logPath As String = Path.Combine(disks.Folder, "run.log")

      Assert.Equal(0, ProgramProcess.RunAndClose(String.Empty, logPath))

      Dim log As String = ProgramProcess.LogText(logPath)
      Assert.Contains("[----------------<Disks>----------------]", log)
      Assert.Contains("Log Disk (\\.\PhysicalDrive0,4.0 MB)", log)
   End Sub

   ''' <summary>
   ''' The store is written at shutdown and read at the next start; /q starts without reading it,
   ''' so the value is gone from what that run saves.
   ''' </summary>
   <Fact>
   Public Sub Store_IsReadBackAtTheNextStart_ButNotWithQ()
      Dim disks As New TestDisks()
      disks.AddDisk(0, TestDisks.Identify(8, "Store Disk", "STORE-1"), New Byte(511) {})
      Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(disks.Folder, "data"))
      Dim logPath As String = Path.Combine(disks.Folder, "run.log")
      Dim storePath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Rentator.lib"
      Dim load As MethodInfo = GetType(PersistentCache).GetMethod("LoadStore", BindingFlags.Static Or BindingFlags.NonPublic)
      Gui.Run(Sub()
                 PersistentCache.Set("Answer", PersistentCache.CacheScope.UserDefined, 42)
                 PersistentCache.FlushStores()
              End Sub)

      Assert.Equal(0, ProgramProcess.RunAndClose(String.Empty, logPath))
      PersistentCache.Set("answer", PersistentCache.CacheScope.UserDefined, Nothing)
      load.Invoke(Nothing, New Object() {PersistentCache.CacheScope.UserDefined, storePath})
      Assert.Equal(42, PersistentCache.Get("answer", PersistentCache.CacheScope.UserDefined))

      Assert.Equal(0, ProgramProcess.RunAndClose("/q", logPath))
      load.Invoke(Nothing, New Object() {PersistentCache.CacheScope.UserDefined, storePath})
      Assert.Null(PersistentCache.Get("answer", PersistentCache.CacheScope.UserDefined))
   End Sub

   ''' <summary>
   ''' A save that cannot serialize a value leaves the saved file as it was; a file that holds a
   ''' type other than the store's own and plain values is not loaded.
   ''' </summary>
   <Fact>
   Public Sub Store_KeepsItsFileWhenASaveFails_AndLoadsOnlyItsOwnTypes()
      Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(New TestDisks().Folder, "data"))
      Dim storePath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Rentator.lib"
      Dim load As MethodInfo = GetType(PersistentCache).GetMethod("LoadStore", BindingFlags.Static Or BindingFlags.NonPublic)
      Dim scope As PersistentCache.CacheScope = PersistentCache.CacheScope.UserDefined
      Gui.Run(Sub()
                 PersistentCache.Set("answer", scope, 42)
                 PersistentCache.FlushStores()
                 PersistentCache.Set("value", scope, New Pen(Color.Black))
                 PersistentCache.FlushStores()
                 PersistentCache.Set("answer", scope, Nothing)
                 load.Invoke(Nothing, New Object() {scope, storePath})
                 Assert.Equal(42, PersistentCache.Get("answer", scope))

                 PersistentCache.Set("value", scope, New Version(1, 2))
                 PersistentCache.FlushStores()
                 PersistentCache.Set("answer", scope, Nothing)
                 PersistentCache.Set("value", scope, Nothing)
                 load.Invoke(Nothing, New Object() {scope, storePath})
                 Assert.Null(PersistentCache.Get("answer", scope))
              End Sub)
   End Sub

End Class
