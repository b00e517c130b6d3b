Public Class AtomTests
    Private Shared ReadOnly Ftyp As Byte() = MakeAtom("ftyp", Text.Encoding.ASCII.GetBytes("M4A "), BigEndian(0))

    Private Shared Function Tag(ByVal name As String, ByVal value As String) As Byte()
        Return MakeAtom(name, MakeAtom("data", BigEndian(1), BigEndian(0), Text.Encoding.UTF8.GetBytes(value)))
    End Function

    ' ftyp 0-16, moov 16-260 (mvhd 24, udta 132, meta 140, hdlr 152, ilst 184, ©nam 192, ©ART 220, free 248), free 260, mdat 268
    Private Shared Function TaggedMp4() As String
        Return WriteMp4(Ftyp,
                        MakeAtom("moov", MakeAtom("mvhd", New Byte(99) {}),
                                 MakeAtom("udta", MakeAtom("meta", BigEndian(0), MakeAtom("hdlr", New Byte(23) {}),
                                                           MakeAtom("ilst", Tag("©nam", "Song"), Tag("©ART", "Band")),
                                                           MakeAtom("free", New Byte(3) {})))),
                        MakeAtom("free"), MakeAtom("mdat", New Byte(15) {}))
    End Function

    <Fact>
    Public Sub GetAtomsListsTheRootAtomsAfterFtyp()
        Dim path As String = WriteMp4(Ftyp, MakeAtom("moov", MakeAtom("mvhd", New Byte(99) {})), MakeAtom("mdat", New Byte(15) {}))
        Assert.Equal({"moov", "mdat"}, New Atom(path).GetAtoms())
    End Sub

    <Fact>
    Public Sub GetAtomsByPathGivesTheFullNamesOfTheChildren()
        Assert.Equal({"moov.udta.meta.ilst.©nam", "moov.udta.meta.ilst.©ART"}, New Atom(TaggedMp4()).GetAtoms("moov.udta.meta.ilst"))
    End Sub

    <Fact>
    Public Sub AtomInfoGivesNamePositionAndLengthOfEachChild()
        Dim atoms As AtomInfo() = New AtomInfo(TaggedMp4()).GetAtoms("moov.udta.meta.ilst")
        Assert.Equal({"©nam moov.udta.meta.ilst.©nam moov.udta.meta.ilst 192 28", "©ART moov.udta.meta.ilst.©ART moov.udta.meta.ilst 220 28"},
                     atoms.Select(Function(a) String.Join(" ", a.Name, a.FullName, a.Parent, a.Position, a.Length)))
    End Sub

    <Fact>
    Public Sub ListingMetaStopsAtItsEnd()
        Assert.Equal({"moov.udta.meta.hdlr", "moov.udta.meta.ilst", "moov.udta.meta.free"}, New Atom(TaggedMp4()).GetAtoms("moov.udta.meta"))
    End Sub

    <Fact>
    Public Sub FileWithoutFtypRaisesItsError()
        Dim path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(path, "This is a text file, not a media file.")
        Const Message As String = "Invalid media file specified, no 'ftyp' atom present."
        Assert.Equal(Message, Record.Exception(Sub() Call New Atom(path).GetAtoms()).Message)
        Assert.Equal(Message, Record.Exception(Sub() Call New Atom(path).GetAtoms("moov.udta.meta.ilst")).Message)
    End Sub
End Class
