' Keeps an observable list of files that rejects a path already listed, ignoring case, and, when
' SupportedFileTypes is not empty, rejects a path whose extension is not in it. The shared
' HashList holds the same paths in lower case and in the same order, and the add, remove and move
' methods here update both. The change handler merges a burst of collection changes into one
' FileCollectionChanged event, raised 200 ms after the last change.
Imports System.Windows
Imports System.Windows.Threading

Public Class STFileList
    Inherits AsyncObservableCollection(Of STFile)

    'SINGLETON CLASS
    Private Shared Me_class As New STFileList
    ''' <summary>
    ''' RemoveFile uses a position in this list as the collection index, so it must stay in step
    ''' with the collection.
    ''' </summary>
    Private Shared ReadOnly HashList As List(Of String) = New List(Of String)
    Public Event SelectionChange()
    Public Event FileCollectionChanged()
    Private m_SupportedFiles As String() = {}
    Dim dispatcherTimer As New DispatcherTimer()

    ''' <summary>
    ''' Each call makes a new empty instance and empties HashList, so the file list starts fresh.
    ''' </summary>
    Shared Function GetList() As STFileList
        Me_class = New STFileList()
        HashList.Clear()
        Return Me_class
    End Function
    Public Sub AddFile(sFile As String)
        ' For example, "C:\Pics\a.jpg" gives "JPG", which must appear in upper case in
        ' SupportedFileTypes; an empty array accepts every file.
        If (m_SupportedFiles.Length > 0 AndAlso Not m_SupportedFiles.Contains(STLibrary.System.GetFileExtension(sFile).ToUpper())) Then Return
        If HashList.Contains(sFile.ToLower()) Then Return
        ' The count before the add is the position the new file takes at the end of the list.
        Dim FileToAdd = New STFile(sFile, Me_class.Count)
        FileToAdd.FileListOwner = Me_class
        HashList.Add(sFile.ToLower())
        Me_class.Add(FileToAdd)
    End Sub
    Public Sub AddFolder(sDirectory As String, Optional GetSubFolders As Boolean = False)
        Dim sFile As String
        Dim sFolder As String
        If (IO.Directory.Exists(sDirectory)) Then
            For Each sFile In IO.Directory.GetFiles(sDirectory)
                AddFile(sFile)
            Next
            If (GetSubFolders) Then
                For Each sFolder In IO.Directory.GetDirectories(sDirectory)
                    AddFolder(sFolder, True)
                Next
            End If
        End If
    End Sub
    Public Sub MoveItem_To(oriItemIndex, newItemIndex)
        Dim oriItem As STFile = Me_class(oriItemIndex)
        Me_class.RemoveAt(oriItemIndex)
        ' Removing the item shifts later items down. Moving item 1 to 4 in a list of five inserts
        ' it at 3, so it lands before the item that was at 4.
        If (newItemIndex > oriItemIndex) Then newItemIndex -= 1
        If (newItemIndex < 0) Then newItemIndex = 0
        Me_class.Insert(newItemIndex, oriItem)
        ' RemoveAt dropped the path from HashList: it goes back at the same place, so HashList
        ' keeps the list's order.
        HashList.Insert(newItemIndex, oriItem.File.ToLower())
        Return
    End Sub
    Public Property SupportedFileTypes As String()
        Get
            Return m_SupportedFiles
        End Get
        Set(value As String())
            m_SupportedFiles = value
        End Set
    End Property
    ''' <summary>
    ''' HashList is emptied too, or AddFile would still refuse paths that were cleared from the
    ''' list.
    ''' </summary>
    Public Overloads Sub Clear()
        MyBase.Clear()
        HashList.Clear()
    End Sub

    Public Sub ClearAll()
        Me_class.Clear()
    End Sub

    Public Sub Remove(item As STFile)
        Dim itemHash As String
        itemHash = item.File.ToLower()
        HashList.Remove(itemHash)
        MyBase.Remove(item)
    End Sub

    Public Sub RemoveAt(index As Long)
        Dim itemHash As String
        itemHash = Me_class(index).File.ToLower()
        MyBase.RemoveAt(index)
        HashList.Remove(itemHash)
    End Sub
    Public Sub RemoveFile(sFile As String)
        Dim item As String = sFile.ToLower()
        Dim index As Long = HashList.IndexOf(item)
        ' A file that is not in the list is left alone, as Remove leaves an unknown item.
        If (index < 0) Then Return
        MyBase.RemoveAt(index)
        HashList.Remove(item)
    End Sub

    Private Sub myCollectionChangedEventHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles MyBase.CollectionChanged
        ' Each change drops the pending timer and starts a new 200 ms one, so the event fires only
        ' after changes stop arriving.
        dispatcherTimer.Stop()
        dispatcherTimer = New DispatcherTimer()
        AddHandler dispatcherTimer.Tick, AddressOf dispatcherTimer_Tick
        dispatcherTimer.Interval = New TimeSpan(0, 0, 0, 0, 200)
        dispatcherTimer.Start()
    End Sub
    Private Sub dispatcherTimer_Tick(sender As Object, e As EventArgs)
        Call New Action(AddressOf OnFileCollectionChanged).Invoke()
    End Sub
    Private Sub OnFileCollectionChanged()
        ' Stopping the timer here makes each burst raise the event once.
        dispatcherTimer.Stop()

        RaiseEvent FileCollectionChanged()
    End Sub


End Class
