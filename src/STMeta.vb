' Reads a file's metadata by running exiftool on it, turns the tab-separated output into one
' "~"-delimited text, and derives a media type, a creation date and time, creator, title, group,
' category and collection number from it, plus song fields for audio. Every property getter calls
' LoadMetadata(True), so the first read of any property queues one background load and returns
' whatever its field holds at that moment, often Nothing. The load then assigns each value through
' its setter, which raises PropertyChanged so listeners pick up the values that arrive later.
' OtherField looks up single "Name:value" entries in the stored text, including the summary
' entries that the load puts in front.
Imports System.ComponentModel
Imports STFile.STLibrary

Public Class STMeta
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' DirectCast in the constructor throws for any object that is not an STFile; Nothing passes
    ''' the cast and stays Nothing here.
    ''' </summary>
    Private m_File As STFile = Nothing
    ''' <summary>
    ''' Set only when a load has run to its end; from then on LoadMetadata returns at once.
    ''' </summary>
    Private m_HasLoadedMeta As Boolean = False
    ''' <summary>
    ''' True from the moment a load is queued or started until it finishes, so further getter calls
    ''' queue no second task.
    ''' </summary>
    Private LoadingMetadata As Boolean = False
    Private m_SongArtist As String
    Private m_SongYear As String
    Private m_SongAlbum As String
    Private m_SongTitle As String
    Private m_SongTrack As String
    Private m_SongGenre As String
    Private m_Creator As String
    Private m_Title As String
    Private m_Group As String
    Private m_Category As String
    Private m_CollectionNumber As String
    Private m_CreatedDate As String
    Private m_CreatedTime As String
    Private m_MediaType As String
    ''' <summary>
    ''' OtherField reads this field directly rather than through TextDump, so a lookup never starts
    ''' a load and finds nothing until the raw text has been stored.
    ''' </summary>
    Private m_TextDump As String = String.Empty
    ''' <summary>
    ''' Shared, so a single lock covers every instance.
    ''' </summary>
    Private Shared ReadOnly ToolLock As New Object

    ''' <summary>
    ''' Only stores the file; no metadata is read until LoadMetadata runs or a property is read.
    ''' </summary>
    Public Sub New(ByVal inFile As Object)
        m_File = DirectCast(inFile, STFile)
    End Sub

    ''' <summary>
    ''' Overridable, so a derived class can add its own handling around each change notification.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' Wraps the text in "~", turns every "~" into "|", finds the first "|Name:" and returns the
    ''' text up to the next "|", trimmed. For example "Artist:A~Album:B" becomes
    ''' "|Artist:A|Album:B|", and "Album" gives "B". The match is case-sensitive and exact, so
    ''' "Title" does not match "|Track Title:". A missing name gives "".
    ''' </summary>
    Public Function OtherField(ByVal FieldName As String) As String
        Dim theOtherField As String
        Dim useFieldName As String = FieldName
        Dim FieldSection As String = String.Empty

        ' A name of the form "Section|Name" limits the search to one block: the text from the
        ' first "<Section" up to the next "<". For example, "Song Meta|Song Artist" searches
        ' from the audio block that LoadMetadata writes under "<Song Meta:" onward.
        If useFieldName.Contains("|") Then
            FieldSection = useFieldName.Substring(0, useFieldName.IndexOf("|"))
            useFieldName = useFieldName.Substring(useFieldName.IndexOf("|") + 1)
        End If

        ' The added "~" at both ends lets the first and last entries match the "|Name:" and "|"
        ' bounds like every other entry.
        theOtherField = "~" + m_TextDump + "~"

        If FieldSection <> String.Empty Then
            If theOtherField.Contains("<" & FieldSection) = True Then
                ' For "Song Meta" the text after "<Song Meta" starts with ":~Song Artist:…", so
                ' the lookup below still finds "|Song Artist:" inside the section.
                theOtherField = Split(Split(theOtherField, "<" & FieldSection)(1), "<")(0)
            Else
                ' An unknown section yields "" rather than falling back to a search of the whole
                ' text.
                theOtherField = String.Empty
            End If
        End If

        Dim ReturnField As String = String.Empty

        Try
            If theOtherField <> String.Empty Then
                theOtherField = Replace(theOtherField, "~", "|")
                If theOtherField.Contains("|" & useFieldName & ":") = True Then
                    ' Colons inside a value are kept, because only the first "Name:" is split on;
                    ' a date such as "Y:M:D h:m:s" comes back whole.
                    ReturnField = Split(Split(theOtherField, "|" & useFieldName & ":")(1), "|")(0).Trim
                End If
            End If
        Catch ex As Exception
        End Try

        Return ReturnField
    End Function


    ''' <summary>
    ''' With True it queues a run of itself with False on a thread-pool task and returns at once;
    ''' with False it does the whole load on the calling thread.
    ''' </summary>
    Public Sub LoadMetadata(Optional ByVal NewThred As Boolean = False)
        If m_HasLoadedMeta = True Then Exit Sub

        If NewThred = True Then
            If LoadingMetadata = True Then Exit Sub
            LoadingMetadata = True
            ' The returned Task is not kept, so the caller neither waits for the load nor sees an
            ' exception thrown inside it.
            Task.Factory.StartNew(Sub() Me.LoadMetadata(False))
        Else
            ' Set during this run as well, so the getters that it calls start no second load.
            LoadingMetadata = True
            Dim theText As String
            ' RunAndWaitOutput is shared, so one load at a time runs the tool and reads it. -t
            ' prints each tag as its description, a tab and its value.
            SyncLock ToolLock
                ' Chr(34) quotes the file path, so a path containing spaces reaches the tool as
                ' one argument.
                RunAndWait(ApplicationPath() & "\exiftool.exe", "-t " & Chr(34) & m_File.File & Chr(34))
                theText = RunAndWaitOutput
                ' A Nothing result after the first run is retried once while still holding the
                ' lock.
                If theText Is Nothing Then
                    RunAndWait(ApplicationPath() & "\exiftool.exe", "-t " & Chr(34) & m_File.File & Chr(34))
                    theText = RunAndWaitOutput
                End If
            End SyncLock
            ' Gives the Trim and Replace calls below a string to work on when both runs returned
            ' Nothing.
            If theText Is Nothing Then theText = String.Empty
            theText = theText.Trim
            theText = Replace(theText, "[Unknown video stream type]", String.Empty)
            ' The apostrophe, both typographic single quotes and the backtick all become the same
            ' SingleQuotes value, so stored text uses one form.
            theText = Replace(theText, Chr(39), SingleQuotes)
            theText = Replace(theText, "’", SingleQuotes)
            theText = Replace(theText, "‘", SingleQuotes)
            theText = Replace(theText, "`", SingleQuotes)
            ' Each line becomes a "~"-delimited "Description:value" entry for OtherField.
            theText = Replace(theText, Chr(10), "~")
            ' If the tool's lines end in CR LF, each value keeps a trailing CR before its "~"; the
            ' Trim in OtherField removes it.
            theText = Replace(theText, Chr(9), ":")

            Try
                ' With both "[MPEG]" and "[AAC]" present and an extension not in GoodExtensions,
                ' only the text before the first "[MPEG]" is kept. If this test throws, for
                ' instance on a Nothing FileExtension, the whole text becomes the error message.
                If theText.Contains("[MPEG]") AndAlso theText.Contains("[AAC]") AndAlso (Not GoodExtensions.Contains(m_File.FileExtension.ToLower) = True) Then theText = Split(theText, "[MPEG]")(0)
            Catch ex As Exception
                theText = "Error reading metadata."
            End Try

            ' Stored now because every OtherField call below reads m_TextDump; the summary is
            ' added in front of it later.
            TextDump = theText

            Dim FileMediaType As String = String.Empty

            ' Classification by extension takes priority. The tool's "MIME Type" is used only
            ' for other extensions, keeping the part before "/" in lower case; for example,
            ' "video/x" gives "video".
            If m_File.FileExtension <> String.Empty Then
                If IsFileTypeAudio(m_File.FileExtension) = True Then
                    FileMediaType = "audio"
                ElseIf IsFileTypePhoto(m_File.FileExtension) = True Then
                    FileMediaType = "image"
                ElseIf IsFileTypeDocument(m_File.FileExtension) = True Then
                    FileMediaType = "document"
                Else
                    ' A MIME value without "/" is kept as written and not lower-cased;
                    ' "application/pdf" gives "application".
                    FileMediaType = OtherField("MIME Type")
                    If FileMediaType.Contains("/") Then FileMediaType = Split(FileMediaType, "/")(0).ToLower
                End If
            End If

            If FileMediaType = String.Empty Then FileMediaType = "unknown"

            Me.MediaType = FileMediaType

            Dim DateToUse As String = String.Empty

            ' Documents try "Last Modified Date" first; every type then runs through the same
            ' chain, and the first non-empty value wins.
            If Me.MediaType = "document" Then
                If DateToUse = String.Empty Then DateToUse = OtherField("Last Modified Date")
            End If

            If DateToUse = String.Empty Then DateToUse = OtherField("Last Modify Date")
            If DateToUse = String.Empty Then DateToUse = OtherField("Last Write Time")
            If DateToUse = String.Empty Then DateToUse = OtherField("Creation Date")
            If DateToUse = String.Empty Then DateToUse = OtherField("Modify Date")
            If DateToUse = String.Empty Then DateToUse = OtherField("Content Create Date")
            If DateToUse = String.Empty Then DateToUse = OtherField("Date/Time Original")
            If DateToUse = String.Empty Then DateToUse = OtherField("Create Date")
            ' exiftool shows a date that was never set as "0000:00:00 00:00:00"; it counts as
            ' none, so the file's own date is used.
            If DateToUse.StartsWith("0000:00:00") Then DateToUse = String.Empty
            If DateToUse = String.Empty Then DateToUse = OtherField("File Modification Date/Time")
            If DateToUse = String.Empty Then DateToUse = OtherField("")

            If DateToUse = String.Empty Then
                ' Today's date has no time part; the hour, minute and second are filled in as 0
                ' when the parts are padded below.
                DateToUse = DateTime.Now.ToString("yyyy:MM:dd")
            End If

            ' A value of exactly four characters is read as a year and becomes January 1 of that
            ' year; CInt throws if those characters are not numeric.
            If DateToUse.Length = 4 Then
                DateToUse = New DateTime(CInt(DateToUse), 1, 1).ToString("yyyy:MM:dd")
            End If

            ' Plus, minus, slash, space and Z become colons, so all parts split on one
            ' separator. Parts 0 to 5 are read as year, month, day, hour, minute and second, and
            ' missing parts count as 0. CInt and New DateTime throw on parts that are
            ' non-numeric or out of range.
            DateToUse = System.Text.RegularExpressions.Regex.Replace(DateToUse, "[\+\-/ Z]", ":")

            Dim ExifDate As String() = Split(DateToUse, ":")
            ' Keeps exactly six parts: missing ones are Nothing, which CInt turns into 0, and
            ' extra ones are dropped. "Y:M:D h:m:s+09:30" splits into eight parts, so the offset
            ' 09 and 30 is discarded and the time is taken as written. A fractional second is
            ' rounded by CInt, so 12.7 becomes 13.
            ReDim Preserve ExifDate(5)
            Dim ThatDate As DateTime = New DateTime(CInt(ExifDate(0)), CInt(ExifDate(1)), CInt(ExifDate(2)), CInt(ExifDate(3)), CInt(ExifDate(4)), CInt(ExifDate(5)))
            CreatedDate = ThatDate.ToString("yyyy-MM-dd")
            ' The ":" in this format is the current culture's time separator, and seconds are not
            ' kept.
            CreatedTime = ThatDate.ToString("HH:mm")

            ' The song year comes from the chosen date, not from any year tag.
            If Me.MediaType = "audio" Then
                Me.SongYear = ThatDate.ToString("yyyy")
            End If

            Dim OutString As String = String.Empty

            Dim FieldToUse As String = String.Empty

            ' Audio and document are exclusive, so FieldToUse holds at most one block's result;
            ' for other media types it stays "" and Creator is set to "".
            If MediaType = "audio" Then
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Track Artist")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Artist")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Author Role")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Content Creator")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Song Artist")
                SongArtist = FieldToUse
            End If

            If MediaType = "document" Then
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Author")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Creator")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Last Saved by")
            End If

            Me.Creator = FieldToUse

            FieldToUse = String.Empty
            If MediaType = "audio" Then
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Track Title")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Title")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Full Name")
                SongTitle = FieldToUse
            End If

            If MediaType = "document" Then
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Subject")
            End If

            Me.Title = FieldToUse

            FieldToUse = String.Empty
            If MediaType = "audio" Then
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Album")
                ' An audio file without "Album" falls back to its "Artist" value for the album.
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Artist")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Track Album Artist")
                SongAlbum = FieldToUse
            End If
            If MediaType = "document" Then
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Company")
            End If

            Me.Group = FieldToUse

            FieldToUse = String.Empty
            If MediaType = "audio" Then
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Content Genre")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Genre")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Track Genre")
                SongGenre = FieldToUse
            End If

            ' Only audio has a genre lookup, so every other media type gets an empty Category.
            Me.Category = FieldToUse

            FieldToUse = String.Empty
            If MediaType = "audio" Then
                ' The first non-empty name in this order wins, so "Part of a compilation" is taken
                ' before "Track Number".
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Part of a compilation")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Track Number")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Filename")
                If FieldToUse = String.Empty Then FieldToUse = OtherField("Track")
                SongTrack = FieldToUse
            End If

            Me.CollectionNumber = FieldToUse

            ' Each summary entry is "Name:" followed by a value and "~", like the tool's own
            ' entries. Only "<Song Meta:" starts with "<": it opens the section that OtherField
            ' searches for "Song Meta|Name", which runs up to the next "<".
            OutString += "~"
            OutString += "Creator:"
            ' Reads back through the getters; LoadMetadata(True) returns at once because
            ' LoadingMetadata is still True.
            OutString += Creator & "~"
            OutString += "Creation Date:"
            OutString += CreatedDate & "~"
            OutString += "Creation Time:"
            OutString += CreatedTime & "~"
            OutString += "Title:"
            OutString += Title & "~"
            OutString += "Group:"
            OutString += Group & "~"
            OutString += "Category:"
            OutString += Category & "~"
            OutString += "Collection Number:"
            OutString += CollectionNumber & "~"
            OutString += "Media Type:"
            OutString += MediaType & "~"
            If MediaType = "audio" Then
                OutString += "<Song Meta:~"
                OutString += "Song Artist:"
                OutString += SongArtist & "~"
                OutString += "Song Album:"
                OutString += SongAlbum & "~"
                OutString += "Song Track:"
                OutString += SongTrack & "~"
                ' The section repeats "Title": OtherField("Title") finds the summary's Title
                ' above, while "Song Meta|Title" finds the song title.
                OutString += "Title:"
                OutString += SongTitle & "~"
                OutString += "Song Genre:"
                OutString += SongGenre & "~"
                OutString += "Song Year:"
                OutString += SongYear & "~"
            End If

            ' Placed in front because OtherField returns the first match, so derived values such
            ' as "Title" win over the tool's entries of the same name.
            theText = OutString & theText

            TextDump = theText

            ' Marks completion before clearing LoadingMetadata, so any later getter call returns
            ' the stored fields without queuing a load.
            m_HasLoadedMeta = True
            LoadingMetadata = False

        End If

    End Sub

    ''' <summary>
    ''' Each getter queues a load if none has completed and returns the field at once, possibly
    ''' Nothing. Each setter raises PropertyChanged only on a change; VB string "&lt;&gt;" treats
    ''' Nothing and "" as equal, so setting "" on an unset field raises nothing.
    ''' </summary>
    Public Property SongArtist() As String
        Get
            LoadMetadata(True)
            Return m_SongArtist
        End Get
        Set(ByVal value As String)
            If m_SongArtist <> value Then
                m_SongArtist = value
                OnPropertyChanged("SongArtist")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigned only for audio, from the year of the chosen date.
    ''' </summary>
    Public Property SongYear() As String
        Get
            LoadMetadata(True)
            Return m_SongYear
        End Get
        Set(ByVal value As String)
            If m_SongYear <> value Then
                m_SongYear = value
                OnPropertyChanged("SongYear")
            End If
        End Set
    End Property

    Public Property SongAlbum() As String
        Get
            LoadMetadata(True)
            Return m_SongAlbum
        End Get
        Set(ByVal value As String)
            If m_SongAlbum <> value Then
                m_SongAlbum = value
                OnPropertyChanged("SongAlbum")
            End If
        End Set
    End Property

    Public Property SongTitle() As String
        Get
            LoadMetadata(True)
            Return m_SongTitle
        End Get
        Set(ByVal value As String)
            If m_SongTitle <> value Then
                m_SongTitle = value
                OnPropertyChanged("SongTitle")
            End If
        End Set
    End Property

    Public Property SongTrack() As String
        Get
            LoadMetadata(True)
            Return m_SongTrack
        End Get
        Set(ByVal value As String)
            If m_SongTrack <> value Then
                m_SongTrack = value
                OnPropertyChanged("SongTrack")
            End If
        End Set
    End Property

    Public Property SongGenre() As String
        Get
            LoadMetadata(True)
            Return m_SongGenre
        End Get
        Set(ByVal value As String)
            If m_SongGenre <> value Then
                m_SongGenre = value
                OnPropertyChanged("SongGenre")
            End If
        End Set
    End Property

    Public Property Creator() As String
        Get
            LoadMetadata(True)
            Return m_Creator
        End Get
        Set(ByVal value As String)
            If m_Creator <> value Then
                m_Creator = value
                OnPropertyChanged("Creator")
            End If
        End Set
    End Property

    Public Property Title() As String
        Get
            LoadMetadata(True)
            Return m_Title
        End Get
        Set(ByVal value As String)
            If m_Title <> value Then
                m_Title = value
                OnPropertyChanged("Title")
            End If
        End Set
    End Property

    Public Property Group() As String
        Get
            LoadMetadata(True)
            Return m_Group
        End Get
        Set(ByVal value As String)
            If m_Group <> value Then
                m_Group = value
                OnPropertyChanged("Group")
            End If
        End Set
    End Property

    Public Property Category() As String
        Get
            LoadMetadata(True)
            Return m_Category
        End Get
        Set(ByVal value As String)
            If m_Category <> value Then
                m_Category = value
                OnPropertyChanged("Category")
            End If
        End Set
    End Property

    Public Property CollectionNumber() As String
        Get
            LoadMetadata(True)
            Return m_CollectionNumber
        End Get
        Set(ByVal value As String)
            If m_CollectionNumber <> value Then
                m_CollectionNumber = value
                OnPropertyChanged("CollectionNumber")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the date as "yyyy-MM-dd", after the fallback chain and the part padding in
    ''' LoadMetadata.
    ''' </summary>
    Public Property CreatedDate() As String
        Get
            LoadMetadata(True)
            Return m_CreatedDate
        End Get
        Set(ByVal value As String)
            If m_CreatedDate <> value Then
                m_CreatedDate = value
                OnPropertyChanged("CreatedDate")
            End If
        End Set
    End Property

    Public Property CreatedTime() As String
        Get
            LoadMetadata(True)
            Return m_CreatedTime
        End Get
        Set(ByVal value As String)
            If m_CreatedTime <> value Then
                m_CreatedTime = value
                OnPropertyChanged("CreatedTime")
            End If
        End Set
    End Property

    ''' <summary>
    ''' One of "audio", "image", "document", "unknown", or the lower-cased part before "/" of the
    ''' tool's MIME type.
    ''' </summary>
    Public Property MediaType() As String
        Get
            LoadMetadata(True)
            Return m_MediaType
        End Get
        Set(ByVal value As String)
            If m_MediaType <> value Then
                m_MediaType = value
                OnPropertyChanged("MediaType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the tool's cleaned text once the first stage of a load has run, then the summary
    ''' entries followed by that text; unlike OtherField, reading this property starts a load.
    ''' </summary>
    Public Property TextDump() As String
        Get
            LoadMetadata(True)
            Return m_TextDump
        End Get
        Set(ByVal value As String)
            If m_TextDump <> value Then
                m_TextDump = value
                OnPropertyChanged("TextDump")
            End If
        End Set
    End Property

End Class
