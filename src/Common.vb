Imports System.Drawing
Imports MiscUtil.Conversion
Public Module Common
    ''' <summary>
    ''' The 4-byte big-endian size plus the 4-character name that begin every atom; AdvanceIntoAtom
    ''' skips this many bytes to reach an ordinary atom's first child.
    ''' </summary>
    Public Const AtomHeaderLength As UInteger = 8
    ''' <summary>
    ''' Dotted path from the root to the atom holding the iTunes metadata items, in the form
    ''' EnumerateAtoms splits on periods.
    ''' </summary>
    Public Const ITunesAtomPath As String = "moov.udta.meta.ilst"
    Private ReadOnly CodePageUTF8 As System.Text.Encoding = System.Text.Encoding.UTF8
    ''' <summary>
    ''' Windows-1252 decodes each byte to one character, so a 4-byte atom name yields a 4-character
    ''' string even when it has bytes above 127.
    ''' </summary>
    Private ReadOnly CodePage1252 As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

    ''' <summary>
    ''' Clamps a requested byte count to what lies between the current position and the end of the
    ''' stream, returning 0 at or past the end; with 100 bytes left, a request for 300 becomes 100.
    ''' </summary>
    Private Function BoundToRemaining(ByRef f As System.IO.FileStream, ByVal len As UInteger) As UInteger
        Dim remaining As Long = f.Length - f.Position
        If (remaining <= 0) Then Return 0
        If (len > remaining) Then Return remaining
        Return len
    End Function

    ''' <summary>
    ''' Reads len bytes, clamped by BoundToRemaining, and decodes them as UTF-8. A clamped count of
    ''' 0 makes the bound len - 1 evaluate to -1, giving an empty array and an empty string.
    ''' </summary>
    Public Function ReadString(ByRef f As System.IO.FileStream, ByVal len As UInteger) As String
        Dim r As String = ""
        len = BoundToRemaining(f, len)
        Dim n(len - 1) As Byte
        f.Read(n, 0, len)
        r = CodePageUTF8.GetString(n)
        n = Nothing
        Return r
    End Function

    ''' <summary>
    ''' Same as ReadString but decodes as Windows-1252; ReadAtomHeader uses it for the 4-byte atom
    ''' names.
    ''' </summary>
    Public Function ReadString1252(ByRef f As System.IO.FileStream, ByVal len As UInteger) As String
        Dim r As String = ""
        len = BoundToRemaining(f, len)
        Dim n(len - 1) As Byte
        f.Read(n, 0, len)
        r = CodePage1252.GetString(n)
        n = Nothing
        Return r
    End Function

    ''' <summary>
    ''' At end of stream nothing is read and the zero the array starts with is returned.
    ''' </summary>
    Public Function ReadByte(ByRef f As System.IO.FileStream) As Byte
        Dim n(0) As Byte
        f.Read(n, 0, 1)
        Return n(0)
    End Function

    ''' <summary>
    ''' Reads 4 bytes as a big-endian unsigned integer through MiscUtil's BigEndianBitConverter, so
    ''' bytes 00 00 01 08 give 264; atom sizes and flags are read with it.
    ''' </summary>
    Public Function ReadUInt32(ByRef f As System.IO.FileStream) As UInteger
        Dim value As UInteger = 0
        Dim bytes(3) As Byte
        f.Read(bytes, 0, 4)
        Dim b As New BigEndianBitConverter
        value = b.ToUInt32(bytes, 0)
        b = Nothing
        bytes = Nothing
        Return value
    End Function

    ''' <summary>
    ''' Position records where the atom starts, before the size and name consume 8 bytes; the stream
    ''' is left at the atom's body.
    ''' </summary>
    Public Function ReadAtomHeader(ByRef f As System.IO.FileStream) As AtomHeader
        Dim ah As New AtomHeader

        ah.Position = f.Position
        ah.Length = ReadUInt32(f)
        ah.Name = ReadString1252(f, 4)

        Return ah
    End Function

    ''' <summary>
    ''' Rewinds to the header's start so that AdvancePastAtom, which seeks Length bytes from the
    ''' current position, lands exactly on the next atom.
    ''' </summary>
    Public Function PeekAtomHeader(ByRef f As System.IO.FileStream) As AtomHeader
        Dim ah As AtomHeader = ReadAtomHeader(f)
        f.Position = ah.Position
        Return ah
    End Function

    ''' <summary>
    ''' Expects the stream at an ftyp atom, which for a freshly opened file is offset 0. If the
    ''' first header is another atom, it returns False with the stream 8 bytes in. On success the
    ''' stream is left at the end of ftyp.
    ''' </summary>
    Public Function ReadFileType(ByRef f As System.IO.FileStream, ByRef AFType As AtomFileType) As Boolean
        Dim ah As AtomHeader = ReadAtomHeader(f)
        Dim bytesLeft As UInteger = 0
        If (ah.Name <> "ftyp") Then Return False
        With AFType
            .MajorBrand = ReadString(f, 4)
            .MajorBrandVersion = ReadUInt32(f)
            ' Whatever follows the 8-byte header, 4-byte brand and 4-byte version is the brand
            ' list: a 32-byte ftyp gives 32 - 8 - 8 = 16 bytes.
            bytesLeft = (ah.Length - Common.AtomHeaderLength) - 8
            .CompatibleBrands = ReadString(f, bytesLeft)
        End With
        ah = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Lists the names of the atoms from the current position to the end of the file, one level
    ''' deep only; called after ReadFileType, it does not include ftyp itself. No atoms gives an
    ''' empty array.
    ''' </summary>
    Public Function EnumerateRootAtoms(ByRef f As System.IO.FileStream) As String()
        Dim ah As AtomHeader
        Dim a As New ArrayList
        While (f.Position < f.Length)
            ah = PeekAtomHeader(f)
            a.Add(ah.Name)
            AdvancePastAtom(f, ah)
        End While
        Dim s(a.Count - 1) As String
        a.CopyTo(s)
        a = Nothing
        ah = Nothing
        Return s
    End Function

    ''' <summary>
    ''' Lists the direct children of the atom named by a dotted path such as ITunesAtomPath, each as
    ''' that path plus a period and the child's name; the recursive overload walks the whole file.
    ''' </summary>
    Public Function EnumerateAtoms(ByRef f As System.IO.FileStream, ByVal AtomPath As String) As String()
        Dim Arr As New ArrayList
        Dim AtomParts As String() = AtomPath.Split(New Char() {"."c})
        Dim AtomPartIdx As UInteger = 0
        Dim b As Boolean
        Dim l As UInteger = f.Length
        EnumerateAtoms(f, Arr, AtomParts, AtomPartIdx, False, l, b)
        Dim s(Arr.Count - 1) As String
        Arr.CopyTo(s)
        Arr = Nothing
        Return s
    End Function

    ''' <summary>
    ''' Same walk as EnumerateAtoms but collects AtomInfo records carrying each child's offset and
    ''' length, which the ReadDataAtom functions need to seek back to it.
    ''' </summary>
    Public Function EnumerateAtomsEx(ByRef f As System.IO.FileStream, ByVal AtomPath As String) As AtomInfo()
        Dim Arr As New ArrayList
        Dim AtomParts As String() = AtomPath.Split(New Char() {"."c})
        Dim AtomPartIdx As UInteger = 0
        Dim b As Boolean
        Dim l As UInteger = f.Length
        EnumerateAtoms(f, Arr, AtomParts, AtomPartIdx, True, l, b)
        Dim ai(Arr.Count - 1) As AtomInfo
        Arr.CopyTo(ai)
        Arr = Nothing
        Return ai
    End Function

    ''' <summary>
    ''' Walks the atoms between the current position and Length. AtomPathPart indexes the next path
    ''' part to find. While parts remain, matching atoms are entered and searched recursively and
    ''' other atoms are skipped; once all parts match, every atom at that level goes into AtomList.
    ''' AtomPathPart is raised before each recursive call and lowered after it, so it is unchanged
    ''' on return.
    ''' </summary>
    Public Sub EnumerateAtoms(ByRef f As System.IO.FileStream, ByRef AtomList As ArrayList, ByRef AtomPathParts As String(), ByRef AtomPathPart As UInteger, ByVal Ex As Boolean, ByVal Length As UInteger, ByRef bDone As Boolean)
        Dim len As UInteger
        Dim h As AtomHeader
        ' The parts matched so far, so inside ilst of moov.udta.meta.ilst it is the whole path.
        Dim ParentPath As String = String.Join(".", AtomPathParts, 0, CInt(AtomPathPart))
        Dim bFound As Boolean = False
        Debug.WriteLine("Enumerate Atoms Starting: " & f.Position & " Ending: " & Length)

        While (f.Position < Length)
            h = PeekAtomHeader(f)

            'a part of the path is still to be found
            If (AtomPathPart < AtomPathParts.Length) Then
                If (h.Name = AtomPathParts(AtomPathPart)) Then
                    Debug.WriteLine("Match: " & h.Name & " starts: " & f.Position & " ends: " & (f.Position + h.Length))
                    ' Last part matched: list this atom's children, bounded by its end offset
                    ' h.Position + h.Length.
                    If (AtomPathPart = (AtomPathParts.Length - 1)) Then
                        'we found our atom
                        AtomPathPart += 1
                        AdvanceIntoAtom(f, h.Name)
                        len = h.Position + h.Length
                        ' The literal False is passed for bDone, so the inner call's flag is
                        ' discarded; this level reports the find through its own bDone.
                        EnumerateAtoms(f, AtomList, AtomPathParts, AtomPathPart, Ex, len, False)
                        AtomPathPart -= 1
                        ' The loop continues afterwards, so a later sibling with the same name is
                        ' listed too.
                        bDone = True
                    Else
                        AtomPathPart += 1
                        AdvanceIntoAtom(f, h.Name)
                        If (h.Name = "meta") Then
                            bFound = False
                            'drop back a bit
                            len = f.Position + h.Length - 12
                            EnumerateAtoms(f, AtomList, AtomPathParts, AtomPathPart, Ex, len, bFound)
                            AtomPathPart -= 1
                            ' Once a deeper level reports the target found, the rest of this
                            ' container is not scanned.
                            If (bFound) Then Exit Sub
                        Else
                            bFound = False
                            len = h.Position + h.Length
                            EnumerateAtoms(f, AtomList, AtomPathParts, AtomPathPart, Ex, len, bFound)
                            AtomPathPart -= 1
                            If (bFound) Then Exit Sub
                        End If

                    End If
                Else
                    ' The stream is still at this atom's start because its header was only peeked,
                    ' so the skip covers the whole atom.
                    AdvancePastAtom(f, h)
                End If
            Else
                ' Every atom at the target level is recorded, whatever its name.
                If (Ex) Then
                    Debug.WriteLine("name: " & h.Name & " starts: " & f.Position & " ends: " & (h.Length + f.Position) & " parent ends: " & Length)
                    Dim ai As AtomInfo = New AtomInfo
                    With ai
                        .FileName = f.Name
                        .Name = h.Name
                        .FullName = ParentPath & "." & h.Name
                        ' Position is the offset of the child's own header, and Length includes
                        ' that header.
                        .Position = h.Position
                        .Length = h.Length
                        .Parent = ParentPath
                    End With 'ai
                    AtomList.Add(ai)
                    ai = Nothing
                Else
                    AtomList.Add(ParentPath & "." & h.Name)
                End If
                AdvancePastAtom(f, h)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Assumes the stream is at the atom's header. meta carries 4 bytes of version and flags after
    ''' its 8-byte header, so reaching its first child takes 12 bytes; other atoms take 8.
    ''' </summary>
    Public Sub AdvanceIntoAtom(ByRef f As System.IO.FileStream, ByVal atom As String)
        Select Case atom
            Case "meta"
                f.Seek(12, IO.SeekOrigin.Current)
            Case Else
                f.Seek(Common.AtomHeaderLength, IO.SeekOrigin.Current)
        End Select
    End Sub

    ''' <summary>
    ''' Assumes the stream is at this atom's start. A size under 8, such as 0, which the format uses
    ''' for an atom running to end of file, seeks to the end and so ends every enumeration loop.
    ''' Without this, a size of 0 would not move the stream and the loop would repeat forever.
    ''' </summary>
    Public Sub AdvancePastAtom(ByRef f As System.IO.FileStream, ByRef header As AtomHeader)
        If (header.Length < Common.AtomHeaderLength) Then
            f.Seek(0, IO.SeekOrigin.End)
        Else
            f.Seek(header.Length, IO.SeekOrigin.Current)
        End If
    End Sub

    ''' <summary>
    ''' Atom is an item from ilst, and its value sits in the first child, a data atom. The first two
    ''' seeks skip the item header. ReadAtomHeader then reads the data header, and ReadUInt32 plus
    ''' Seek(4) pass the next 8 bytes, leaving the stream at the payload.
    ''' </summary>
    Public Function ReadDataAtomString(ByRef f As System.IO.FileStream, ByVal Atom As AtomInfo) As String
        Dim flags As UInteger = 0
        Dim header As AtomHeader
        Dim value As String

        Dim len As UInteger = 0
        f.Seek(Atom.Position, System.IO.SeekOrigin.Begin)
        f.Seek(Common.AtomHeaderLength, IO.SeekOrigin.Current)

        header = Common.ReadAtomHeader(f)
        flags = Common.ReadUInt32(f)
        f.Seek(4, IO.SeekOrigin.Current)
        ' The data atom size less its 16 bytes of header, flags and skipped bytes: a 29-byte data
        ' atom holds 13 bytes of text.
        len = header.Length - 16

        value = ReadString(f, len)
        header = Nothing
        Return value
    End Function

    ''' <summary>
    ''' Same layout as ReadDataAtomString; returns the first 4 payload bytes as a big-endian
    ''' integer.
    ''' </summary>
    Public Function ReadDataAtomUInt32(ByRef f As System.IO.FileStream, ByVal Atom As AtomInfo) As UInteger
        Dim flags As UInteger = 0
        Dim header As AtomHeader
        Dim value As UInteger

        f.Seek(Atom.Position, System.IO.SeekOrigin.Begin)
        f.Seek(Common.AtomHeaderLength, IO.SeekOrigin.Current)

        header = Common.ReadAtomHeader(f)
        flags = Common.ReadUInt32(f)
        f.Seek(4, IO.SeekOrigin.Current)

        value = ReadUInt32(f)
        Return value
    End Function

    ''' <summary>
    ''' Returns the first payload byte of the item's data atom.
    ''' </summary>
    Public Function ReadDataAtomByte(ByRef f As System.IO.FileStream, ByRef atom As AtomInfo) As Byte
        Dim flags As UInteger = 0
        Dim header As AtomHeader
        Dim value As Byte

        f.Seek(atom.Position, System.IO.SeekOrigin.Begin)
        f.Seek(Common.AtomHeaderLength, IO.SeekOrigin.Current)

        header = Common.ReadAtomHeader(f)
        flags = Common.ReadUInt32(f)
        f.Seek(4, IO.SeekOrigin.Current)
        value = ReadByte(f)
        Return value
    End Function


    ''' <summary>
    ''' Skipping 7 after the flags passes 4 bytes and payload bytes 0 to 2. TrackNum is therefore
    ''' payload byte 3, and after one more skipped byte TrackCount is byte 5. These are the low
    ''' bytes of the 16-bit big-endian values at payload offsets 2 and 4, so values above 255 keep
    ''' only their low byte.
    ''' </summary>
    Public Sub ReadDataAtomTrackNumber(ByRef f As System.IO.FileStream, ByRef atom As AtomInfo, ByRef TrackNum As Byte, ByRef TrackCount As Byte)
        Dim flags As UInteger = 0
        Dim header As AtomHeader

        f.Seek(atom.Position, System.IO.SeekOrigin.Begin)
        f.Seek(Common.AtomHeaderLength, IO.SeekOrigin.Current)

        header = Common.ReadAtomHeader(f)
        flags = Common.ReadUInt32(f)
        f.Seek(7, IO.SeekOrigin.Current)
        TrackNum = ReadByte(f)
        f.Seek(1, IO.SeekOrigin.Current)
        TrackCount = ReadByte(f)
    End Sub

    ''' <summary>
    ''' A covr item may hold several data atoms, one per picture. The loop reads them in turn until
    ''' the item ends at atom.Position + atom.Length, decoding each payload with Image.FromStream.
    ''' It relies on each data atom's size to land on the next one.
    ''' </summary>
    Public Function ReadDataAtomImage(ByRef f As System.IO.FileStream, ByRef atom As AtomInfo) As ArtworkCollection
        Dim flags As UInteger = 0
        Dim header As AtomHeader
        Dim CoverEnd As UInteger = atom.Position + atom.Length
        Dim artwork As ArtworkCollection
        Dim len As UInteger = 0
        Dim img As Image
        Dim data() As Byte
        Dim ms As IO.MemoryStream
        artwork = New ArtworkCollection
        f.Seek(atom.Position, System.IO.SeekOrigin.Begin)
        Debug.WriteLine("Covr atom starts: " & f.Position)
        Debug.WriteLine("Covr atom length: " & atom.Length)
        f.Seek(Common.AtomHeaderLength, IO.SeekOrigin.Current)
        While (f.Position < CoverEnd)
            header = Common.ReadAtomHeader(f)
            flags = Common.ReadUInt32(f)
            f.Seek(4, IO.SeekOrigin.Current)
            ' Picture bytes are the data atom size less 16, then clamped to the bytes left in the
            ' file.
            len = header.Length - 16
            Debug.WriteLine("Ending Position: " & len + f.Position)
            len = BoundToRemaining(f, len)
            ReDim data(len - 1)
            f.Read(data, 0, len)
            ' The MemoryStream is dropped, not closed; Image.FromStream needs its stream to stay
            ' open while the image is used.
            ms = New IO.MemoryStream(data)
            img = Image.FromStream(ms)
            artwork.Add(img)
            ms = Nothing
            data = Nothing
        End While
        Return artwork
    End Function

    ''' <summary>
    ''' Returns the raw payload of the item's first data atom without decoding it; its length is the
    ''' data atom size less 16, clamped to the end of the file.
    ''' </summary>
    Public Function ReadDataAtomArtworkCollection(ByRef f As System.IO.FileStream, ByRef atom As AtomInfo) As Byte()
        Dim flags As UInteger = 0
        Dim header As AtomHeader
        Dim data() As Byte
        Dim len As UInteger = 0
        f.Seek(atom.Position, System.IO.SeekOrigin.Begin)
        f.Seek(Common.AtomHeaderLength, IO.SeekOrigin.Current)

        header = Common.ReadAtomHeader(f)
        Debug.WriteLine(f.Position + (header.Length - Common.AtomHeaderLength))
        flags = Common.ReadUInt32(f)
        f.Seek(4, IO.SeekOrigin.Current)
        len = header.Length - 16
        Debug.WriteLine(len + f.Position)
        len = BoundToRemaining(f, len)
        ReDim data(len - 1)
        f.Read(data, 0, len)
        Return data
    End Function

    Public Function ReadDataAtomGenreID(ByRef f As System.IO.FileStream, ByRef atom As AtomInfo) As Byte
        Dim header As AtomHeader
        Dim genreID(0) As Byte

        f.Seek(atom.Position, System.IO.SeekOrigin.Begin)
        f.Seek(Common.AtomHeaderLength, IO.SeekOrigin.Current)

        header = Common.ReadAtomHeader(f)
        ' Passes 4 flag bytes, 4 more bytes and payload byte 0, so the byte read is payload byte
        ' 1, the low byte of the 16-bit big-endian value at payload offset 0.
        f.Seek(9, IO.SeekOrigin.Current)
        f.Read(genreID, 0, 1)
        header = Nothing
        Return genreID(0)
    End Function

End Module
