''' <summary>
''' Writes timestamped diagnostic lines to a file, but only when the program was started with a
''' /log: or /log. argument naming that file. OpenLog must run first. Until then, and after
''' CloseLog, the writing methods do nothing and the hex helpers return an empty string. All output
''' goes through WriteEntry, which serializes file access on logLock and swallows write errors.
''' </summary>
Friend Module DebugLog

   Private logLock As New Object
   Private logEnabled As Boolean = False
   Private logWriter As IO.StreamWriter = Nothing

   Friend Sub LogFormatted(ByVal format As String, ByVal arg1 As Object, ByVal arg2 As Object, ByVal arg3 As Object, ByVal arg4 As Object, ByVal arg5 As Object, ByVal arg6 As Object, ByVal arg7 As Object, ByVal arg8 As Object, ByVal arg9 As Object)
      If logEnabled = False Then
         Exit Sub
      End If

      ' Checked before formatting so nothing is built while logging is off. The fixed nine
      ' arguments let callers pass vbNullString for unused slots.
      WriteEntry(String.Format(format, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9))
   End Sub
   '-----------------------------
   Friend Sub WriteEntry(ByVal message As String)
      If logEnabled = False Then
         Exit Sub
      End If

      ' Empty messages are dropped, including empty items passed in by LogList.
      If message = String.Empty Then
         Exit Sub
      End If

      Dim line As String = String.Empty

      Dim stamp As Date = Now

      ' Prefix example: day 45 of the year at 09:05:03.007 on managed thread 1 gives
      ' "45:09:05:03:007-1| " before the message.
      line = stamp.DayOfYear.ToString() & _
            ":" & _
            stamp.Hour.ToString("00") & _
            ":" & _
            stamp.Minute.ToString("00")
      '------
      line = line & ":" & _
            stamp.Second.ToString("00") & _
            ":" & _
            stamp.Millisecond.ToString("000")
      '------
      line = line & "-" & Threading.Thread.CurrentThread.ManagedThreadId.ToString() & _
            "| "

      line = line & message

      SyncLock logLock
         ' Checked again under the lock because CloseLog may have closed the writer after the
         ' first check.
         If logEnabled = False Then
            Exit Sub
         End If

         Try
            logWriter.WriteLine(line)
         Catch

         End Try
      End SyncLock
   End Sub
   '-----------------------------
   Friend Sub LogException(ByVal ex As Exception)
      If logEnabled = False Then
         Exit Sub
      End If

      WriteEntry("------------------------->")
      WriteEntry(ex.Message)
      WriteEntry(ex.StackTrace.ToString())

      If ex.InnerException Is Nothing = False Then
         WriteEntry("+++++")
         WriteEntry(ex.InnerException.Message)
         WriteEntry(ex.InnerException.StackTrace)
      End If

   End Sub
   '-----------------------------
   Friend Sub OpenLog()
      Dim logPath As String = String.Empty

      Dim args As String() = Environment.GetCommandLineArgs()
      For Each arg As String In args
         ' The whole argument is lowercased, so the extracted path is lowercased too, and the
         ' first match wins; for example, "/Log:D:\Trace.txt" gives "d:\trace.txt".
         arg = arg.ToLower()

         If Left(arg, 5) = "/log:" Or Left(arg, 5) = "/log." Then
            logPath = arg.Remove(0, 5)
            Exit For
         End If
      Next

      '------
      If logPath = String.Empty Then
         Exit Sub
      End If

      SyncLock logLock
         Try
            ' Overwrites any existing file and writes UTF-16 text, and AutoFlush pushes each line
            ' to disk at once. If opening fails, logging stays off.
            logWriter = New IO.StreamWriter(logPath, False, System.Text.Encoding.Unicode)
            logWriter.AutoFlush = True

            logEnabled = True
         Catch
            logEnabled = False
            logWriter = Nothing
         End Try
      End SyncLock

   End Sub
   '-----------------------------
   Friend Sub CloseLog()
      If logEnabled = False Then
         Exit Sub
      End If

      SyncLock logLock
         ' Cleared inside the lock before closing, so a concurrent WriteEntry finds logging off
         ' rather than using the closed writer.
         logEnabled = False

         logWriter.Close()
      End SyncLock
   End Sub

   Friend Function DumpHex(ByVal data() As Byte) As String
      If logEnabled = False Then
         Return String.Empty
      End If

      Dim dump As String = "--------<Memory Dump Start>--------"

      ' Length is rounded up to whole rows of 16. For example, 20 bytes give 32 and two rows, and
      ' the second row holds 4 bytes followed by blank cells.
      Dim paddedLength As Integer = data.Length
      If paddedLength Mod 16 <> 0 Then
         paddedLength = ((paddedLength \ 16) + 1) * 16
      End If

      For row As Integer = 0 To (paddedLength \ 16) - 1
         Dim offset As Integer = row * 16

         Dim line = offset.ToString("0000") & "  "

         For col As Integer = 0 To 7
            If offset + col >= data.Length Then
               line = line & "   "
            Else
               line = line & data(offset + col).ToString("X2") & " "
            End If
         Next
         line = line & " "

         For col As Integer = 8 To 15
            If offset + col >= data.Length Then
               line = line & "   "
            Else
               line = line & data(offset + col).ToString("X2") & " "
            End If
         Next
         line = line & " "

         For col As Integer = 0 To 15
            Dim value As Byte = 0
            If offset + col < data.Length Then
               value = data(offset + col)
            End If

            ' Bytes 32 to 127 appear as characters, while other values and padding positions show
            ' a dot.
            If value > 31 And value < 128 Then
               line = line & ChrW(value)
            Else
               line = line & "."
            End If
         Next

         dump = dump & line & vbCrLf
      Next

      Return dump
   End Function

   Friend Function FormatHeaderBytes(ByVal header() As Byte) As String
      If logEnabled = False Then
         Return String.Empty
      End If

      Dim result As String = String.Empty

      ' Always 16 positions. For example, {&H01, &HFF} gives "01 FF" followed by fourteen "--",
      ' and an empty array gives only "--"; Trim drops the leading space.
      For i1 As Integer = 0 To 15
         result = result & " "

         If i1 <= UBound(header) Then
            result = result & header(i1).ToString("X2")
         Else
            result = result & "--"
         End If
      Next

      Return result.Trim()
   End Function

   Friend Sub LogList(ByVal items As List(Of String), ByVal title As String)
      ' Title markers and items are written as separate entries, so lines from other threads may
      ' fall between them.
      LogFormatted("[----------------<{0}>----------------]", title, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString)

      For i1 As Integer = 0 To items.Count - 1
         WriteEntry(items(i1))
      Next

      LogFormatted("[----------------</{0}>----------------]", title, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString)
   End Sub
   '-----------------------------

End Module
