Friend Module ReportSettings

   Private appName As String = String.Empty
   Private level As Integer
   Private build As String = String.Empty
   Private email As String = Nothing
   Private lastError As Exception

   Friend Sub SetAppName(ByVal name As String)
      appName = name
   End Sub

   Friend Sub SetLevel(ByVal reportLevel As Integer)
      level = reportLevel
   End Sub

   Friend Sub SetBuild(ByVal buildNumber As String)
      build = buildNumber
   End Sub
   '-----------------------------
   ''' <summary>
   ''' Shows ErrorReportForm for an unhandled error, on the window's thread or on any other.
   ''' </summary>
   Friend Sub InstallHandlers()
      Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
      AddHandler Application.ThreadException, AddressOf OnThreadException
      AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
   End Sub

   Private Sub OnThreadException(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
      Report(e.Exception)
   End Sub

   Private Sub OnUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
      Report(CType(e.ExceptionObject, Exception))
   End Sub
   '-----------------------------
   ''' <summary>
   ''' Shows the dialog on the thread of the open windows; when it answers OK the report goes to
   ''' the debug log.
   ''' </summary>
   Friend Sub Report(ByVal ex As Exception)
      If Application.OpenForms.Count > 0 AndAlso Application.OpenForms(0).InvokeRequired Then
         Application.OpenForms(0).Invoke(New Action(Of Exception)(AddressOf Report), ex)
         Exit Sub
      End If

      lastError = ex
      email = Nothing
      If AppHost.Instance().ErrorReportWindow().ShowDialog() <> DialogResult.OK Then
         Exit Sub
      End If

      Dim entries As New List(Of String)
      entries.Add("Name: " & appName)
      entries.Add("Level: " & level.ToString())
      entries.Add("Build: " & build)
      entries.Add("Error: " & ex.Message)
      entries.Add("Stack trace: " & ex.StackTrace)
      entries.Add("Email: " & email)
      DebugLog.LogList(entries, "Error report")
   End Sub
   '-----------------------------
   Friend Function GetErrorMessage() As String
      Return lastError.Message
   End Function

   Friend Function GetAppName() As String
      Return appName
   End Function

   ''' <summary>
   ''' Level 2 and up offers sending the report.
   ''' </summary>
   Friend Function OffersSending() As Boolean
      Return level >= 2
   End Function

   ''' <summary>
   ''' Level 3 and up also asks for an email address.
   ''' </summary>
   Friend Function AsksEmail() As Boolean
      Return level >= 3
   End Function

   Friend Function GetSendText() As String
      Return "Send this report to help make " & appName & " better."
   End Function

   Friend Function GetEmailText() As String
      Return "Your email address, if you want an answer:"
   End Function

   Friend Sub SetEmail(ByVal address As String)
      email = address
   End Sub

End Module
