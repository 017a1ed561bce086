''' <summary>Big-endian words, BCD and concatenation, for building and checking protocol frames in the tests.</summary>
Public Module WireBytes
    Public Function BcdBytes(ByVal s As String) As Byte()
        ' Each two-character slice is read as one hex byte, so "1234" gives {&H12, &H34}; an odd
        ' trailing character is dropped by the integer division.
        Return Enumerable.Range(0, s.Length \ 2).Select(Function(i) Convert.ToByte(s.Substring(2 * i, 2), 16)).ToArray
    End Function

    Public Function WordBytes(ByVal v As Integer) As Byte()
        ' High byte first and masked, so 300 gives {1, 44} and bits above sixteen are discarded.
        Return New Byte() {CByte((v >> 8) And &HFF), CByte(v And &HFF)}
    End Function

    ''' <summary>
    ''' Same order as WordBytes, keeping only the low 32 bits.
    ''' </summary>
    Public Function DWordBytes(ByVal v As Long) As Byte()
        Return New Byte() {CByte((v >> 24) And &HFF), CByte((v >> 16) And &HFF), CByte((v >> 8) And &HFF), CByte(v And &HFF)}
    End Function

    ''' <summary>
    ''' Parts are appended in argument order.
    ''' </summary>
    Public Function CatBytes(ParamArray parts()() As Byte) As Byte()
        Dim r As New List(Of Byte)
        For Each p In parts
            r.AddRange(p)
        Next
        Return r.ToArray
    End Function
End Module
