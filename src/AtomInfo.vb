''' <summary>
''' Describes one atom found by enumeration: its name, dotted full path, parent path, start offset
''' and total length. It can also enumerate a file itself. GetAtoms opens FileName, lists the
''' children of the atom at the given dotted path as new AtomInfo objects, and closes the file. The
''' ReadDataAtom functions in Common then seek to each item's Position to read its value.
''' </summary>
Public Class AtomInfo
    Private m_FileName As String
    Private m_AtomPath As String
    Private m_FileType As AtomFileType

    Private m_Name As String
    Private m_FullName As String
    Private m_Parent As String
    Private m_Length As UInteger
    Private m_Position As UInteger

    Public Sub New()

    End Sub
    Public Sub New(ByVal FileName As String)
        m_FileName = FileName

    End Sub

    Public Sub New(ByVal FileName As String, ByVal AtomPath As String)
        m_FileName = FileName
        m_AtomPath = AtomPath
    End Sub

    ''' <summary>
    ''' Unlike Atom.GetAtoms, this makes no ftyp check: the walk starts at offset 0 and ftyp is
    ''' skipped like any atom off the path. FileShare.ReadWrite lets other handles keep the file
    ''' open for writing, and Using closes the file even when enumeration throws.
    ''' </summary>
    Public Function GetAtoms(ByVal AtomPath As String) As AtomInfo()
        Dim a(0) As AtomInfo
        Using f As New System.IO.FileStream(m_FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            a = EnumerateAtomsEx(f, AtomPath)
        End Using
        Return a
    End Function

    Property FileType() As AtomFileType
        Get
            Return m_FileType
        End Get
        Set(ByVal Value As AtomFileType)
            m_FileType = Value
        End Set
    End Property

    Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal Value As String)
            m_FileName = Value
        End Set
    End Property

    Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Property FullName() As String
        Get
            Return m_FullName
        End Get
        Set(ByVal Value As String)
            m_FullName = Value
        End Set
    End Property

    Property Length() As UInteger
        Get
            Return m_Length
        End Get
        Set(ByVal Value As UInteger)
            m_Length = Value
        End Set
    End Property

    Property Parent() As String
        Get
            Return m_Parent
        End Get
        Set(ByVal Value As String)
            m_Parent = Value
        End Set
    End Property

    Property Position() As UInteger
        Get
            Return m_Position
        End Get
        Set(ByVal Value As UInteger)
            m_Position = Value
        End Set
    End Property

End Class
