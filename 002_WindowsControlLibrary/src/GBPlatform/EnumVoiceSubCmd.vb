Namespace GBPlatform
    ''' <summary>
    ''' Intercom sub-commands 0 to 12 with no gaps; codes 1 to 5 are named as error reports for
    ''' their operations.
    ''' </summary>
    Public Enum EnumVoiceSubCmd As Byte
        对讲参数上传 = 0
        建立连接_错误 = 1
        打开关闭对讲_错误 = 2
        设置监听_错误 = 3
        连接断开_错误 = 4
        通过TCP连接参数上报_错误 = 5
        禁止呼入 = 6
        对讲参数查询 = 7
        打开关闭对讲 = 8
        修改频道号 = 9
        修改IPport = 10
        锁定频道 = 11
        监听频道 = 12
    End Enum
End Namespace
