Namespace GBPlatform
''' <summary>
''' Five message-display flags packed into bits D0 to D4 of one byte, with D5 to D7 reserved.
''' </summary>
Public Class ClassGBTextMsgFlag


    'D0	0 紧急	1 紧急（传感器故障或CAN通信失效时D0=1，非传感器故障时D0=0） 0 普通
    '
    'D1	1 是否是电话号码 1 是电话号码 0 是特定代码信息
    '
    'D2	2 消息送显	1 终端显示器显示 0 不显示
    '
    'D3	3 “终端TTS播读	1 终端TTS播读 0 不播读
    '
    'D4	4 “广告屏”显示	1 终端“广告屏”显示 0 不显示
    '
    'D5——D7	5——7 预留

    Public Function FromByte(ByVal b As Byte) As Boolean
        Try
            Dim ts = 0
            With Me
                ' Each step shifts the next bit down and masks it, and And 7 keeps the shift
                ' within a byte. For example, b = 5 sets 紧急 and 终端显示器显示 to 1 and the other three
                ' flags to 0.
                .紧急 = (b >> (ts And 7)) And &H1
                ts += 1
                .isPhoneNum = (b >> (ts And 7)) And &H1
                ts += 1
                .终端显示器显示 = (b >> (ts And 7)) And &H1
                ts += 1
                .终端TTS播报 = (b >> (ts And 7)) And &H1
                ts += 1
                .广告屏显示 = (b >> (ts And 7)) And &H1
            End With
            Return True
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTextMsgFlag_FromByte")
        End Try
        Return False
    End Function
    Public Function ToByte() As Byte
        Try
            Dim ts = 0
            With Me
                ' Adds each flag times its bit weight, so a flag of 1 sets that bit. For example,
                ' 紧急 = 1 and 终端TTS播报 = 1 give 1 + 8 = 9.
                ToByte += .紧急 * (2 ^ ts)
                ts += 1
                ToByte += .isPhoneNum * (2 ^ ts)
                ts += 1
                ToByte += .终端显示器显示 * (2 ^ ts)
                ts += 1
                ToByte += .终端TTS播报 * (2 ^ ts)
                ts += 1
                ToByte += .广告屏显示 * (2 ^ ts)
            End With
            Return ToByte
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTextMsgFlag_ToByte")
        End Try
        ' On failure it returns Nothing, which for a Byte is 0.
        Return Nothing
    End Function
    Property 广告屏显示 As EnumGBEnableState
    Property 终端TTS播报 As EnumGBEnableState
    Property 终端显示器显示 As EnumGBEnableState
    Property 紧急 As EnumGBEnableState
    Property isPhoneNum As EnumGBEnableState

End Class
End Namespace
