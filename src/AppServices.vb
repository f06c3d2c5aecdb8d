Friend Module AppServices

   Friend Random As Random
   Private openItems As New List(Of DiskItem)

   ''' <summary>
   ''' A device opened for reading: a physical disk (DiskRecord) or a volume (DiskProbe).
   ''' </summary>
   Friend Class DiskItem
      Friend Title As String = String.Empty
      Friend DevicePath As String = String.Empty
      Friend SerialNumber As String = String.Empty
      Friend Model As String = String.Empty
      Friend Length As Long
      Friend Heads As Integer
      Friend SectorCount As Long
      Friend Capabilities As DiskCapabilities
      Friend Handle As IO.FileStream = Nothing

      ''' <summary>
      ''' The size shown beside the title: the device's length in bytes.
      ''' </summary>
      Friend ReadOnly Property Capacity() As Long
         Get
            Return Length
         End Get
      End Property
      '-----------------------------
      Friend Sub Open()
         Handle = DeviceIo.OpenDevice(DevicePath)

         SyncLock openItems
            openItems.Add(Me)
         End SyncLock
      End Sub
      '-----------------------------
      Friend Function GetLength() As Long
         Return Length
      End Function
      '-----------------------------
      ''' <summary>
      ''' Reads count bytes at offset into buffer, or into a scratch buffer when it is Nothing. A
      ''' short read throws.
      ''' </summary>
      Friend Sub Read(ByVal offset As Long, ByVal count As Integer, ByVal buffer() As Byte)
         If buffer Is Nothing Then
            buffer = New Byte(count - 1) {}
         End If

         Handle.Seek(offset, IO.SeekOrigin.Begin)
         Dim done As Integer = Handle.Read(buffer, 0, count)
         If done <> count Then
            Throw New IO.IOException(String.Format("Read error on {0} at offset {1}: {2} of {3} bytes read.", DevicePath, offset, done, count))
         End If
      End Sub
      '-----------------------------
      Friend Function Clone() As DiskItem
         Dim copy As DiskItem = CType(MemberwiseClone(), DiskItem)
         copy.Handle = Nothing
         Return copy
      End Function
      '-----------------------------
      Friend Sub Dispose()
         If Handle Is Nothing = False Then
            Handle.Dispose()
            Handle = Nothing
         End If

         SyncLock openItems
            openItems.Remove(Me)
         End SyncLock
      End Sub
   End Class
   '-----------------------------
   Friend Sub InitializeRandom()
      Random = New Random()
   End Sub
   '-----------------------------
   ''' <summary>
   ''' Closes every device still open.
   ''' </summary>
   Friend Sub CloseAll()
      Dim items As List(Of DiskItem)
      SyncLock openItems
         items = New List(Of DiskItem)(openItems)
      End SyncLock

      For Each item As DiskItem In items
         item.Dispose()
      Next
   End Sub

End Module
