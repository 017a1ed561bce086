Namespace GBPlatform
    ''' <summary>
    ''' UShort message type IDs for the link between platforms. Each DOWN_ code is its UP_
    ''' counterpart with 0x8000 set, e.g. UP_CONNECT_REQ 0x1001 and DOWN_CONNECT_REQ 0x9001;
    ''' DOWN_TOTAL_RECV_BACK_MSG has no UP_ twin.
    ''' </summary>
    Public Enum GBUpPlatFormDataType As UShort
        UP_CONNECT_REQ = &H1001
        UP_CONNECT_RSP = &H1002
        UP_DISCONNECT_Req = &H1003
        UP_DISCONNECT_RSP = &H1004
        UP_LINKTEST_REQ = &H1005
        UP_LINKTEST_RSP = &H1006
        UP_DISCONNECT_INFOR = &H1007
        UP_CLOSELINK_INFORM = &H1008
        DOWN_CONNECT_REQ = &H9001
        DOWN_CONNECT_RSP = &H9002
        DOWN_DISCONNECT_Req = &H9003
        DOWN_DISCONNECT_RSP = &H9004
        DOWN_LINKTEST_REQ = &H9005
        DOWN_LINKTEST_RSP = &H9006
        DOWN_DISCONNECT_INFORM = &H9007
        DOWN_CLOSELINK_INFORM = &H9008
        DOWN_TOTAL_RECV_BACK_MSG = &H9101
        ''' <summary>
        ''' From here the group IDs step by 0x100 with a zero low byte, while the link-management
        ''' IDs above use low bytes 01 to 08.
        ''' </summary>
        UP_EXG_MSG = &H1200
        UP_PLATFORM_MSG = &H1300
        UP_WARN_MSG = &H1400
        UP_CTRL_MSG = &H1500
        UP_BASE_MSG = &H1600
        DOWN_EXG_MSG = &H9200
        DOWN_PLATFORM_MSG = &H9300
        DOWN_WARN_MSG = &H9400
        DOWN_CTRL_MSG = &H9500
        DOWN_BASE_MSG = &H9600
        ''' <summary>
        ''' Video groups continue the 0x100 steps, from 0x1700/0x9700 to 0x1B00/0x9B00.
        ''' </summary>
        Up_Authorize_Msg_video = &H1700
        Down_Authorize_Msg_video = &H9700
        Up_RealVideo_Msg_video = &H1800
        Down_RealVideo_Msg_video = &H9800
        Up_Search_Msg_video = &H1900
        Down_Search_Msg_video = &H9900
        Up_Playback_Msg_video = &H1A00
        Down_Playback_Msg_video = &H9A00
        Up_Download_Msg_video = &H1B00
        Down_Download_Msg_video = &H9B00
    End Enum
End Namespace
