Namespace GBPlatform
    Public Class ClassGBPositionAlert
        Private Value As UInteger

        ''' <summary>
        ''' Keeps only the low 32 bits, so &amp;H100000005 stores 5. Always returns True.
        ''' </summary>
        Public Function FromInt(ByVal v As Long) As Boolean
            Value = CUInt(v And &HFFFFFFFFL)
            Return True
        End Function

        Public Function ToInt() As UInteger
            Return Value
        End Function

        Public Overrides Function ToString() As String
            Return Value.ToString
        End Function

        Public Function ToStringTrace() As String
            ' Binary digits padded to 32 places, so 5 gives 29 zeros followed by 101.
            Return Convert.ToString(CLng(Value), 2).PadLeft(32, "0"c)
        End Function
    End Class
End Namespace
