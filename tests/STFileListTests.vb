' STFileList is one shared list, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class STFileListTests

    ''' <summary>
    ''' Each path goes through AddFile with all its checks, on the shared list that GetList hands
    ''' back, so the result is whatever GetList left plus the accepted paths.
    ''' </summary>
    Private Shared Function ListOf(ParamArray files As String()) As STFileList
        Dim list = STFileList.GetList()
        For Each file In files
            list.AddFile(file)
        Next
        Return list
    End Function

    ''' <summary>
    ''' The paths are kept in list order, so an equality assertion checks order as well as content.
    ''' </summary>
    Private Shared Function Paths(list As STFileList) As String()
        Return list.Select(Function(item) item.File).ToArray()
    End Function

    ' Runs this thread's Dispatcher for the given time.
    Private Shared Sub RunDispatcher(milliseconds As Integer)
        ' The timer belongs to this thread's Dispatcher, and PushFrame keeps pumping until the
        ' tick clears Continue. Stopping the timer first keeps a second tick from reaching a frame
        ' that has already ended.
        Dim frame As New DispatcherFrame()
        Dim timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(milliseconds)}
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   frame.Continue = False
                               End Sub
        timer.Start()
        Dispatcher.PushFrame(frame)
    End Sub

    ' Sends work to this thread's Dispatcher and waits, as WPF's DispatcherSynchronizationContext
    ' does; Mono leaves that one and Dispatcher.Invoke unimplemented.
    Private Class DispatcherContext
        Inherits SynchronizationContext
        ''' <summary>
        ''' This captures the Dispatcher of the thread that constructs the context, which is the
        ''' test thread that later pumps it.
        ''' </summary>
        Private ReadOnly m_Dispatcher As Dispatcher = Dispatcher.CurrentDispatcher

        ''' <summary>
        ''' The caller stays blocked until the Dispatcher has run the callback, so a worker that
        ''' raises an event through Send waits until the test thread pumps.
        ''' </summary>
        Public Overrides Sub Send(d As SendOrPostCallback, state As Object)
            Using done As New ManualResetEventSlim()
                m_Dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(
                    Sub()
                        d(state)
                        done.Set()
                    End Sub))
                done.Wait()
            End Using
        End Sub
    End Class

    <Fact>
    Sub AddFile_KeepsOrderAndIndex_RefusesTheSamePathAndUnsupportedTypes()
        ' "/D/A.TXT" is refused as the path already held, so the match ignores case. The second
        ' file has index 1, its position when it was added.
        Dim list = ListOf("/d/a.txt", "/d/b.mp3", "/D/A.TXT")
        Assert.Equal({"/d/a.txt", "/d/b.mp3"}, Paths(list))
        Assert.Equal(1, list(1).Index)

        list = STFileList.GetList()
        ' The types are upper case because they are compared with the upper-cased FileExtension.
        list.SupportedFileTypes = {"TXT"}
        list.AddFile("/d/c.txt")
        list.AddFile("/d/d.mp3")
        Assert.Equal({"/d/c.txt"}, Paths(list))
    End Sub

    <Fact>
    Sub GetList_AgainTakesTheFormerFilesAgain()
        ' The first call leaves a and b on the shared list. Getting it again must drop them and
        ' forget them, or the second AddFile calls would be refused.
        ListOf("a", "b")
        Assert.Equal({"a", "b"}, Paths(ListOf("a", "b")))
    End Sub

    <Fact>
    Sub AddFolder_TakesSubfoldersOnlyWhenAsked_AndNothingFromAMissingFolder()
        ' A fresh GUID folder keeps runs from seeing each other's files.
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        File.WriteAllText(Path.Combine(folder, "a.txt"), "")
        File.WriteAllText(Path.Combine(folder, "sub", "b.txt"), "")
        Dim list = STFileList.GetList()
        ' A missing folder adds nothing, even with subfolders asked for.
        list.AddFolder(Path.Combine(folder, "missing"), True)
        Assert.Empty(list)
        list.AddFolder(folder)
        Assert.Equal({Path.Combine(folder, "a.txt")}, Paths(list))
        ' a.txt is already known, so only sub/b.txt is appended.
        list.AddFolder(folder, True)
        Assert.Equal({Path.Combine(folder, "a.txt"), Path.Combine(folder, "sub", "b.txt")}, Paths(list))
    End Sub

    <Fact>
    Sub MoveItem_To_InsertsBeforeTheTarget_AndTheMovedFileStaysKnown()
        Dim list = ListOf("a", "b", "c", "d", "e")
        ' Moving index 1 to 4 takes b out and puts it before e, the item that was at index 4,
        ' which gives a c d b e.
        list.MoveItem_To(1, 4)
        Assert.Equal({"a", "c", "d", "b", "e"}, Paths(list))
        ' The moved path is still known, so this add is refused and the count stays at 5.
        list.AddFile("b")
        Assert.Equal(5, list.Count)
        list.RemoveFile("b")
        Assert.Equal({"a", "c", "d", "e"}, Paths(list))
    End Sub

    <Fact>
    Sub Remove_RemoveAt_RemoveFile_LetTheFileBeAddedAgain()
        Dim list = ListOf("a", "b", "c", "d")
        list.Remove(list(0))
        list.RemoveAt(0)
        ' "C" removes c regardless of case, and a path that isn't held changes nothing.
        list.RemoveFile("C")
        list.RemoveFile("missing")
        Assert.Equal({"d"}, Paths(list))
        ' Each way of removing also forgets the path, so these are accepted again and appended
        ' after d.
        list.AddFile("a")
        list.AddFile("b")
        list.AddFile("c")
        Assert.Equal({"d", "a", "b", "c"}, Paths(list))
    End Sub

    <Fact>
    Sub Clear_And_ClearAll_EmptyTheListAndForgetItsFiles()
        Dim list = ListOf("a", "b")
        list.Clear()
        list.AddFile("a")
        Assert.Equal({"a"}, Paths(list))
        list.ClearAll()
        list.AddFile("a")
        Assert.Equal({"a"}, Paths(list))
    End Sub

    <Fact>
    Sub FileCollectionChanged_FiresOnce_About200msAfterABurst()
        Dim list = STFileList.GetList()
        Dim clock = Stopwatch.StartNew()
        Dim fired As New List(Of Long)
        AddHandler list.FileCollectionChanged, Sub() fired.Add(clock.ElapsedMilliseconds)
        list.AddFile("a")
        list.AddFile("b")
        list.RemoveFile("a")
        ' The delay is measured from the last change of the burst.
        Dim burstEnd = clock.ElapsedMilliseconds
        ' The event comes from a DispatcherTimer, so it can only fire while this thread pumps. One
        ' firing for three changes shows they were merged, and the 150–600 ms range allows slack
        ' around the 200 ms delay.
        RunDispatcher(1000)
        Assert.Single(fired)
        Assert.InRange(fired(0) - burstEnd, 150, 600)
    End Sub

    <Fact>
    Sub ChangeOnAWorkerThread_RaisesCollectionChangedOnTheListsThread()
        Dim previous = SynchronizationContext.Current
        ' The previous context is restored in Finally so later tests on this thread keep it.
        SynchronizationContext.SetSynchronizationContext(New DispatcherContext())
        Try
            Dim list = STFileList.GetList()
            Dim raisedOn As Integer = 0
            AddHandler list.CollectionChanged, Sub() raisedOn = Thread.CurrentThread.ManagedThreadId
            ' The worker's AddFile raises CollectionChanged through Send, so it blocks until
            ' RunDispatcher pumps the test thread.
            Dim worker = Task.Run(Sub() list.AddFile("a"))
            RunDispatcher(500)
            ' The worker finishes only if its Send was served while the Dispatcher ran.
            Assert.True(worker.Wait(1000))
            Assert.Equal(Thread.CurrentThread.ManagedThreadId, raisedOn)
        Finally
            SynchronizationContext.SetSynchronizationContext(previous)
        End Try
    End Sub

End Class
