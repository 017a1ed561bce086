' Holds one audio/video channel mapping and packs it into a fixed four-byte record: physical ID,
' logical ID, channel type, then PTZ flag.
Imports WindowsControlLibrary.GBPlatform

Namespace GBPlatform
Public Class ClassGBAVChannelMap
    Public Property physicalChannelID As Byte
    Public Property logicChannelID As EnumGBAVLogicalChannelID
    Public Property channelType As EnumGBVideoChannelType
    Public Property isConnectPTZ As EnumGBIsConnect
    Public Function ToBytes() As Byte()
        ' Upper bound 3 gives four elements, and each enum value is narrowed to one byte, so its
        ' numeric value must fit 0 to 255.
        Dim result(3) As Byte
        Dim j As Integer = 0
        result(j) = physicalChannelID
        j += 1
        result(j) = logicChannelID
        j += 1
        result(j) = channelType
        j += 1
        result(j) = isConnectPTZ
        j += 1

        Return result
    End Function
End Class

End Namespace
