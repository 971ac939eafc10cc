' Each test reads real files with the exiftool.exe that the build puts beside the tests.
Public Class STMetaTests

    ''' <summary>
    ''' Shared by every test. Each test rewrites the same file names, which is one reason the tests
    ''' must not run in parallel.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "stmeta-" & Guid.NewGuid().ToString())

    Public Sub New()
        ' xUnit makes a new instance for each test, and CreateDirectory does nothing when the
        ' folder already exists.
        Directory.CreateDirectory(Folder)
    End Sub

    ' An ID3v2.3 tag with these text frames, then one MPEG frame header.
    Private Shared Function Song() As String
        ' The frame IDs and their texts alternate, and the loop reads them two at a time.
        Dim tags = {"TPE1", "Ann Artist", "TIT2", "First Song", "TALB", "Demo Album", "TCON", "Rock", "TRCK", "3", "TYER", "1999"}
        Dim frames As New List(Of Byte)
        For i = 0 To tags.Length - 1 Step 2
            frames.AddRange(Text.Encoding.ASCII.GetBytes(tags(i)))
            ' The size byte counts the text plus one extra byte, and CByte throws once that passes
            ' 255.
            frames.AddRange({0, 0, 0, CByte(tags(i + 1).Length + 1), 0, 0, 0})
            frames.AddRange(Text.Encoding.ASCII.GetBytes(tags(i + 1)))
        Next
        Dim bytes As New List(Of Byte)(Text.Encoding.ASCII.GetBytes("ID3"))
        ' The last byte holds frames.Count: six frames of 11 fixed bytes plus 39 text bytes gives
        ' 105.
        bytes.AddRange({3, 0, 0, 0, 0, 0, CByte(frames.Count)})
        bytes.AddRange(frames)
        bytes.AddRange({&HFF, &HFB, &H90, 0})
        Dim file = Path.Combine(Folder, "song.mp3")
        IO.File.WriteAllBytes(file, bytes.ToArray())
        Return file
    End Function

    Private Shared Function Photo() As String
        Dim file = Path.Combine(Folder, "photo.jpg")
        ' A blank 8×8 JPEG has no capture date until exiftool writes DateTimeOriginal, which later
        ' reads back as 2020-05-01 10:20.
        Using image As New Drawing.Bitmap(8, 8)
            image.Save(file, Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        RunAndWait(ApplicationPath() & "\exiftool.exe", "-overwrite_original -DateTimeOriginal=""2020:05:01 10:20:30"" " & file)
        Return file
    End Function

    Private Shared Function Report() As String
        Dim file = Path.Combine(Folder, "report.docx")
        ' Entry names and their XML contents alternate in pairs.
        Dim parts = {"docProps/core.xml", "<cp:coreProperties xmlns:cp=""http://schemas.openxmlformats.org/package/2006/metadata/core-properties"" xmlns:dc=""http://purl.org/dc/elements/1.1/"" xmlns:dcterms=""http://purl.org/dc/terms/"">" &
                         "<dc:creator>Bea Writer</dc:creator><dc:subject>Quarterly numbers</dc:subject><dcterms:modified>2021-03-05T06:07:08Z</dcterms:modified></cp:coreProperties>",
                     "docProps/app.xml", "<Properties xmlns=""http://schemas.openxmlformats.org/officeDocument/2006/extended-properties""><Company>Acme</Company></Properties>"}
        ' In Create mode only one entry may be open at a time, so each writer is disposed before
        ' the next entry is made. Disposing the archive writes the finished zip.
        Using zip As New Compression.ZipArchive(IO.File.Create(file), Compression.ZipArchiveMode.Create)
            For i = 0 To parts.Length - 1 Step 2
                Using writer As New StreamWriter(zip.CreateEntry(parts(i)).Open())
                    writer.Write(parts(i + 1))
                End Using
            Next
        End Using
        Return file
    End Function

    Private Shared Function Load(file As String) As STMeta
        ' The file belongs to no list and has index 0.
        Dim meta As New STMeta(New STFile(file, 0))
        ' LoadMetadata loads now, so the fields are filled when it returns.
        meta.LoadMetadata()
        Return meta
    End Function

    Private Shared Function Fields(meta As STMeta) As String
        ' The fields are joined with bars, so an empty field shows as two bars side by side.
        Return String.Join("|", meta.MediaType, meta.CreatedDate, meta.CreatedTime, meta.Creator, meta.Title, meta.Group, meta.Category, meta.CollectionNumber)
    End Function

    <Fact>
    Sub LoadMetadata_ReadsASongFromTheList()
        Dim list = STFileList.GetList()
        list.AddFile(Song())
        Dim meta As New STMeta(list(0))
        meta.LoadMetadata()
        ' The tag has only a year, and the expected values are 1999-01-01 and 00:00.
        Assert.Equal("audio|1999-01-01|00:00|Ann Artist|First Song|Demo Album|Rock|3", Fields(meta))
        Assert.Equal({"Ann Artist", "First Song", "1999"}, {meta.SongArtist, meta.SongTitle, meta.SongYear})
    End Sub

    <Fact>
    Sub Getter_LoadsInTheBackground_AndTellsEachPropertyByItsName()
        ' A getter with nothing loaded starts the load and returns at once.
        Dim meta As New STMeta(New STFile(Song(), 0))
        Dim told As New Concurrent.ConcurrentQueue(Of String)
        AddHandler meta.PropertyChanged, Sub(sender, e) told.Enqueue(e.PropertyName)
        ' The getter starts the load and returns at once.
        Dim notYet = meta.SongTrack
        ' This waits up to ten seconds for the SongTrack notification, which marks that the load
        ' has filled it.
        Assert.True(SpinWait.SpinUntil(Function() told.Contains("SongTrack"), 10000))
        Assert.Equal("3", meta.SongTrack)
        ' Each of these property names must have been raised by the time SongTrack was.
        Assert.Superset(New HashSet(Of String)({"MediaType", "TextDump", "SongYear", "SongAlbum", "SongTitle", "SongGenre"}), New HashSet(Of String)(told))
    End Sub

    <Fact>
    Sub OtherField_FindsASummaryOrToolEntry_InTheWholeTextOrInOneSection()
        Dim meta = Load(Song())
        ' A plain name is searched in the whole text, while "Section|Name" looks only inside that
        ' section. Creator sits outside the Song Meta section, and an unknown section gives "".
        Assert.Equal({"audio", "Ann Artist", "MP3"}, {meta.OtherField("Media Type"), meta.OtherField("Creator"), meta.OtherField("File Type")})
        Assert.Equal({"Ann Artist", ""}, {meta.OtherField("Song Meta|Song Artist"), meta.OtherField("Song Meta|Creator")})
        Assert.Equal("", meta.OtherField("No Such Section|File Type"))
    End Sub

    <Fact>
    Sub LoadMetadata_TypesByExtension_ElseByMimeType()
        Dim file = Photo()
        ' .xyz isn't among the known extensions, so the copy's media type must come from its MIME
        ' type. The expected fields are identical for both files.
        Dim clip = Path.ChangeExtension(file, "xyz")
        IO.File.Copy(file, clip, True)
        Assert.Equal("image|2020-05-01|10:20|||||", Fields(Load(file)))
        Assert.Equal("image|2020-05-01|10:20|||||", Fields(Load(clip)))
    End Sub

    <Fact>
    Sub LoadMetadata_ReadsADocumentsCreatorSubjectCompanyAndZuluDate()
        ' The expected 06:07 is the Z time itself, so no shift to local time is expected. The
        ' subject becomes Title and the company becomes Group.
        Assert.Equal("document|2021-03-05|06:07|Bea Writer|Quarterly numbers|Acme||", Fields(Load(Report())))
    End Sub

    <Fact>
    Sub LoadMetadata_FallsBackToTheFileDate_ThenToToday()
        Dim file = Path.Combine(Folder, "notes.txt")
        IO.File.WriteAllText(file, "x")
        ' A text file carries no metadata date, so its last-write time is used.
        IO.File.SetLastWriteTime(file, New DateTime(2019, 7, 8, 9, 10, 11))
        Dim meta = Load(file)
        Assert.Equal({"2019-07-08", "09:10"}, {meta.CreatedDate, meta.CreatedTime})
        ' A Modify Date that was never set is passed over for the file's date as well.
        Dim file2 = Photo()
        ' The # writes the all-zero Modify Date as a raw value, and LoadMetadata must skip it and
        ' fall back to the file's date.
        RunAndWait(ApplicationPath() & "\exiftool.exe", "-overwrite_original ""-ModifyDate#=0000:00:00 00:00:00"" " & file2)
        IO.File.SetLastWriteTime(file2, New DateTime(2019, 7, 8, 9, 10, 11))
        Assert.Equal("2019-07-08", Load(file2).CreatedDate)
        ' A missing file still gets its media type from the .mp3 extension, and today's date.
        meta = Load(Path.Combine(Folder, "missing.mp3"))
        Assert.Equal({"audio", DateTime.Now.ToString("yyyy-MM-dd")}, {meta.MediaType, meta.CreatedDate})
    End Sub

    <Fact>
    Sub LoadsStartedTogether_EachReadTheirOwnFile()
        Dim metas = Enumerable.Range(1, 12).Select(
            Function(i)
                Dim file = Path.Combine(Folder, "f" & i & ".txt")
                IO.File.WriteAllText(file, "x")
                Return New STMeta(New STFile(file, i))
            End Function).ToArray()
        ' Enough threads that all twelve loads run at once.
        ThreadPool.SetMinThreads(metas.Length, metas.Length)
        For Each meta In metas
            ' Each getter only starts a background load, so all twelve start together.
            Dim notYet = meta.MediaType
        Next
        ' "~Media Type:" in the dump marks a finished load, and the wait allows up to thirty
        ' seconds.
        Assert.True(SpinWait.SpinUntil(Function() metas.All(Function(meta) meta.TextDump.Contains("~Media Type:")), 30000))
        For i = 0 To metas.Length - 1
            ' Each dump must name its own file, so loads running at once don't mix their results.
            Assert.Contains("~File Name:f" & (i + 1) & ".txt~", metas(i).TextDump)
        Next
    End Sub

End Class
