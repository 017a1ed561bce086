Namespace GBPlatform
    ''' <summary>
    ''' Capture handling byte: 0 upload in real time, 1 store.
    ''' </summary>
    Public Enum EnumSaveFlag As Byte
        实时上传 = 0
        保存 = 1
    End Enum
End Namespace
