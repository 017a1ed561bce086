' Tracks sent vehicle control commands in a synchronized hashtable keyed by their UShort serial
' number. It also encodes a command's control byte for sending.
Imports WindowsControlLibrary.GBPlatform

Namespace GBPlatform
Public Class ClassVehicleControlManager
    Private vcmList As Hashtable = Hashtable.Synchronized(New Hashtable)

    ''' <summary>
    ''' Returns Nothing when the serial number is not stored.
    ''' </summary>
    Private Function GetOriVehicleControl(ByVal serialNo As UShort) As ClassGBVehicleControl
        Try
            If vcmList.ContainsKey(serialNo) Then
                Return CType(vcmList.Item(serialNo), ClassGBVehicleControl)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetOriVehicleControl")
        End Try
        Return Nothing
    End Function

    Public Sub AddSendCmd(ByVal vc As ClassGBVehicleControl, ByVal serialNo As UShort)
        ' Hashtable.Add throws ArgumentException if the serial number is already stored, so the
        ' earlier entry must be removed first.
        vcmList.Add(serialNo, vc)
    End Sub
    Public Sub RemoveSendCmd(ByVal serialNo As UShort)
        ' Removing a serial number that is not stored does nothing.
        If vcmList.ContainsKey(serialNo) Then
            vcmList.Remove(serialNo)
        End If
    End Sub

    Public Function GetSendCmdByte(ByVal vc As ClassGBVehicleControl) As Byte
        Return vc.ToByte()
    End Function

End Class

End Namespace
