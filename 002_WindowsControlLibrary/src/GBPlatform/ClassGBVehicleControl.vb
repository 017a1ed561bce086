' Wraps the vehicle control flag byte together with a serial number, reading and writing that byte
' through ClassGBVehicleControlFlag.
Imports WindowsControlLibrary.GBPlatform

Namespace GBPlatform
Public Class ClassGBVehicleControl
    Public Property SerialNo As UShort

    Public Property ControlFlag As ClassGBVehicleControlFlag = New ClassGBVehicleControlFlag
    ''' <summary>
    ''' Only body(0) is read, and SerialNo is left untouched. An empty body throws, which is logged
    ''' and reported as False.
    ''' </summary>
    Public Function FromBytes(ByVal body As Byte()) As Boolean
        Try
            With Me
                .ControlFlag.FromByte(body(0))
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGBVehicleControl_FromBytes")
        End Try
        Return False
    End Function
    Public Function ToByte() As Byte
        Try
            Return ControlFlag.ToByte()
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassGBVehicleControl_ToByte")
        End Try
        ' Nothing for a Byte is 0, so a failure yields a zero byte.
        Return Nothing
    End Function
End Class

End Namespace
