Friend Module OffsetConverter

   ''' <summary>
   ''' A random offset below length, from the shared AppServices.Random; safe to call from many
   ''' threads at once.
   ''' </summary>
   Friend Function RandomOffset(ByVal length As Long) As Long
      Dim sample As Double
      SyncLock AppServices.Random
         sample = AppServices.Random.NextDouble()
      End SyncLock

      Return CLng(Math.Floor(sample * length))
   End Function

End Module
