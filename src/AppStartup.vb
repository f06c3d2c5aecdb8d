''' <summary>
''' Starts the program's services in a fixed order at launch and stops them at exit. The log opens
''' first so later steps can record their errors, and it closes last on shutdown for the same
''' reason. Each step has its own Try, so a failing service is logged and the remaining ones still
''' start or stop.
''' </summary>
Friend Module AppStartup

   Private isNewInstance As Boolean
   Private appMutex As Threading.Mutex

   '------

   Friend Sub InitializeServices()
      Try
         '------
         DebugLog.OpenLog()

      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try

      '------
      Try
         ' Created already owned; the constructor sets isNewInstance to whether this process
         ' created the named mutex, and holding it in a field keeps it alive.
         appMutex = New Threading.Mutex(True, "Rentator", isNewInstance)

      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try

      '-----
      Try
         SetupHelper.InitializeUnits()
      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try
      '-----
      Try
         PersistentCache.Initialize()
      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try
      '-----
      Try
         AppServices.InitializeRandom()
      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try
      '-----
      Try
         ComponentLoader.LoadDisks()
      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try
      '-----
      Try
         Bootstrap.StartClock()
      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try
      '-----
      ComponentLoader.LogDisks()
      '-----
   End Sub

   Friend Sub ShutdownServices()
      Try
         ComponentLoader.CloseDisks()
      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try
      '-----
      Try
         AppServices.CloseAll()
      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try
      '-----
      Try
         PersistentCache.FlushStores()
      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try
      '-----
      Try
         DebugLog.CloseLog()
      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try
      '-----
   End Sub

End Module
