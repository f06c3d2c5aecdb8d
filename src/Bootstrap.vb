Friend Module Bootstrap

   Private frequency As Long
   Private startStamp As Long

   Friend Sub StartClock()
      GetClockFrequency()
      startStamp = Stopwatch.GetTimestamp()
   End Sub
   '-----------------------------
   ''' <summary>
   ''' Reads the high-resolution counter's ticks per second.
   ''' </summary>
   Friend Function GetClockFrequency() As Long
      frequency = Stopwatch.Frequency
      Return frequency
   End Function
   '-----------------------------
   ''' <summary>
   ''' Milliseconds since StartClock, from the high-resolution counter.
   ''' </summary>
   Friend Function GetTicks() As Double
      Return (Stopwatch.GetTimestamp() - startStamp) * 1000.0 / frequency
   End Function

End Module
