Friend Module AppInfo

   ''' <summary>
   ''' The build number of the program's assembly version.
   ''' </summary>
   Friend Function BuildNumber() As Integer
      Return Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build
   End Function

End Module
