''' <summary>
''' Holds what ReadFileType decodes from a file's ftyp atom; Atom fills a new one on each GetAtoms
''' call.
''' </summary>
Public Class AtomFileType
    Private m_MajorBrand As String
    Private m_MajorBrandVersion As UInteger
    ''' <summary>
    ''' All compatible brands as one UTF-8 string of 4-character codes run together, so 16 bytes
    ''' give four brands.
    ''' </summary>
    Private m_CompatibleBrands As String

    Property MajorBrand() As String
        Get
            Return m_MajorBrand
        End Get
        Set(ByVal Value As String)
            m_MajorBrand = Value
        End Set
    End Property

    Property MajorBrandVersion() As UInteger
        Get
            Return m_MajorBrandVersion
        End Get
        Set(ByVal Value As UInteger)
            m_MajorBrandVersion = Value
        End Set
    End Property

    Property CompatibleBrands() As String
        Get
            Return m_CompatibleBrands
        End Get
        Set(ByVal Value As String)
            m_CompatibleBrands = Value
        End Set
    End Property
End Class
