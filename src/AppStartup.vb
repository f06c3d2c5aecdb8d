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
         appMutex = New Threading.Mutex(True, "Rentator", isNewInstance)

      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try

      '-----
      Try
         SetupHelper.ne()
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
         AppServices.qz()
      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try
      '-----
      Try
         ComponentLoader.agk()
      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try
      '-----
      Try
         Bootstrap.zi()
      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try
      '-----
      ComponentLoader.agb()
      '-----
   End Sub

   Friend Sub ShutdownServices()
      Try
         ComponentLoader.agl()
      Catch ex As Exception
         DebugLog.LogException(ex)
      End Try
      '-----
      Try
         AppServices.ra()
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
