' STAND-IN for the program's hidden string table. The program keeps its own texts behind numeric
' ids; they are not decoded here. Each id is answered with the id's own text.
Friend Module StringTable

   Friend Function GetString(ByVal id As Integer) As String
      Return id.ToString()
   End Function

End Module
