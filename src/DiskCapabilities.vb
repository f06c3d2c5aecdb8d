''' <summary>
''' The features a physical disk reports in its IDENTIFY DEVICE block.
''' </summary>
<Flags()> _
Friend Enum DiskCapabilities
   Lba48 = 1
   SMART = 2
   TRIM = 4
   HostProtectedArea = 8
   AcousticManagement = 16
   AdvancedPowerManagement = 32
   TCQ = 64
   NCQ = 128
   FreeFallControl = 256
   DeviceConfigurationOverlay = 512
   PowerOnInStandby = 1024
   TrustedComputing = 2048
End Enum
