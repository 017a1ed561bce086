Namespace GBPlatform
    ''' <summary>
    ''' Audio and video codec codes with gaps: 1 to 9, then AAC at 19, and H264 and H265 at 98 and
    ''' 99.
    ''' </summary>
    Public Enum EnumGBAvEncodeType As Byte
        G721 = 1
        G722 = 2
        G723 = 3
        G728 = 4
        G729 = 5
        G711A = 6
        G711U = 7
        G726 = 8
        G729A = 9
        AAC = 19
        H264 = 98
        H265 = 99
    End Enum
End Namespace
