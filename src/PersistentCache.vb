Imports System.Runtime.Serialization.Formatters.Binary

Friend Module PersistentCache

   ''' <summary>
   ''' UserDefined is stored under the user's local application data folder and AllUserDefined under
   ''' the common application data folder, both with the same file name.
   ''' </summary>
   Friend Enum CacheScope
      UserDefined = 0
      AllUserDefined = 1
   End Enum

   Private isInitialized As Boolean
   Private cacheLock As New Object
   Private stores As New SortedDictionary(Of CacheScope, SortedList)
   ''' <summary>
   ''' Set by a /q or /quite argument. It only skips loading in Initialize, and saving does not
   ''' check it.
   ''' </summary>
   Private quietMode As Boolean = False
   '------
   Friend Sub [Set](ByVal key As String, ByVal scope As CacheScope, ByVal value As Object)
      If isInitialized = False Then
         DebugLog.WriteEntry("GlobalInteraction has not been inited yet !!")
         Exit Sub
      End If

      ' Keys are lowercased in both Set and Get, so lookups ignore case.
      key = key.ToLower()

      SyncLock cacheLock
         ' Overwrites any value already under the key; the store for each scope exists from
         ' Initialize on.
         stores(scope)(key) = value
      End SyncLock
   End Sub
   '-----------------------------
   Friend Function [Get](ByVal key As String, ByVal scope As CacheScope) As Object
      If isInitialized = False Then
         DebugLog.WriteEntry("GlobalInteraction has not been inited yet !!")
         Return Nothing
      End If

      key = key.ToLower()

      SyncLock cacheLock
         ' A missing key and a stored Nothing both return Nothing.
         If stores(scope).ContainsKey(key) = False Then
            Return Nothing
         End If
         Return stores(scope)(key)
      End SyncLock
   End Function
   '-----------------------------
   Private Sub Scramble(ByRef data() As Byte)
      ' XORs each byte with a mask that starts at &HAB and rises by one per byte, wrapping from
      ' 255 to 0. Applying it twice restores the data, so load and save share it.
      Dim mask As Byte = &HAB
      For i1 As Integer = LBound(data) To UBound(data)
         data(i1) = data(i1) Xor mask
         mask = (mask + 1) Mod 256
      Next
   End Sub
   '-----------------------------
   Private Sub LoadStore(ByVal scope As CacheScope, ByVal filePath As String)
      ' Any failure, such as a missing file or a type refused by StoreBinder, is swallowed and
      ' leaves the empty list that Initialize added for this scope.
      Try
         '---Open File
         Dim formatter As New BinaryFormatter With {.Binder = New StoreBinder}
         Dim fileStream As New IO.FileStream(filePath, IO.FileMode.Open)
         '------
         Dim memoryStream As New IO.MemoryStream

         Dim data() As Byte = New Byte(fileStream.Length - 1) {}
         fileStream.Read(data, 0, fileStream.Length)
         fileStream.Close()
         '------
         Scramble(data)
         memoryStream.Write(data, 0, data.Length)

         memoryStream.Seek(0, IO.SeekOrigin.Begin)
         ' Replaces the scope's store wholesale with the loaded list.
         stores(scope) = CType(formatter.Deserialize(memoryStream), SortedList)

         memoryStream.Close()
      Catch

      End Try
   End Sub
   '-----------------------------
   Friend Sub Initialize()
      ' Both stores must exist before loading and before Set or Get index them. Add throws on a
      ' repeated key, so this can run only once.
      stores.Add(CacheScope.AllUserDefined, New SortedList)
      stores.Add(CacheScope.UserDefined, New SortedList)

      Dim args() As String = Environment.GetCommandLineArgs()
      For Each arg As String In args
         arg = arg.ToLower()
         If arg = "/q" Or arg = "/quite" Then
            quietMode = True

            Exit For
         End If
      Next
      '------
      If quietMode = False Then
         LoadStore(CacheScope.UserDefined, System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Rentator.lib")
         LoadStore(CacheScope.AllUserDefined, System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Rentator.lib")
      End If

      ' Set only after loading, so Set and Get refuse calls until both stores are ready.
      isInitialized = True
   End Sub
   '-----------------------------
   Private Sub SaveStore(ByVal scope As CacheScope, ByVal filePath As String)
      Try
         '---Save File
         Dim formatter As New BinaryFormatter

         Dim memoryStream As New IO.MemoryStream

         formatter.Serialize(memoryStream, stores(scope))

         Dim data() As Byte = New Byte(memoryStream.Length - 1) {}
         memoryStream.Seek(0, IO.SeekOrigin.Begin)
         memoryStream.Read(data, 0, memoryStream.Length)
         '------
         Scramble(data)
         ' Opened only now: a failed serialization leaves the saved file as it was.
         Using fileStream As New IO.FileStream(filePath, IO.FileMode.Create)
            fileStream.Write(data, 0, data.Length)
         End Using

         memoryStream.Close()
      Catch ex As Exception
         ' Errors are logged and not rethrown, so SaveAllStores still tries the second scope.
         DebugLog.LogException(ex)
      End Try
   End Sub
   '-----------------------------
   Friend Sub SaveAllStores()
      ' Holding cacheLock keeps Set from changing a store while it is serialized.
      SyncLock cacheLock
         SaveStore(CacheScope.UserDefined, System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Rentator.lib")
         SaveStore(CacheScope.AllUserDefined, System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Rentator.lib")
      End SyncLock
   End Sub
   '-----------------------------
   Friend Sub FlushStores()
      ' Called by ShutdownServices while the log is still open.
      SaveAllStores()
   End Sub
   '-----------------------------
   ''' <summary>
   ''' Lets a store file name only the types of the store itself, the SortedList and its comparer.
   ''' Numbers, text, dates and their arrays are read without a type name; any other type stops the
   ''' load.
   ''' </summary>
   Private NotInheritable Class StoreBinder
      Inherits Runtime.Serialization.SerializationBinder

      Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
         For Each storeType As Type In New Type() {GetType(SortedList), GetType(Comparer), GetType(Globalization.CompareInfo)}
            ' Both the full type name and the full assembly name must match. The refusal exception
            ' is caught by LoadStore.
            If typeName = storeType.FullName And assemblyName = storeType.Assembly.FullName Then
               Return storeType
            End If
         Next
         Throw New Runtime.Serialization.SerializationException(typeName)
      End Function
   End Class
   '-----------------------------

End Module
