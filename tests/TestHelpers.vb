<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs test bodies on one STA thread that keeps the program's windows, after the program's own
''' start as Startup.Main makes it (report settings and handlers, AppStartup.InitializeServices).
''' </summary>
Friend Module Gui
   Private ReadOnly work As New Concurrent.BlockingCollection(Of Action)
   Private worker As Thread

   Friend Sub Run(ByVal body As Action)
      SyncLock work
         If worker Is Nothing Then
            worker = New Thread(Sub()
                                   ReportSettings.SetAppName(StringTable.GetString(-1594166682))
                                   ReportSettings.SetLevel(3)
                                   ReportSettings.SetBuild(AppInfo.BuildNumber().ToString())
                                   ReportSettings.InstallHandlers()
                                   AppStartup.InitializeServices()
                                   For Each item As Action In work.GetConsumingEnumerable()
                                      item()
                                   Next
                                End Sub)
            worker.SetApartmentState(ApartmentState.STA)
            worker.IsBackground = True
            worker.Start()
         End If
      End SyncLock

      Dim failure As Exception = Nothing
      Dim done As New ManualResetEventSlim
      work.Add(Sub()
                  Try
                     body()
                  Catch ex As Exception
                     failure = ex
                  Finally
                     done.Set()
                  End Try
               End Sub)
      done.Wait()
      If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
   End Sub

   ''' <summary>
   ''' Calls answer on every tick of a timer on the window's thread, so a modal dialog can be
   ''' answered while it is shown. Dispose the timer when done.
   ''' </summary>
   Friend Function Every(ByVal milliseconds As Integer, ByVal answer As Action) As Windows.Forms.Timer
      Dim ticker As New Windows.Forms.Timer With {.Interval = milliseconds}
      AddHandler ticker.Tick, Sub() answer()
      ticker.Start()
      Return ticker
   End Function

   ''' <summary>
   ''' Closes the message boxes that are open (the program's "has stopped" message).
   ''' </summary>
   Friend Sub CloseMessageBoxes()
      For Each window As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
         If window.GetType().Name = "MessageBoxForm" Then window.Close()
      Next
   End Sub

   Friend Function Invoke(ByVal target As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
      Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
   End Function
End Module

''' <summary>
''' A stand-in device folder for one test; DISKBENCH_DEVICES points at it.
''' </summary>
Friend NotInheritable Class TestDisks
   Friend ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "diskbench-" & Guid.NewGuid().ToString("N"))

   Friend Sub New()
      Directory.CreateDirectory(Folder)
      Environment.SetEnvironmentVariable("DISKBENCH_DEVICES", Folder)
   End Sub

   ''' <summary>
   ''' An IDENTIFY block with the given LBA48 sector count, model and serial.
   ''' </summary>
   Friend Shared Function Identify(ByVal sectors As Long, ByVal model As String, ByVal serial As String) As Byte()
      Dim block(511) As Byte
      SetWord(block, 83, 1 << 10)
      For k As Integer = 0 To 3
         SetWord(block, 100 + k, CInt((sectors >> (16 * k)) And &HFFFF))
      Next
      SetText(block, 27, 46, model)
      SetText(block, 10, 19, serial)
      Return block
   End Function

   Friend Shared Sub SetWord(ByVal block() As Byte, ByVal index As Integer, ByVal value As Integer)
      block(2 * index) = CByte(value And &HFF)
      block(2 * index + 1) = CByte((value >> 8) And &HFF)
   End Sub

   ''' <summary>
   ''' ATA text in words first to last: two characters a word, the first in the high byte, padded
   ''' with blanks.
   ''' </summary>
   Friend Shared Sub SetText(ByVal block() As Byte, ByVal first As Integer, ByVal last As Integer, ByVal text As String)
      text = text.PadRight(2 * (last - first + 1))
      For k As Integer = 0 To text.Length - 1
         block(2 * first + (k Xor 1)) = CByte(AscW(text(k)))
      Next
   End Sub

   Friend Sub AddDisk(ByVal index As Integer, ByVal identifyBlock() As Byte, ByVal content() As Byte)
      File.WriteAllBytes(Path.Combine(Folder, "PhysicalDrive" & index & ".identify"), identifyBlock)
      File.WriteAllBytes(Path.Combine(Folder, "PhysicalDrive" & index & ".img"), content)
   End Sub

   ''' <summary>
   ''' A sparse volume image of the given length.
   ''' </summary>
   Friend Sub AddVolume(ByVal letter As String, ByVal length As Long)
      Using image As New FileStream(Path.Combine(Folder, letter & ".img"), FileMode.Create)
         image.SetLength(length)
      End Using
   End Sub

   Friend Shared Function RandomBytes(ByVal count As Integer) As Byte()
      Dim data(count - 1) As Byte
      Call New Random(7).NextBytes(data)
      Return data
   End Function
End Class

''' <summary>
''' The debug log opened on a file, as DebugLog.OpenLog does for /log:FILE (the test host's command
''' line cannot carry the switch).
''' </summary>
Friend NotInheritable Class TestLog
   Implements IDisposable
   Friend ReadOnly FilePath As String = Path.GetTempFileName()

   Friend Sub New()
      Dim logType As Type = GetType(DebugLog)
      Dim writer As New StreamWriter(FilePath, False, System.Text.Encoding.Unicode) With {.AutoFlush = True}
      logType.GetField("logWriter", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, writer)
      logType.GetField("logEnabled", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, True)
   End Sub

   Friend Function Text() As String
      Return ProgramProcess.LogText(FilePath)
   End Function

   Public Sub Dispose() Implements IDisposable.Dispose
      DebugLog.CloseLog()
   End Sub
End Class
