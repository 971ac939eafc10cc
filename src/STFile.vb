''' <summary>
''' One file of an STFileList: its path, its upper-cased extension and the index it was added at.
''' </summary>
Public Class STFile
    Public ReadOnly Property File As String
    Public ReadOnly Property Index As Integer
    Public Property FileListOwner As STFileList

    Public Sub New(sFile As String, index As Integer)
        File = sFile
        Me.Index = index
    End Sub

    Public ReadOnly Property FileExtension As String
        Get
            Return STLibrary.System.GetFileExtension(File).ToUpper()
        End Get
    End Property
End Class
