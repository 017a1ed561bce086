Namespace Global.ClassLibraryGB
    Public Module ModulePublic
        Public M1 As UInteger = 10000000
        Public IA1 As UInteger = 20000000
        Public IC1 As UInteger = 30000000

        ''' <summary>
        ''' XOR-masks data in place with bytes taken from a 32-bit recurrence seeded by key, with 0
        ''' treated as 1; running it again with the same key restores the input.
        ''' </summary>
        Public Sub encrypt(ByVal key As UInteger, ByVal data() As Byte)
            If data Is Nothing Then Exit Sub
            Dim k As ULong = key
            If k = 0 Then k = 1
            For i As Integer = 0 To data.Length - 1
                k = (CULng(IA1) * (k Mod M1) + IC1) And &HFFFFFFFFUL
                data(i) = data(i) Xor CByte((k >> 20) And &HFFUL)
            Next
        End Sub
    End Module
End Namespace
