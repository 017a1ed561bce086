''' 用于存放taxiCallAck的短信内容，超时重发使用也在此进行
Public Class ClassTaxiCallAckSms
    ''' <summary>
    ''' Set from Now when the instance is constructed, so it holds the construction time unless a
    ''' caller overwrites it.
    ''' </summary>
    Public Property createDate As DateTime = Now
    ''消息来源
    Public Property callSrc As EnumAccessDeviceType
    ''发给手机的消息
    Public Property sendSms As String

    ''5字节消息SN
    Public Property sn As Integer

    ''呼叫的手机号
    Public Property callPhone As String


    ''' <summary>
    ''' The four ack-prefixed values are plain strings stored as given, with no format checks, and
    ''' stay Nothing until assigned.
    ''' </summary>
    Public Property ackTid As String
    Public Property ackVno As String
    Public Property ackDriverPhone As String
    Public Property ackAddr As String

    ''' <summary>
    ''' companyName and companyID are separate properties, so setting one never updates the other.
    ''' </summary>
    Public Property companyName As String

    ''-1失败 0失败需要弹出窗口 1成功
    Public Property result() As Voice.EnumVoiceCmdResult
    ''数据库的操作状态
    Public Property oprState As EnumDatabaseOprState

    ''SIP的会话ID
    Public Property callId As UInt16
    ''生成对应的公司
    Public Property companyID As String


End Class
