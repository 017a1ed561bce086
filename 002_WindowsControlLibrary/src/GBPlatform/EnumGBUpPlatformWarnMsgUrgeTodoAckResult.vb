Namespace GBPlatform
    ''' <summary>
    ''' Handling state: 0 in progress, 1 done, 2 ignored, 3 later.
    ''' </summary>
    Public Enum EnumGBUpPlatformWarnMsgUrgeTodoAckResult As Byte
        处理中 = 0
        已处理完毕 = 1
        不作处理 = 2
        将来处理 = 3
    End Enum
End Namespace
