''' <summary>
''' A volume, \\.\X:. It has no IDENTIFY block: its flags are clear and its length is the volume's.
''' The constructor throws when the volume is not there.
''' </summary>
Friend NotInheritable Class DiskProbe
   Inherits AppServices.DiskItem

   Friend Sub New(ByVal driveLetter As String)
      DevicePath = "\\.\" & driveLetter & ":"
      Open()

      Length = Handle.Length
      Title = driveLetter & ": (" & DevicePath
   End Sub

End Class
