''' <summary>
''' Groups helpers that take a ListView, its items or a named value; calling any of them has no
''' effect.
''' </summary>
Friend Module ListViewUtils

   Friend Sub LogValue(ByVal name As String, ByVal value As Object)
   End Sub

   Friend Sub LogListItem(ByVal item As ListViewItem, ByVal listView As ListView, ByVal text As String)
   End Sub

   Friend Sub ResetListView(ByVal listView As ListView)
   End Sub

End Module
