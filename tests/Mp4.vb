' Makes the MP4 bytes of the tests: an atom is a 4-byte big-endian length, a 4-character name and its body.
Public Module Mp4
    Public ReadOnly Ftyp As Byte() = MakeAtom("ftyp", Text.Encoding.ASCII.GetBytes("M4A "), BigEndian(512), Text.Encoding.ASCII.GetBytes("M4A mp42isom"))

    Public Function MakeAtom(ByVal name As String, ByVal ParamArray body As Byte()()) As Byte()
        Dim data As Byte() = body.SelectMany(Function(b) b).ToArray()
        Return BigEndian(data.Length + 8).Concat(Text.Encoding.GetEncoding(1252).GetBytes(name)).Concat(data).ToArray()
    End Function

    ' An ilst tag: the atom name holding a data atom (flags, locale, value) for each value.
    Public Function MakeTag(ByVal name As String, ByVal ParamArray values As Byte()()) As Byte()
        Return MakeAtom(name, values.Select(Function(v) MakeAtom("data", BigEndian(0), BigEndian(0), v)).ToArray())
    End Function

    Public Function BigEndian(ByVal value As Integer) As Byte()
        Return BitConverter.GetBytes(value).Reverse().ToArray()
    End Function

    Public Function WriteMp4(ByVal ParamArray atoms As Byte()()) As String
        Dim path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(path, atoms.SelectMany(Function(a) a).ToArray())
        Return path
    End Function
End Module
