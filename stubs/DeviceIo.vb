' STAND-IN for the Windows calls that reach a disk: CreateFile on \\.\PhysicalDriveN or \\.\X: for
' reading, and DeviceIoControl's ATA IDENTIFY DEVICE query. No device is reached: each device name
' maps to files in the folder named by the environment variable DISKBENCH_DEVICES.
' PhysicalDrive0.img is the disk's content, PhysicalDrive0.identify its 512-byte IDENTIFY block,
' C.img a volume. A name with no file is a device that is not there, and the call throws.
Friend Module DeviceIo

   Friend Function OpenDevice(ByVal devicePath As String) As IO.FileStream
      Dim name As String = devicePath.Substring(devicePath.LastIndexOf("\"c) + 1).TrimEnd(":"c)
      Dim folder As String = Environment.GetEnvironmentVariable("DISKBENCH_DEVICES")
      Return New IO.FileStream(IO.Path.Combine(folder, name & ".img"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
   End Function

   Friend Function IdentifyDevice(ByVal handle As IO.FileStream) As Byte()
      Dim block() As Byte = IO.File.ReadAllBytes(IO.Path.ChangeExtension(handle.Name, ".identify"))
      If block.Length <> 512 Then
         Throw New IO.IOException("The IDENTIFY block of " & handle.Name & " is not 512 bytes.")
      End If
      Return block
   End Function

End Module
