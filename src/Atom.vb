''' <summary>
''' Opens the file named by FileName anew on each GetAtoms call and decodes its leading ftyp atom
''' into m_FTYP. It then lists atom names through Common: either the root atoms after ftyp, or the
''' children of a dotted atom path given as full paths. A file whose first atom is not ftyp raises
''' error 1 instead.
''' </summary>
Public Class Atom

    Private m_FileName As String
    Private m_FTYP As AtomFileType

    Public Sub New()

    End Sub

    Public Sub New(ByVal MediaFile As String)
        m_FileName = MediaFile
    End Sub

    Public Function GetAtoms() As String()
        Dim s(0) As String
        Dim f As New System.IO.FileStream(m_FileName, IO.FileMode.Open, IO.FileAccess.Read)
        m_FTYP = New AtomFileType
        ' ReadFileType leaves the stream at the end of ftyp, so enumeration starts at the next
        ' root atom.
        If (ReadFileType(f, m_FTYP)) Then
            s = EnumerateRootAtoms(f)
        Else
            f.Close()
            Err.Raise(1, Me.ToString(), "Invalid media file specified, no 'ftyp' atom present.")
        End If
        f.Close()
        f = Nothing
        Return s
    End Function

    Public Function GetAtoms(ByVal AtomPath As String) As String()
        Dim s(0) As String
        Dim f As New System.IO.FileStream(m_FileName, IO.FileMode.Open, IO.FileAccess.Read)
        m_FTYP = New AtomFileType
        If (ReadFileType(f, m_FTYP)) Then
            s = EnumerateAtoms(f, AtomPath)
        Else
            f.Close()
            Err.Raise(1, Me.ToString(), "Invalid media file specified, no 'ftyp' atom present.")
        End If
        f.Close()
        f = Nothing
        Return s
    End Function

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal Value As String)
            m_FileName = Value
        End Set
    End Property
End Class
