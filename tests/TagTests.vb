''' <summary>
''' Tests the tag readers against one MP4 file built once, holding a title, track number, genre,
''' content ID, compilation flag and two covers. Each test finds the tag's AtomInfo by listing the
''' iTunes path and opens the file for reading. It passes both to one library reader and compares
''' the value with what was written.
''' </summary>
Public Class TagTests
    Private Shared ReadOnly Cover1 As Byte() = Png(3, 2)
    Private Shared ReadOnly Cover2 As Byte() = Png(5, 4)
    ''' <summary>
    ''' Shared fields initialize in the order written, so Cover1 and Cover2 must stay above this
    ''' field or the covers would be Nothing.
    ''' </summary>
    Private Shared ReadOnly TaggedFile As String =
        WriteMp4(Ftyp, MakeAtom("moov", MakeAtom("udta", MakeAtom("meta", BigEndian(0), MakeAtom("ilst",
            MakeTag("©nam", Text.Encoding.UTF8.GetBytes("Café")), MakeTag("trkn", New Byte() {0, 0, 0, 3, 0, 9, 0, 0}),
            MakeTag("gnre", New Byte() {0, 18}), MakeTag("cnID", BigEndian(123456789)), MakeTag("cpil", New Byte() {1}),
            MakeTag("covr", Cover1, Cover2))))))

    Private Shared Function Png(ByVal width As Integer, ByVal height As Integer) As Byte()
        Using bitmap As New Drawing.Bitmap(width, height), stream As New IO.MemoryStream()
            bitmap.Save(stream, Drawing.Imaging.ImageFormat.Png)
            Return stream.ToArray()
        End Using
    End Function

    ' Opens the file afresh and hands the reader the tag's AtomInfo, as a caller of the library does.
    Private Shared Function Read(Of T)(ByVal name As String, ByVal reader As Func(Of IO.FileStream, AtomInfo, T)) As T
        ' First throws if the file holds no tag of that name.
        Dim tag As AtomInfo = New AtomInfo(TaggedFile).GetAtoms(ITunesAtomPath).First(Function(a) a.Name = name)
        Using f As New IO.FileStream(TaggedFile, IO.FileMode.Open, IO.FileAccess.Read)
            Return reader(f, tag)
        End Using
    End Function

    <Fact>
    Public Sub ReadFileTypeGivesBrandsAndVersion()
        Dim fileType As New AtomFileType
        Using f As New IO.FileStream(TaggedFile, IO.FileMode.Open, IO.FileAccess.Read)
            Assert.True(ReadFileType(f, fileType))
        End Using
        ' The version 512 comes from BigEndian(512), and the compatible brands come back as one
        ' string of 12 characters.
        Assert.Equal({"M4A ", "512", "M4A mp42isom"}, {fileType.MajorBrand, fileType.MajorBrandVersion.ToString(), fileType.CompatibleBrands})
    End Sub

    <Fact>
    Public Sub EachReaderGivesItsValue()
        Assert.Equal("Café", Read("©nam", Function(f, a) ReadDataAtomString(f, a)))
        Assert.Equal(123456789UI, Read("cnID", Function(f, a) ReadDataAtomUInt32(f, a)))
        Assert.Equal(1, Read("cpil", Function(f, a) ReadDataAtomByte(f, a)))
        ' The gnre bytes 0, 18 give genre ID 18.
        Assert.Equal(18, Read("gnre", Function(f, a) ReadDataAtomGenreID(f, a)))
        ' The trkn bytes 0,0,0,3,0,9,0,0 give number 3 and count 9.
        Assert.Equal("3/9", Read("trkn", Function(f, a)
                                             Dim n, m As Byte
                                             ReadDataAtomTrackNumber(f, a, n, m)
                                             Return n & "/" & m
                                         End Function))
    End Sub

    <Fact>
    Public Sub ReadDataAtomImageGivesEveryCover()
        Dim artwork As ArtworkCollection = Read("covr", Function(f, a) ReadDataAtomImage(f, a))
        ' The covers come back in the order their data atoms were written.
        Assert.Equal({"3x2", "5x4"}, artwork.Cast(Of Drawing.Image).Select(Function(i) i.Width & "x" & i.Height))
    End Sub

    <Fact>
    Public Sub ReadDataAtomArtworkCollectionGivesTheFirstCoversBytes()
        ' Only the bytes of the first cover come back, unchanged.
        Assert.Equal(Cover1, Read("covr", Function(f, a) ReadDataAtomArtworkCollection(f, a)))
    End Sub
End Class
