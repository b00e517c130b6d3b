Public Class AtomTests
    <Fact>
    Public Sub GetAtomsListsTheRootAtomsAfterFtyp()
        Dim path As String = WriteMp4(MakeAtom("ftyp", Text.Encoding.ASCII.GetBytes("M4A "), BigEndian(0)),
                                      MakeAtom("moov", MakeAtom("mvhd", New Byte(99) {})),
                                      MakeAtom("mdat", New Byte(15) {}))
        Assert.Equal({"moov", "mdat"}, New Atom(path).GetAtoms())
    End Sub
End Class
