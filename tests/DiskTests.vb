''' <summary>
''' The main job: pick a device from the Start drop-down, run the benchmark, stop it.
''' </summary>
Public Class DiskTests

   <Fact>
   Public Sub LoadDevices_ListsTheDisks_ThenTheVolumesHeader_ThenEachVolume()
      Dim disks As New TestDisks()
      disks.AddDisk(0, TestDisks.Identify(8192, "List Disk", "LIST-1"), New Byte(511) {})
      disks.AddVolume("C", 1024 * 1024)
      disks.AddVolume("E", 3 * 1024 * 1024)
      Gui.Run(Sub()
                 Using form As New MainForm()
                    Gui.Invoke(form, "LoadDevices")

                    Dim texts As New List(Of String)
                    For Each item As ToolStripItem In form.BtnStart.DropDownItems
                       texts.Add(item.Text)
                    Next
                    Assert.Equal(New String() {"List Disk (\\.\PhysicalDrive0,4.0 MB)", My.Resources.FreeFallDevice, _
                                               "C: (\\.\C:,1.0 MB)", "E: (\\.\E:,3.0 MB)"}, texts)
                 End Using
              End Sub)
   End Sub

   ''' <summary>
   ''' A whole run on a small disk, started from its drop-down entry: 20 histogram bins, speeds
   ''' across the disk, a throughput, the benchmark's lines in the log, and the image unchanged.
   ''' </summary>
   <Fact>
   Public Sub Run_FromTheDropDown_MeasuresAllThreePhases_AndOnlyReads()
      Dim disks As New TestDisks()
      Dim content() As Byte = TestDisks.RandomBytes(8192 * 512)
      disks.AddDisk(0, TestDisks.Identify(8192, "Run Disk", "RUN-1"), content)
      Gui.Run(Sub()
                 Using form As New MainForm(), log As New TestLog()
                    Gui.Invoke(form, "LoadDevices")
                    Using closer As Windows.Forms.Timer = Gui.Every(200, AddressOf Gui.CloseMessageBoxes)
                       Gui.Invoke(form, "BtnStart_Click", form.BtnStart.DropDownItems(0), EventArgs.Empty)
                    End Using

                    Assert.Equal(20, DiskBenchmark.Histogram.Count)
                    Assert.InRange(DiskBenchmark.ReadSpeedsByOffset.Count, 900, 1000)
                    Assert.True(DiskBenchmark.Throughput > 0)
                    Assert.True(form.BtnStart.Enabled And form.BtnPrint.Enabled And Not form.BtnStop.Enabled)
                    Dim lines As String = log.Text()
                    Assert.Contains(StringTable.GetString(-1594171212), lines)
                    Assert.Equal(20, Text.RegularExpressions.Regex.Matches(lines, StringTable.GetString(-1594171238)).Count)
                 End Using
              End Sub)
      Assert.Equal(content, File.ReadAllBytes(Path.Combine(disks.Folder, "PhysicalDrive0.img")))
   End Sub

   ''' <summary>
   ''' Stop ends a run in progress on a large volume; the buttons return to their idle state.
   ''' </summary>
   <Fact>
   Public Sub Stop_EndsARunInProgress()
      Dim disks As New TestDisks()
      disks.AddVolume("D", 1024L * 1024 * 1024 * 1024)
      Gui.Run(Sub()
                 Using form As New MainForm()
                    Gui.Invoke(form, "LoadDevices")
                    Dim started As Date = Now
                    Using stopper As Windows.Forms.Timer = Gui.Every(1500, Sub() form.BtnStop.PerformClick()), _
                          closer As Windows.Forms.Timer = Gui.Every(200, AddressOf Gui.CloseMessageBoxes)
                       Gui.Invoke(form, "BtnStart_Click", form.BtnStart.DropDownItems(1), EventArgs.Empty)
                    End Using

                    Assert.True(Now.Subtract(started).TotalSeconds < 20)
                    Assert.True(DiskBenchmark.ReadSpeedsByOffset.Count < 900)
                    Assert.True(form.BtnStart.Enabled And Not form.BtnStop.Enabled)
                 End Using
              End Sub)
   End Sub

   ''' <summary>
   ''' A disk whose image is shorter than its IDENTIFY block says fails a read, and the error
   ''' leaves the benchmark rather than vanishing.
   ''' </summary>
   <Fact>
   Public Sub Run_OnAnImageShorterThanItsIdentify_ThrowsTheReadError()
      Dim disks As New TestDisks()
      disks.AddDisk(0, TestDisks.Identify(8192, "Short Disk", "SHORT-1"), New Byte(4095) {})
      DiskRegistry.Scan(True)
      DiskBenchmark.Target = DiskRegistry.Disks(0)
      DiskBenchmark.Reset()

      Assert.Throws(Of IOException)(AddressOf DiskBenchmark.Run)
   End Sub

End Class
