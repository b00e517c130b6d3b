' Prints an .m4a file's root atoms, then each iTunes tag with its value.
Module Program
    Sub Main(ByVal args As String())
        ' Exactly one argument, the file path, is accepted; anything else prints the usage line
        ' and ends.
        If args.Length <> 1 Then
            Console.WriteLine("usage: MetaAtomExample.exe song.m4a")
            Return
        End If
        Try
            ' Root names are listed by Atom alone, before the tag stream below is opened.
            For Each name As String In New Atom(args(0)).GetAtoms()
                Console.WriteLine(name)
            Next
            Using f As New IO.FileStream(args(0), IO.FileMode.Open, IO.FileAccess.Read)
                ' Each AtomInfo gives TagValue where its tag lies, and every tag is read through
                ' the one shared stream.
                For Each tag As AtomInfo In New AtomInfo(args(0)).GetAtoms(ITunesAtomPath)
                    Console.WriteLine(tag.FullName & ": " & TagValue(f, tag))
                Next
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Function TagValue(ByVal f As IO.FileStream, ByVal tag As AtomInfo) As String
        ' The reader is picked by the tag's four-character name; any name not listed here is read
        ' as text.
        Select Case tag.Name
            Case "trkn", "disk"
                Dim n, m As Byte
                ReadDataAtomTrackNumber(f, tag, n, m)
                Return n & "/" & m
            Case "gnre"
                Return ReadDataAtomGenreID(f, tag)
            Case "cpil"
                Return ReadDataAtomByte(f, tag)
            Case "covr"
                Dim artwork As ArtworkCollection = ReadDataAtomImage(f, tag)
                ' Two covers of 3x2 and 5x4 pixels print as "2 image(s) 3x2 5x4".
                Return artwork.Count & " image(s)" & String.Concat(artwork.Cast(Of Drawing.Image).Select(Function(i) " " & i.Width & "x" & i.Height))
            Case Else
                Return ReadDataAtomString(f, tag)
        End Select
    End Function
End Module
