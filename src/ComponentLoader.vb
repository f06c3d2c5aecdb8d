Friend Module ComponentLoader

   ''' <summary>
   ''' Loads the physical disks once at start.
   ''' </summary>
   Friend Sub LoadDisks()
      DiskRegistry.Scan(False)
   End Sub
   '-----------------------------
   ''' <summary>
   ''' Writes the disks loaded to the debug log.
   ''' </summary>
   Friend Sub LogDisks()
      Dim names As New List(Of String)
      For Each record As DiskRecord In DiskRegistry.Disks
         names.Add(record.Title & "," & SetupHelper.FormatSize(record.Capacity) & ")")
      Next

      DebugLog.LogList(names, "Disks")
   End Sub
   '-----------------------------
   ''' <summary>
   ''' Closes the disks at shutdown.
   ''' </summary>
   Friend Sub CloseDisks()
      For Each record As DiskRecord In DiskRegistry.Disks
         record.Dispose()
      Next
   End Sub

End Module
