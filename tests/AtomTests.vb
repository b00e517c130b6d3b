''' <summary>
''' Tests atom listing against small MP4 files built by the Mp4 helpers and written to temporary
''' files. Each case builds its bytes and lists atoms from the root or by dotted path through Atom
''' or AtomInfo. It then compares names, offsets and lengths with the layout of those bytes, and one
''' case checks the error for a file with no ftyp.
''' </summary>
Public Class AtomTests
    ' ftyp 0-28, moov 28-272 (mvhd 36, udta 144, meta 152, hdlr 164, ilst 196, ©nam 204, ©ART 232, free 260), free 272, mdat 280
    Private Shared Function TaggedMp4() As String
        Return WriteMp4(Ftyp,
                        MakeAtom("moov", MakeAtom("mvhd", New Byte(99) {}),
                                 MakeAtom("udta", MakeAtom("meta", BigEndian(0), MakeAtom("hdlr", New Byte(23) {}),
                                                           MakeAtom("ilst", MakeTag("©nam", Text.Encoding.UTF8.GetBytes("Song")), MakeTag("©ART", Text.Encoding.UTF8.GetBytes("Band"))),
                                                           MakeAtom("free", New Byte(3) {})))),
                        MakeAtom("free"), MakeAtom("mdat", New Byte(15) {}))
    End Function

    <Fact>
    Public Sub GetAtomsListsTheRootAtomsAfterFtyp()
        Dim path As String = WriteMp4(Ftyp, MakeAtom("moov", MakeAtom("mvhd", New Byte(99) {})), MakeAtom("mdat", New Byte(15) {}))
        ' The ftyp atom is not among the names listed; only the atoms after it are.
        Assert.Equal({"moov", "mdat"}, New Atom(path).GetAtoms())
        ' The file open elsewhere for reading only: listing only reads it too.
        Using reader As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Assert.Equal({"moov", "mdat"}, New Atom(path).GetAtoms())
        End Using
    End Sub

    <Fact>
    Public Sub GetAtomsByPathGivesTheFullNamesOfTheChildren()
        Assert.Equal({"moov.udta.meta.ilst.©nam", "moov.udta.meta.ilst.©ART"}, New Atom(TaggedMp4()).GetAtoms(ITunesAtomPath))
    End Sub

    <Fact>
    Public Sub AtomInfoGivesNamePositionAndLengthOfEachChild()
        Dim atoms As AtomInfo() = New AtomInfo(TaggedMp4()).GetAtoms(ITunesAtomPath)
        ' Each tag is 28 bytes: an 8-byte header plus a 20-byte data atom holding flags, locale
        ' and the 4 bytes of its text, so ©ART starts at 204 + 28 = 232.
        Assert.Equal({"©nam moov.udta.meta.ilst.©nam moov.udta.meta.ilst 204 28", "©ART moov.udta.meta.ilst.©ART moov.udta.meta.ilst 232 28"},
                     atoms.Select(Function(a) String.Join(" ", a.Name, a.FullName, a.Parent, a.Position, a.Length)))
    End Sub

    <Fact>
    Public Sub ListingMetaStopsAtItsEnd()
        ' meta starts at 152, but its 4 version bytes come before hdlr at 164; the listing ends at
        ' 272, where meta ends and the root free begins.
        Assert.Equal({"moov.udta.meta.hdlr", "moov.udta.meta.ilst", "moov.udta.meta.free"}, New Atom(TaggedMp4()).GetAtoms("moov.udta.meta"))
    End Sub

    <Fact>
    Public Sub ListingByPathLooksOnlyInsideEachAtomOfThePath()
        ' udta holds no meta; the meta beside it in moov is not moov.udta.meta.
        Dim path As String = WriteMp4(Ftyp, MakeAtom("moov", MakeAtom("udta", MakeTag("©day", Text.Encoding.UTF8.GetBytes("2001"))),
                                                     MakeAtom("meta", BigEndian(0), MakeAtom("ilst", MakeTag("©nam", Text.Encoding.UTF8.GetBytes("Song"))))))
        ' Finding no atom at a path gives an empty list, not an error.
        Assert.Empty(New Atom(path).GetAtoms(ITunesAtomPath))
    End Sub

    <Fact>
    Public Sub FileWithoutFtypRaisesItsError()
        Dim path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(path, "This is a text file, not a media file.")
        Const Message As String = "Invalid media file specified, no 'ftyp' atom present."
        ' Listing from the root and listing by path both fail with the same message.
        Assert.Equal(Message, Record.Exception(Sub() Call New Atom(path).GetAtoms()).Message)
        Assert.Equal(Message, Record.Exception(Sub() Call New Atom(path).GetAtoms(ITunesAtomPath)).Message)
    End Sub
End Class
