' Packs the load-person count and pilaoGate into two bytes, in that order, with each value written
' as-is.
Imports WindowsControlLibrary.GBPlatform

Namespace GBPlatform
Public Class ClassGBVideoAnalysisAlertSet
    Public Property loadPersonCount As Byte
    Public Property pilaoGate As Byte
    Public Function ToBytes() As Byte()
        Dim res(1) As Byte
        Dim i As Integer = 0
        res(i) = loadPersonCount
        i += 1
        res(i) = pilaoGate
        Return res
    End Function
End Class

End Namespace
