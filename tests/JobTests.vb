''' <summary>
''' Copy, print, home page and the error report, through the handlers the program has.
''' </summary>
Public Class JobTests

   <Fact>
   Public Sub Copy_PutsTheChartOnTheClipboard()
      Gui.Run(Sub()
                 Using form As New MainForm()
                    ' Clearing first makes sure that any image on the clipboard comes from this
                    ' click.
                    Clipboard.Clear()
                    Assert.False(Clipboard.ContainsImage())
                    form.Width600PixelsMenuItem.PerformClick()
                    Assert.True(Clipboard.ContainsImage())
                 End Using
              End Sub)
   End Sub

   ''' <summary>
   ''' The print page gets the chart at 80% of the page, offset by 10%; the margins are left blank.
   ''' </summary>
   <Fact>
   Public Sub PrintPage_DrawsTheChartInTheMiddleOfThePage()
      Gui.Run(Sub()
                 ' Target is cleared so the page does not depend on a device left by an earlier
                 ' test.
                 DiskBenchmark.Target = Nothing
                 Using form As New MainForm(), page As New Bitmap(1100, 850), surface As Graphics = Graphics.FromImage(page)
                    ' The chart takes 80% of the 1100x850 page from a 10% offset: x 110 to 990, y
                    ' 85 to 765.
                    Dim settings As New PageSettings() With {.Margins = New Margins(150, 150, 100, 100)}
                    Gui.Invoke(form, "PrintDocument_PrintPage", Nothing, _
                               New PrintPageEventArgs(surface, New Rectangle(150, 100, 800, 650), New Rectangle(0, 0, 1100, 850), settings))

                    ' (100, 80) lies above and to the left of that area, so it keeps the new
                    ' bitmap's transparent pixel.
                    Assert.Equal(0, page.GetPixel(100, 80).A)
                    ' (115, 90) is just inside the chart area, where its background is white.
                    Assert.Equal(Color.White.ToArgb(), page.GetPixel(115, 90).ToArgb())
                    Dim inked As Integer = 0
                    ' Row 425 is the middle of the area, 85 + 680 / 2, and is scanned across its
                    ' width at every second pixel.
                    For x As Integer = 110 To 989 Step 2
                       If page.GetPixel(x, 425).ToArgb() <> Color.White.ToArgb() Then inked += 1
                    Next
                    Assert.True(inked > 0)
                 End Using
              End Sub)
   End Sub

   <Fact>
   Public Sub Home_HandsTheAddressToTheSystemsOpener()
      Dim folder As String = New TestDisks().Folder
      Dim opened As String = Path.Combine(folder, "opened.txt")
      ' A script named xdg-open writes its arguments to opened.txt; putting its folder first on
      ' PATH makes OpenAddress run it on Unix.
      File.WriteAllText(Path.Combine(folder, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$@"" > '" & opened & "'" & vbLf)
      Process.Start("chmod", "+x " & Path.Combine(folder, "xdg-open")).WaitForExit()
      Dim searchPath As String = Environment.GetEnvironmentVariable("PATH")
      Environment.SetEnvironmentVariable("PATH", folder & ":" & searchPath)
      Try
         Gui.Run(Sub()
                    Using form As New MainForm()
                       form.BtnHome.PerformClick()
                    End Using
                 End Sub)
         ' The opener runs in its own process, so the file can appear after the click returns; the
         ' loop waits up to 10 seconds.
         Dim deadline As Date = Now.AddSeconds(10)
         Do Until File.Exists(opened) OrElse Now > deadline
            Thread.Sleep(100)
         Loop
         Assert.Equal(My.Resources.HomePage, File.ReadAllText(opened).Trim())
      Finally
         Environment.SetEnvironmentVariable("PATH", searchPath)
      End Try
   End Sub

   ''' <summary>
   ''' An unhandled error on the window's thread, then on another thread, shows the report dialog;
   ''' answered OK with an email, the report reaches the log.
   ''' </summary>
   <Fact>
   Public Sub UnhandledErrors_ShowTheReport_WhichReachesTheLogWithItsEmail()
      Gui.Run(Sub()
                 Using log As New TestLog(), form As New MainForm()
                    ' Showing the form puts it in OpenForms, which Report needs in order to pass
                    ' the worker's error to the window thread.
                    form.Show()
                    ' ShowDialog blocks the caller, so the dialog is answered from timer ticks
                    ' that run in its modal loop.
                    Using answering As Windows.Forms.Timer = Gui.Every(200, Sub() Answer(True, "user@example.com"))
                       Application.OnThreadException(New IOException("window thread failed"))

                       ' The private handler is called by reflection from a new thread, so Report
                       ' finds InvokeRequired true and invokes itself on the form.
                       Dim handler As MethodInfo = GetType(ReportSettings).GetMethod("OnUnhandledException", BindingFlags.Static Or BindingFlags.NonPublic)
                       Dim other As New Thread(Sub() handler.Invoke(Nothing, New Object() {Nothing, New UnhandledExceptionEventArgs(New IOException("worker failed"), True)}))
                       other.Start()
                       ' Invoke holds the worker until the window thread runs Report, so this
                       ' thread keeps pumping messages while it waits.
                       Do While other.IsAlive
                          Application.DoEvents()
                          Thread.Sleep(20)
                       Loop
                    End Using

                    Dim lines As String = log.Text()
                    Assert.Equal(2, Text.RegularExpressions.Regex.Matches(lines, "Email: user@example.com").Count)
                    Assert.Contains("Error: window thread failed", lines)
                    Assert.Contains("Error: worker failed", lines)
                    Assert.Contains("Name: " & StringTable.GetString(-1594166682), lines)
                    Assert.Contains("Level: 3", lines)
                    Assert.Contains("Build: " & AppInfo.BuildNumber(), lines)
                 End Using
              End Sub)
   End Sub

   ''' <summary>
   ''' Level 2 and up offers sending, 3 also asks the email; an email left empty or at its hint is
   ''' not kept; with sending unchecked nothing is reported.
   ''' </summary>
   <Fact>
   Public Sub ReportDialog_Levels_AndEmailsThatAreNotKept()
      Gui.Run(Sub()
                 Using log As New TestLog()
                    For Each level As Integer In New Integer() {1, 2, 3}
                       ReportSettings.SetLevel(level)
                       Dim shown As Boolean() = Nothing
                       Using answering As Windows.Forms.Timer = Gui.Every(200, Sub()
                                                                                Dim dialog As ErrorReportForm = AppHost.Instance().ErrorReportWindow()
                                                                                If dialog.Visible Then shown = New Boolean() {dialog.SendReportCheckBox.Visible, dialog.UserEmailTextBox.Visible}
                                                                                Answer(True, Nothing)
                                                                             End Sub)
                          ReportSettings.Report(New IOException("level " & level))
                       End Using
                       ' Level 1 shows neither box, level 2 shows the send box only, and level 3
                       ' shows both.
                       Assert.Equal(New Boolean() {level >= 2, level >= 3}, shown)
                    Next

                    ' The level is still 3 from the loop, so the email box is visible for these
                    ' runs.
                    For Each email As String In New String() {String.Empty, "Email address (Optional)"}
                       Using answering As Windows.Forms.Timer = Gui.Every(200, Sub() Answer(True, email))
                          ReportSettings.Report(New IOException("no email"))
                       End Using
                    Next
                    ' Send is unchecked here, so this report must not reach the log.
                    Using answering As Windows.Forms.Timer = Gui.Every(200, Sub() Answer(False, "user@example.com"))
                       ReportSettings.Report(New IOException("not sent"))
                    End Using

                    Dim lines As String = log.Text()
                    ' Five reports: three from the level runs and two from the email runs; the
                    ' unchecked run adds none.
                    Assert.Equal(5, Text.RegularExpressions.Regex.Matches(lines, "<Error report>").Count)
                    ' Each has an empty email: Report resets it before every dialog, the level
                    ' runs type none, and an empty or hint text is not kept.
                    Assert.Equal(5, Text.RegularExpressions.Regex.Matches(lines, "Email: *\r?\n").Count)
                    Assert.DoesNotContain("not sent", lines)
                 End Using
              End Sub)
   End Sub

   ''' <summary>
   ''' Answers the report dialog when it is shown: sets the send check box and, unless Nothing, the
   ''' email, then presses OK.
   ''' </summary>
   Private Shared Sub Answer(ByVal send As Boolean, ByVal email As String)
      Dim dialog As ErrorReportForm = AppHost.Instance().ErrorReportWindow()
      ' The timer also ticks before and between dialogs; returning while none is shown makes those
      ' ticks do nothing.
      If Not dialog.Visible Then Return
      dialog.SendReportCheckBox.Checked = send
      ' Nothing leaves the email box as it is.
      If email IsNot Nothing Then dialog.UserEmailTextBox.Text = email
      dialog.OkButton.PerformClick()
   End Sub

End Class
