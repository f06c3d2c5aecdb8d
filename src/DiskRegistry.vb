Friend Module DiskRegistry

   Friend Disks As New List(Of DiskRecord)
   Private scanned As Boolean = False

   ''' <summary>
   ''' Scans \\.\PhysicalDrive0 to 15; a disk that is not there is skipped. Without force, a scan
   ''' already made is kept.
   ''' </summary>
   Friend Sub Scan(ByVal force As Boolean)
      If scanned And force = False Then
         Exit Sub
      End If

      For Each record As DiskRecord In Disks
         record.Dispose()
      Next

      Dim found As New List(Of DiskRecord)
      For index As Integer = 0 To 15
         Try
            found.Add(New DiskRecord(index))
         Catch
         End Try
      Next

      Disks = found
      scanned = True
   End Sub

End Module
