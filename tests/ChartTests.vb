''' <summary>
''' The chart's info panel, as DrawChart draws it for a device and a histogram that the test sets.
''' </summary>
Public Class ChartTests

   ''' <summary>
   ''' A supported feature is drawn black even when the one above it in its column is not: with
   ''' TCQ alone, the bottom row of features holds black text.
   ''' </summary>
   <Fact>
   Public Sub InfoPanel_DrawsASupportedFeatureBlack_UnderAnUnsupportedOne()
      Using chart As Bitmap = Render(DiskCapabilities.TCQ, New Double() {})
         ' At 950x760 the bottom row of features lies between y 714 and 747, x 357 and 897.
         Dim dark As Integer = 0
         For y As Integer = 714 To 747
            For x As Integer = 357 To 897
               If chart.GetPixel(x, y).R < 90 Then dark += 1
            Next
         Next
         Assert.True(dark > 0)
      End Using
   End Sub

   ''' <summary>
   ''' The access rate comes from the fractional histogram: bins of 0.4 with two full ones at 10 and
   ''' 11 ms have the same mean, 10.5 ms, as the two full bins alone, so the info panel reads the
   ''' same.
   ''' </summary>
   <Fact>
   Public Sub InfoPanel_ShowsTheAccessRateOfAFractionalHistogram()
      Dim fractional(19), whole(19) As Double
      For k As Integer = 0 To 19
         fractional(k) = 0.4
      Next
      fractional(9) = 1 : fractional(10) = 1
      whole(9) = 1 : whole(10) = 1
      Using drawn As Bitmap = Render(0, fractional), expected As Bitmap = Render(0, whole)
         Assert.Equal(Panel(expected), Panel(drawn))
      End Using
   End Sub

   ''' <summary>
   ''' Draws the chart at 950x760 for a 200 MB device with the given flags, a throughput of 100 and
   ''' histogram values for the keys 1, 2, 3… ms.
   ''' </summary>
   Private Shared Function Render(ByVal flags As DiskCapabilities, ByVal values() As Double) As Bitmap
      DiskBenchmark.Target = New AppServices.DiskItem With {.DevicePath = "\\.\PhysicalDrive0", .Length = 409600, .Capabilities = flags}
      DiskBenchmark.Reset()
      For k As Integer = 0 To values.Length - 1
         DiskBenchmark.Histogram.Add(k + 1, values(k))
      Next
      DiskBenchmark.Throughput = 100
      Dim args() As Object = {Nothing, 760.0F, 950.0F}
      Gui.Run(Sub()
                 Using form As New MainForm()
                    Gui.Invoke(form, "DrawChart", args)
                 End Using
              End Sub)
      DiskBenchmark.Target = Nothing
      Return args(0)
   End Function

   ''' <summary>
   ''' The bottom right of the chart, where the info panel is, as PNG bytes.
   ''' </summary>
   Private Shared Function Panel(ByVal chart As Bitmap) As Byte()
      Using part As Bitmap = chart.Clone(New Rectangle(340, 540, 610, 220), chart.PixelFormat), stream As New MemoryStream()
         part.Save(stream, Imaging.ImageFormat.Png)
         Return stream.ToArray()
      End Using
   End Function

End Class
