Friend Module ComponentLoader

   ''' <summary>
   ''' Loads the physical disks once at start.
   ''' </summary>
   Friend Sub agk()
      DiskRegistry.aim(False)
   End Sub
   '-----------------------------
   ''' <summary>
   ''' Writes the disks loaded to the debug log.
   ''' </summary>
   Friend Sub agb()
      Dim names As New List(Of String)
      For Each record As DiskRecord In DiskRegistry.ail
         names.Add(record.rc & "," & SetupHelper.na(record.ym) & ")")
      Next

      DebugLog.LogList(names, "Disks")
   End Sub
   '-----------------------------
   ''' <summary>
   ''' Closes the disks at shutdown.
   ''' </summary>
   Friend Sub agl()
      For Each record As DiskRecord In DiskRegistry.ail
         record.Dispose()
      Next
   End Sub

End Module
