' Lists a folder and its subfolders, then prints each file's metadata:
'   MONO_IOMAP=all mono example/bin/Debug/net48/Example.exe FOLDER
Module Program
    Sub Main(args As String())
        Dim list As STFileList = STFileList.GetList()
        ' FileCollectionChanged comes from a DispatcherTimer, so a Dispatcher frame runs until it fires.
        Dim frame As New DispatcherFrame()
        AddHandler list.FileCollectionChanged, Sub() frame.Continue = False
        list.AddFolder(args(0), True)
        If list.Count > 0 Then Dispatcher.PushFrame(frame)
        For Each item As STFile.STFile In list
            Dim meta As New STMeta(item)
            ' Loads now; a getter alone would start a load in the background and return at once.
            meta.LoadMetadata()
            Console.WriteLine(item.File)
            Console.WriteLine("  {0} | {1} {2} | {3} | {4} | {5} | {6} | {7}", meta.MediaType, meta.CreatedDate, meta.CreatedTime,
                              meta.Creator, meta.Title, meta.Group, meta.Category, meta.CollectionNumber)
        Next
    End Sub
End Module
