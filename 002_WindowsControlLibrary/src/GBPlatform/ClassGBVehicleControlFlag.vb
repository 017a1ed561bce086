' Maps the vehicle door lock state to and from bit 0 of a control byte.
Imports WindowsControlLibrary.GBPlatform

Namespace GBPlatform
Public Class ClassGBVehicleControlFlag
    Enum 车门控制 As Byte
        车门解锁 = 0
        车门加锁
    End Enum
    Public Property Door As 车门控制
    Public Function ToByte() As Byte
        Dim res As Byte
        Try
            With Me
                Dim j As Integer = 0
                ' 2 ^ j is a Double, so the product is converted back to Byte. With j = 0, 车门加锁
                ' (1) gives 1 and 车门解锁 (0) gives 0.
                res = CType(.Door, Byte) * (2 ^ j)
                j += 1
            End With
            Return res
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetControlFlag_ToByte")
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns True once Door is set, and the other seven bits of the input are ignored. Any
    ''' exception is logged and turned into False.
    ''' </summary>
    Public Function FromByte(ByVal controlFlag As Byte) As Boolean
        Try
            With Me
                Dim j As Integer = 0
                ' Door takes the byte shifted by j = 0 under mask &H1, so only bit 0 of the
                ' input reaches Door.
                .Door = CType((controlFlag >> j) And &H1, Byte)
                j += 1
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGBVehicleControlFlag_FromByte")
        End Try
        Return False
    End Function
End Class

End Namespace
