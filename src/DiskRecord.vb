''' <summary>
''' A physical disk, \\.\PhysicalDriveN, described by its ATA IDENTIFY DEVICE block.
''' </summary>
Friend NotInheritable Class DiskRecord
   Inherits AppServices.DiskItem

   Private block() As Byte

   Friend Sub New(ByVal index As Integer)
      DevicePath = "\\.\PhysicalDrive" & index.ToString()
      Open()

      Try
         block = DeviceIo.IdentifyDevice(Handle)
      Catch
         Dispose()
         Throw
      End Try
      DebugLog.WriteEntry(DevicePath & " " & DebugLog.FormatHeaderBytes(block))
      DebugLog.WriteEntry(DebugLog.DumpHex(block))

      SerialNumber = ReadText(10, 19)
      Model = ReadText(27, 46)
      Heads = Word(3)

      '(word, bit) of each flag, in the order of DiskCapabilities
      Dim bits(,) As Integer = {{83, 10}, {82, 0}, {169, 0}, {82, 10}, {83, 9}, {83, 3}, _
                                {83, 1}, {76, 8}, {119, 5}, {83, 11}, {83, 5}, {48, 0}}
      For k As Integer = 0 To bits.GetUpperBound(0)
         If (Word(bits(k, 0)) And (1 << bits(k, 1))) <> 0 Then
            Capabilities = Capabilities Or CType(1 << k, DiskCapabilities)
         End If
      Next

      If (Capabilities And DiskCapabilities.Lba48) <> 0 Then
         SectorCount = Word(100) Or (Word(101) << 16) Or (Word(102) << 32) Or (Word(103) << 48)
      Else
         SectorCount = Word(60) Or (Word(61) << 16)
      End If

      Length = SectorCount * 512
      Title = Model & " (" & DevicePath
   End Sub
   '-----------------------------
   ''' <summary>
   ''' The 16-bit little-endian word at index.
   ''' </summary>
   Private Function Word(ByVal index As Integer) As Long
      Return block(2 * index) Or (CLng(block(2 * index + 1)) << 8)
   End Function
   '-----------------------------
   ''' <summary>
   ''' ASCII text of words first to last, two characters a word, high byte first.
   ''' </summary>
   Private Function ReadText(ByVal first As Integer, ByVal last As Integer) As String
      Dim text As New System.Text.StringBuilder
      For index As Integer = first To last
         text.Append(ChrW(block(2 * index + 1)))
         text.Append(ChrW(block(2 * index)))
      Next
      Return text.ToString().TrimEnd()
   End Function

End Class
