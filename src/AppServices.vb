Friend Module AppServices

   Friend Random As Random
   Private openItems As New List(Of DiskItem)

   ''' <summary>
   ''' A device opened for reading: a physical disk (DiskRecord) or a volume (DiskProbe).
   ''' </summary>
   Friend Class DiskItem
      Friend rc As String = String.Empty
      Friend ym As Long
      Friend [to] As String = String.Empty
      Friend tp As String = String.Empty
      Friend yv As String = String.Empty
      Friend tw As Long
      Friend tg As Integer
      Friend th As Long
      Friend tm As DiskCapabilities
      Friend tt As IO.FileStream = Nothing

      Friend Sub Open()
         tt = DeviceIo.OpenDevice([to])

         SyncLock openItems
            openItems.Add(Me)
         End SyncLock
      End Sub
      '-----------------------------
      Friend Function GetLength() As Long
         Return tw
      End Function
      '-----------------------------
      ''' <summary>
      ''' Reads count bytes at offset into buffer, or into a scratch buffer when it is Nothing. The
      ''' device is never changed; a short read throws.
      ''' </summary>
      Friend Sub Write(ByVal offset As Long, ByVal count As Integer, ByVal buffer() As Byte)
         If buffer Is Nothing Then
            buffer = New Byte(count - 1) {}
         End If

         tt.Seek(offset, IO.SeekOrigin.Begin)
         Dim done As Integer = tt.Read(buffer, 0, count)
         If done <> count Then
            Throw New IO.IOException(String.Format("Read error on {0} at offset {1}: {2} of {3} bytes read.", [to], offset, done, count))
         End If
      End Sub
      '-----------------------------
      Friend Function Clone() As DiskItem
         Dim copy As DiskItem = CType(MemberwiseClone(), DiskItem)
         copy.tt = Nothing
         Return copy
      End Function
      '-----------------------------
      Friend Sub Dispose()
         If tt Is Nothing = False Then
            tt.Dispose()
            tt = Nothing
         End If

         SyncLock openItems
            openItems.Remove(Me)
         End SyncLock
      End Sub
   End Class
   '-----------------------------
   Friend Sub qz()
      Random = New Random()
   End Sub
   '-----------------------------
   ''' <summary>
   ''' Closes every device still open.
   ''' </summary>
   Friend Sub ra()
      Dim items As List(Of DiskItem)
      SyncLock openItems
         items = New List(Of DiskItem)(openItems)
      End SyncLock

      For Each item As DiskItem In items
         item.Dispose()
      Next
   End Sub

End Module
