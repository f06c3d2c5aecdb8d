Friend Module StreamOpener

   ''' <summary>
   ''' Opens the item on a handle of its own.
   ''' </summary>
   Friend Function Open(ByVal item As AppServices.DiskItem) As AppServices.DiskItem
      item.Open()
      Return item
   End Function

End Module
