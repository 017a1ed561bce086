''' <summary>
''' Holds one voice call: the caller, call ID and raw call data, the source and channel, the
''' company, the acknowledging vehicle, driver and terminal, and the command result.
''' </summary>
Public Class ClassTaxiVoiceCallRecord
    Public Property sn As Integer
    Public Property callPhone As String = ""
    Public Property callId As UShort
    Public Property callDate As Date = Now
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so reading its length is valid before any data
    ''' is assigned.
    ''' </summary>
    Public Property callData As Byte() = {}
    Public Property callResult As Boolean
    Public Property callSrc As EnumAccessDeviceType
    Public Property callChannel As Byte
    Public Property companyID As String = ""
    Public Property companyName As String = ""
    Public Property createDate As Date = Now
    Public Property ackVno As String = ""
    Public Property ackDriverPhone As String = ""
    Public Property ackTid As String = ""
    Public Property ackAddr As String = ""
    Public Property AckDate As Date = Now
    Public Property sendSms As String = ""
    Public Property result As Voice.EnumVoiceCmdResult
End Class
