Friend Module SetupHelper

   Private sizeUnits() As String

   Friend Sub InitializeUnits()
      sizeUnits = New String() {"bytes", "KB", "MB", "GB", "TB", "PB"}
   End Sub
   '-----------------------------
   ''' <summary>
   ''' Keeps the windows alive while a caller waits.
   ''' </summary>
   Friend Sub DoEvents()
      Application.DoEvents()
   End Sub
   '-----------------------------
   ''' <summary>
   ''' A size as text, in steps of 1024: 1536 gives "1.5 KB".
   ''' </summary>
   Friend Function FormatSize(ByVal bytes As Long) As String
      Dim size As Double = bytes
      Dim unit As Integer = 0
      While size >= 1024 And unit < sizeUnits.Length - 1
         size /= 1024
         unit += 1
      End While

      Return size.ToString("0.0") & " " & sizeUnits(unit)
   End Function
   '-----------------------------
   ''' <summary>
   ''' Opens address with the system's opener (xdg-open on Unix, where Mono's shell does not
   ''' open addresses); a failure is shown to the owner.
   ''' </summary>
   Friend Sub OpenAddress(ByVal owner As IWin32Window, ByVal address As String)
      Try
         If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start("xdg-open", address)
         Else
            Process.Start(address)
         End If
      Catch ex As Exception
         MessageBox.Show(owner, ex.Message, address, MessageBoxButtons.OK, MessageBoxIcon.Error)
      End Try
   End Sub

End Module
