' Stand-in for MiscUtil's BigEndianBitConverter, which no registry here serves:
' only the members that MetaAtomLib calls.
Namespace MiscUtil.Conversion
    Public Class BigEndianBitConverter
        Public Function ToUInt32(ByVal value As Byte(), ByVal startIndex As Integer) As UInteger
            Dim r As UInteger = 0
            For i As Integer = startIndex To startIndex + 3
                r = (r << 8) Or value(i)
            Next
            Return r
        End Function
    End Class
End Namespace
