' Turns the real-time transfer request into a playback request. The base message is produced
' first, then 15 bytes are appended for storage type, playback mode, speed, and the start and end
' times as 6-byte BCD values.
Namespace GBPlatform
Public Class ClassGBVideoRecordPlaybackReq
    Inherits ClassGBAVRealTransReq
    ' 根据Video资源列表查询结果中的记录方式播放，部标文档2.04-8.1.11

    Public Property memoryType As EnumGBVideoResourceMemoryType

    ''' <summary>
    '回放控制
    ''' </summary>
    Public Property playBackMode As EnumGBVideoPlayBackMode
    ''' <summary>
    '快进或者快退倍数
    ''' </summary>
    Public Property playSpeed As EnumGBVideoPlaySpeed
    ''' <summary>
    '拖动回放位置
    ''' </summary>
    Public Property startTime As Date = Now
    Public Property endTime As Date = Now

    Public Overrides Function ToBytes() As Byte()
        Dim index As Int32
        Dim bytes() As Byte = MyBase.ToBytes()
        index = bytes.Length
        ' ReDim to Length + 14 adds 15 slots (3 codes + 2 × 6 BCD); with a 16-byte base the result
        ' is 31 bytes.
        ReDim Preserve bytes(0 To bytes.Length + 14)

        bytes(index) = memoryType
        index += 1

        bytes(index) = playBackMode
        index += 1

        bytes(index) = playSpeed
        index += 1

        Dim tmpBytes() As Byte = ConvertDateToBcd(startTime)
        Array.Copy(tmpBytes, 0, bytes, index, tmpBytes.Length)
        index += tmpBytes.Length

        tmpBytes = ConvertDateToBcd(endTime)
        Array.Copy(tmpBytes, 0, bytes, index, tmpBytes.Length)
        index += tmpBytes.Length

        Return bytes
    End Function

End Class
End Namespace
