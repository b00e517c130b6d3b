''' <summary>
''' An atom's header as ReadAtomHeader reads it: the 4-character name, the big-endian size, and the
''' stream offset where the header starts.
''' </summary>
Public Class AtomHeader
    Private m_Name As String
    Private m_Length As ULong
    Private m_Position As ULong
    Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Includes the 8 header bytes, so Position + Length is the next atom's offset.
    ''' </summary>
    Property Length() As ULong
        Get
            Return m_Length
        End Get
        Set(ByVal Value As ULong)
            m_Length = Value
        End Set
    End Property

    Property Position() As ULong
        Get
            Return m_Position
        End Get
        Set(ByVal Value As ULong)
            m_Position = Value
        End Set
    End Property
End Class
