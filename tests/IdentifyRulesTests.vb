''' <summary>
''' The IDENTIFY DEVICE rules that the info panel rests on, read through DiskRegistry's scan.
''' </summary>
Public Class IdentifyRulesTests

   ''' <summary>
   ''' Scan(True) forces a rescan; otherwise DiskRegistry keeps an earlier scan's disks and would
   ''' not read this block.
   ''' </summary>
   Private Shared Function Scan(ByVal block() As Byte) As DiskRecord
      Dim disks As New TestDisks()
      disks.AddDisk(0, block, New Byte(511) {})
      DiskRegistry.Scan(True)
      Return DiskRegistry.Disks(0)
   End Function

   <Fact>
   Public Sub Sectors_ComeFromWords100To103_WithLba48_ElseFromWords60And61()
      Dim block() As Byte = TestDisks.Identify(&H123456789L, "M", "S")
      ' Words 60 and 61 get another count, 0xFFF << 16 | 0xFFFF = 0xFFFFFFF, so the assertions
      ' show which pair was read.
      TestDisks.SetWord(block, 60, &HFFFF)
      TestDisks.SetWord(block, 61, &HFFF)
      Dim record As DiskRecord = Scan(block)
      Assert.Equal(&H123456789L, record.SectorCount)
      Assert.Equal(&H123456789L * 512, record.GetLength())

      ' Zeroing word 83 clears bit 10, so Lba48 drops and SectorCount falls back to 0xFFFFFFF;
      ' expecting Capabilities 0 also means Identify sets no flag outside word 83.
      TestDisks.SetWord(block, 83, 0)
      record = Scan(block)
      Assert.Equal(&HFFFFFFFL, record.SectorCount)
      Assert.Equal(CType(0, DiskCapabilities), record.Capabilities)
   End Sub

   <Fact>
   Public Sub Text_IsReadHighByteFirst_WithTrailingBlanksTrimmed()
      ' Text sits high byte first in each word; the model and serial read back as written, with
      ' trailing blanks trimmed.
      Dim block() As Byte = TestDisks.Identify(8, "WDC WD10EZEX", "WD-1234567")
      TestDisks.SetWord(block, 3, 15)
      Dim record As DiskRecord = Scan(block)
      Assert.Equal("WDC WD10EZEX", record.Model)
      Assert.Equal("WD-1234567", record.SerialNumber)
      Assert.Equal(15, record.Heads)
   End Sub

   <Fact>
   Public Sub EachFlag_ComesFromItsOwnWordAndBit()
      Dim flags(,) As Object = {{DiskCapabilities.SMART, 82, 0}, {DiskCapabilities.TRIM, 169, 0}, _
                                {DiskCapabilities.HostProtectedArea, 82, 10}, {DiskCapabilities.AcousticManagement, 83, 9}, _
                                {DiskCapabilities.AdvancedPowerManagement, 83, 3}, {DiskCapabilities.TCQ, 83, 1}, _
                                {DiskCapabilities.NCQ, 76, 8}, {DiskCapabilities.FreeFallControl, 119, 5}, _
                                {DiskCapabilities.DeviceConfigurationOverlay, 83, 11}, {DiskCapabilities.PowerOnInStandby, 83, 5}, _
                                {DiskCapabilities.TrustedComputing, 48, 0}}
      For k As Integer = 0 To flags.GetUpperBound(0)
         Dim block() As Byte = TestDisks.Identify(8, "M", "S")
         Dim word As Integer = flags(k, 1)
         ' The bit is ORed into the word as Identify left it, so bit 10 of word 83 stays set and
         ' each expected value is Lba48 plus the one flag.
         TestDisks.SetWord(block, word, (block(2 * word) Or (CInt(block(2 * word + 1)) << 8)) Or (1 << flags(k, 2)))
         Assert.Equal(DiskCapabilities.Lba48 Or CType(flags(k, 0), DiskCapabilities), Scan(block).Capabilities)
      Next
   End Sub

End Class
