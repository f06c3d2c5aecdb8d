''' <summary>
''' Runs the program (DiskBenchmark.exe under Mono) as its users start it, with command-line
''' switches, and closes its main window as a window manager's close button does.
''' </summary>
Friend Module ProgramProcess

   Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As IntPtr) As IntPtr
   Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (ByVal display As IntPtr) As IntPtr
   Private Declare Function XQueryTree Lib "libX11.so.6" (ByVal display As IntPtr, ByVal window As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef count As Integer) As Integer
   Private Declare Function XFetchName Lib "libX11.so.6" (ByVal display As IntPtr, ByVal window As IntPtr, ByRef name As IntPtr) As Integer
   Private Declare Function XInternAtom Lib "libX11.so.6" (ByVal display As IntPtr, ByVal name As String, ByVal onlyIfExists As Boolean) As IntPtr
   Private Declare Function XSendEvent Lib "libX11.so.6" (ByVal display As IntPtr, ByVal window As IntPtr, ByVal propagate As Boolean, ByVal mask As IntPtr, ByVal xevent() As Long) As Integer
   Private Declare Function XFlush Lib "libX11.so.6" (ByVal display As IntPtr) As Integer
   Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal display As IntPtr) As Integer

   ''' <summary>
   ''' Starts the program with args, waits until its main window has loaded the devices, closes
   ''' it and returns the exit code.
   ''' </summary>
   Friend Function RunAndClose(ByVal args As String, ByVal logPath As String) As Integer
      Dim program As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DiskBenchmark.exe")
      Dim start As New ProcessStartInfo("mono", """" & program & """ /log:" & logPath & " " & args) With {.UseShellExecute = False}
      Using running As Process = Process.Start(start)
         Dim window As IntPtr = IntPtr.Zero
         Dim deadline As Date = Now.AddSeconds(30)
         ' The window appears after the splash's two seconds; the devices are listed on the
         ' first tick of TimerLoad, which the log shows as the second IDENTIFY dump.
         Do Until Now > deadline OrElse (window <> IntPtr.Zero AndAlso Dumps(logPath) >= 2)
            Threading.Thread.Sleep(200)
            window = FindWindow(My.Resources.StrTitle)
         Loop
         Threading.Thread.Sleep(500)
         SendClose(window)
         If Not running.WaitForExit(30000) Then
            running.Kill()
            running.WaitForExit()
         End If
         Return running.ExitCode
      End Using
   End Function

   Private Function Dumps(ByVal logPath As String) As Integer
      Return Text.RegularExpressions.Regex.Matches(LogText(logPath), "Memory Dump Start").Count
   End Function

   Friend Function LogText(ByVal logPath As String) As String
      If Not File.Exists(logPath) Then Return String.Empty
      Using reader As New StreamReader(New FileStream(logPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), System.Text.Encoding.Unicode)
         Return reader.ReadToEnd()
      End Using
   End Function

   ''' <summary>
   ''' The top-level window whose title starts with titleStart, or zero.
   ''' </summary>
   Private Function FindWindow(ByVal titleStart As String) As IntPtr
      Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
      Try
         Dim root, parent, children As IntPtr
         Dim count As Integer
         XQueryTree(display, XDefaultRootWindow(display), root, parent, children, count)
         For k As Integer = 0 To count - 1
            Dim window As IntPtr = Runtime.InteropServices.Marshal.ReadIntPtr(children, k * IntPtr.Size)
            Dim name As IntPtr
            If XFetchName(display, window, name) <> 0 AndAlso name <> IntPtr.Zero AndAlso _
               Runtime.InteropServices.Marshal.PtrToStringAnsi(name).StartsWith(titleStart) Then Return window
         Next
         Return IntPtr.Zero
      Finally
         XCloseDisplay(display)
      End Try
   End Function

   ''' <summary>
   ''' Sends WM_DELETE_WINDOW, the close request of a window manager.
   ''' </summary>
   Private Sub SendClose(ByVal window As IntPtr)
      Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
      ' XClientMessageEvent on 64 bits: type, serial, send_event, display, window, message_type,
      ' format, then data.l(0).
      Dim xevent(23) As Long
      xevent(0) = 33
      xevent(4) = window.ToInt64()
      xevent(5) = XInternAtom(display, "WM_PROTOCOLS", False).ToInt64()
      xevent(6) = 32
      xevent(7) = XInternAtom(display, "WM_DELETE_WINDOW", False).ToInt64()
      XSendEvent(display, window, False, IntPtr.Zero, xevent)
      XFlush(display)
      XCloseDisplay(display)
   End Sub

End Module
