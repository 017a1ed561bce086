' Turns comma-separated command strings addressed to terminals into typed .NET events, followed by
' one acknowledgement event. BatchCommStr strips semicolons and splits the string on commas. It
' reads the command name, sequence number and terminal id from the first three fields, and
' resolves or builds a ClassTerminalLoginInfo through the optional manager. It then dispatches on
' the parsed EnumCommCmd to at most one Rec… event, whose arguments come from field 3 onward.
' After the dispatch it fills a ClassSendMsg with the terminal id, the chosen AckInfo and the
' sequence number, raises RecCommCmdAck and disposes the message. A dictionary of taxi messages
' keyed by message number sits alongside: the cmdtmsg case adds to it, and callers read or remove
' entries with GetTaxiMsg and RemoveTaxiMsg.
Imports System.Web
Imports System.Data.SqlClient
Imports System.Text

Public Class ClassNormalGate
    ''' <summary>
    ''' Every event below is raised only from BatchCommStr, and its sender argument is the split
    ''' field array, except RecCmdTaxiFeeSet, which passes this instance; handlers wanting the raw
    ''' fields can cast the sender to String().
    ''' </summary>
    Public Delegate Sub RecVoiceAdvEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal advType As WindowsControlLibrary.GBPlatform.EnumAdvType, ByVal advContent As String, ByVal advProperty As String)
    Public Event RecVoiceAdv As RecVoiceAdvEventHandler
    Public Delegate Sub RecNaviRouteEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal routeJsonStr As String, ByVal mml As WindowsControlLibrary.Mapx.MMLine)
    Public Event RecNaviRoute As RecNaviRouteEventHandler
    Public Delegate Sub RecCmdOKNaviEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal lng As Double, ByVal lat As Double)
    Public Event RecCmdOKNavi As RecCmdOKNaviEventHandler
    Public Delegate Sub RecCmdShakeAlertEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal xAlert As Double, ByVal yAlert As Double, ByVal zAlert As Double, ByVal xWarning As Double, ByVal yWarning As Double, ByVal zWarning As Double)
    Public Event RecCmdShakeAlert As RecCmdShakeAlertEventHandler
    Public Delegate Sub RecCmdSetLtIntervalEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal isValideGpsInfo As EnumIsValideGps, ByVal setInterval As Byte, ByVal count As Byte)
    Public Event RecCmdSetLtInterval As RecCmdSetLtIntervalEventHandler
    Public Delegate Sub RecCmdTaxiFeeSetEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal feeSet As ClassTaxiFeeSet)
    Public Event RecCmdTaxiFeeSet As RecCmdTaxiFeeSetEventHandler
    ''' <summary>
    ''' Unlike most events here, this one carries the bare terminal id string rather than a
    ''' ClassTerminalLoginInfo, and the cmdIpt case raises it without going through the login-info
    ''' checks.
    ''' </summary>
    Public Delegate Sub RecCmdIptEventHandler(ByVal o As Object, ByVal tid As String, ByVal lng As Double, ByVal lat As Double)
    Public Event RecCmdIpt As RecCmdIptEventHandler
    Public Delegate Sub RecCommVinfoEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo)
    Public Event RecCommVinfo As RecCommVinfoEventHandler
    Public Delegate Sub RecCommLedAlertEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo)
    Public Event RecCommLedAlert As RecCommLedAlertEventHandler
    Public Delegate Sub RecCommCmdGuaiDianEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal angle As Byte)
    Public Event RecCommCmdGuaiDian As RecCommCmdGuaiDianEventHandler
    ''' <summary>
    ''' Carries no terminal info; the csn argument is the command sequence number from field 1, so a
    ''' handler can match its reply to the request.
    ''' </summary>
    Public Delegate Sub RecCommCmdVehicleEventHandler(ByVal o As Object, ByVal opr As EnumVehicleOpr, ByVal v As ClassVehicleInfo, ByVal csn As Integer)
    Public Event RecCommCmdVehicle As RecCommCmdVehicleEventHandler
    Public Delegate Sub RecCommCmdComOilSetEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal vsn As Integer)
    Public Event RecCommCmdComOilSet As RecCommCmdComOilSetEventHandler
    Public Delegate Sub RecCommCmdBusTTSEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal cmd As AckInfo, ByVal ptname As String, ByVal nextName As String)
    Public Event RecCommCmdBusTTS As RecCommCmdBusTTSEventHandler
    Public Delegate Sub RecCommCmdDftTTSEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal dftTts As EnumDefaultTtsContent, ByVal ptName As String)
    Public Event RecCommCmdDftTTS As RecCommCmdDftTTSEventHandler
    Public Delegate Sub RecCommCmdPosForMobileEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal addr As String, ByVal phoneNum As String)
    Public Event RecCommCmdPosForMobile As RecCommCmdPosForMobileEventHandler
    Public Delegate Sub RecCommCmdPosForMobileXinEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal addr As String, ByVal phoneNum As String)
    Public Event RecCommCmdPosForMobileXin As RecCommCmdPosForMobileXinEventHandler
    Public Delegate Sub RecCommCmdMsgTransMitEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal action As EnumMsgOprMode)
    Public Event RecCommCmdMsgTransMit As RecCommCmdMsgTransMitEventHandler
    Public Delegate Sub RecCommCmdAutoTakePhotoSetEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal action As EnumSetModePara, ByVal startTime As Date, ByVal endTime As Date, ByVal camera As Byte, ByVal interval As Integer, ByVal photoResolution As EnumPhotoResolution)
    Public Event RecCommCmdAutoTakePhotoSet As RecCommCmdAutoTakePhotoSetEventHandler
    Public Delegate Sub RecCommCmdTakePhotoEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal photoType As EnumMultiMediaEnCodeType2, ByVal photoResolution As EnumPhotoResolution, ByVal camera As Byte)
    Public Event RecCommCmdTakePhoto As RecCommCmdTakePhotoEventHandler
    Public Delegate Sub RecCommCmdJZAreaEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal distance As Short)
    Public Event RecCommCmdJZArea As RecCommCmdJZAreaEventHandler
    Public Delegate Sub RecCommCmdSleepEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal subCmd As EnumSleepMode)
    Public Event RecCommCmdSleep As RecCommCmdSleepEventHandler
    Public Delegate Sub RecCommCmdQueryEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal subCmd As EnumQueryCommand)
    Public Event RecCommCmdQuery As RecCommCmdQueryEventHandler
    Public Delegate Sub RecCommCmdResetEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo)
    Public Event RecCommCmdReset As RecCommCmdResetEventHandler
    Public Delegate Sub RecCommCmdOilAlertEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal oilAlertContinueTime As Integer, ByVal oilAlertValue As Integer, ByVal oprMode As EnumSetModePara)
    Public Event RecCommCmdOilAlert As RecCommCmdOilAlertEventHandler
    Public Delegate Sub RecCommCmdListenEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal phone As String, ByVal subCmd As EnumListenType)
    Public Event RecCommCmdListen As RecCommCmdListenEventHandler
    Public Delegate Sub RecCommCmdOilSetEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo)
    Public Event RecCommCmdOilSet As RecCommCmdOilSetEventHandler
    Public Delegate Sub RecCommCmdlEDAlertEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal alertNo As String)
    Public Event RecCommCmdlEDAlert As RecCommCmdlEDAlertEventHandler
    Public Delegate Sub RecCommCmdlEDLightEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal lightStr As String)
    Public Event RecCommCmdlEDLight As RecCommCmdlEDLightEventHandler
    Public Delegate Sub RecCommCmdlEDTimeEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal cTime As Date)
    Public Event RecCommCmdlEDTime As RecCommCmdlEDTimeEventHandler
    Public Delegate Sub RecCommCmdlEDMsgBoxDeleteEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo)
    Public Event RecCommCmdlEDMsgBoxDelete As RecCommCmdlEDMsgBoxDeleteEventHandler
    Public Delegate Sub RecCommCmdLedOpenCloseEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal openOrClose As EnumSetModePara)
    Public Event RecCommCmdLedOpenClose As RecCommCmdLedOpenCloseEventHandler
    Public Delegate Sub RecCommCmdPhoneSetEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal storePos As Integer, ByVal mode As EnumSetModePara, ByVal phoneNum As String)
    Public Event RecCommCmdPhoneSet As RecCommCmdPhoneSetEventHandler
    Public Delegate Sub RecCommCmdModeSelectEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal mode As Integer, ByVal model As Integer)
    Public Event RecCommCmdModeSelect As RecCommCmdModeSelectEventHandler
    Public Delegate Sub RecCommCmdOverspeedTipsEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal overSpeed As Integer)
    Public Event RecCommCmdOverspeedTips As RecCommCmdOverspeedTipsEventHandler
    Public Delegate Sub RecCommCmdOverspeedEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal overSpeed As Integer, ByVal continueTime As Integer)
    Public Event RecCommCmdOverspeed As RecCommCmdOverspeedEventHandler
    Public Delegate Sub RecCommCmdCutEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal cmd As EnumCmdCutMode)
    Public Event RecCommCmdCut As RecCommCmdCutEventHandler
    Public Delegate Sub RecCommCmdSetDistanceEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal distance As Integer, ByVal driverNotLoginDistance As Integer, ByVal sleepDistance As Integer, ByVal emergencyDistance As Integer)
    Public Event RecCommCmdSetDistance As RecCommCmdSetDistanceEventHandler
    Public Delegate Sub RecCommCmdDistanceEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal mode As EnumDistanceMode, ByVal distance As Integer)
    Public Event RecCommCmdDistance As RecCommCmdDistanceEventHandler
    Public Delegate Sub RecCommCmdSendMsgEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal msg As String, ByVal isPhoneNum As Boolean)
    Public Event RecCommCmdSendMsg As RecCommCmdSendMsgEventHandler
    Public Delegate Sub RecCommCmdLowSpdAlertEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal stoptime As Byte, ByVal setMode As EnumSetModePara)
    Public Event RecCommCmdLowSpdAlert As RecCommCmdLowSpdAlertEventHandler
    Public Delegate Sub RecCommCmdDLTAlertEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal mode As EnumDriveLongTimeAlertOprMode, ByVal workTime As Integer, ByVal restTime As Integer)
    Public Event RecCommCmdDLTAlert As RecCommCmdDLTAlertEventHandler
    Public Delegate Sub RecCommCmdStopAlertEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal stopTime As Integer, ByVal mode As EnumSetModePara)
    Public Event RecCommCmdStopAlert As RecCommCmdStopAlertEventHandler
    Public Delegate Sub RecCommCmdCancelAlertEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo)
    Public Event RecCommCmdCancelAlert As RecCommCmdCancelAlertEventHandler
    Public Delegate Sub RecCommCmdModifyIpEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal newip As String, ByVal newPort As Integer)
    Public Event RecCommCmdModifyIp As RecCommCmdModifyIpEventHandler
    Public Delegate Sub RecCommCmdModifyIdEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal newid As String)
    Public Event RecCommCmdModifyId As RecCommCmdModifyIdEventHandler
    Public Delegate Sub RecCommCmdAccAlertEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal subCmd As Integer)
    Public Event RecCommCmdAccAlert As RecCommCmdAccAlertEventHandler
    Public Delegate Sub RecCommCmdUpdateEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo)
    Public Event RecCommCmdUpdate As RecCommCmdUpdateEventHandler
    ''' <summary>
    ''' Raised once at the end of every command that gets through the dispatch, with the terminal
    ''' id, the AckInfo code chosen by the case (AckInfo.None when the case sets none) and the
    ''' sequence number; the ClassSendMsg is disposed right after the handlers return.
    ''' </summary>
    Public Delegate Sub RecCommCmdAckEventHandler(ByVal o As Object, ByVal sm As ClassSendMsg)
    Public Event RecCommCmdAck As RecCommCmdAckEventHandler
    ''' <summary>
    ''' sendBytes is already converted according to the transfer format field, so handlers receive
    ''' ready-to-send bytes rather than the hex text from the command.
    ''' </summary>
    Public Delegate Sub RecTransDataEventHandler(ByVal o As Object, ByVal tid As String, ByVal sendBytes() As Byte, ByVal transDataMode As EnumTransDataMode, ByVal transDataType As GBPlatform.EnumGBDataTransType)
    Public Event RecTransData As RecTransDataEventHandler
    ''' <summary>
    ''' The last four arguments may come from defaults (batch 1, 120, 120, False) when the command
    ''' string is short; BatchCommStr's cmdInterval case shows which field counts fill which values.
    ''' </summary>
    Public Delegate Sub RecCommCmdIntervalEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal powerOnInterval As Integer, ByVal powerOffInterval As Integer, ByVal heartInterval As Integer, ByVal batch As Integer, ByVal driverNotLoginInterval As Integer, ByVal emergencyInterval As Integer, ByVal isTmpControl As Boolean)
    Public Event RecCommCmdInterval As RecCommCmdIntervalEventHandler
    Public Delegate Sub RecCommCmdComCtrlEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal comControlType As EnumComControlType, ByVal isCancel As Byte)
    Public Event RecCommCmdComCtrl As RecCommCmdComCtrlEventHandler
    Public Delegate Sub RecCommCmdPositionEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo)
    Public Event RecCommCmdPosition As RecCommCmdPositionEventHandler
    Public Delegate Sub RecCommCmdOilOmEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal oilOmString As String)
    Public Event RecCommCmdOilOm As RecCommCmdOilOmEventHandler
    Public Delegate Sub RecCommCmdCorrectTimeEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo)
    Public Event RecCommCmdCorrectTime As RecCommCmdCorrectTimeEventHandler
    Public Delegate Sub RecCommCmdQueryTimeEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo)
    Public Event RecCommCmdQueryTime As RecCommCmdQueryTimeEventHandler
    ''' <summary>
    ''' data is the comma-rejoined tail of the command starting at field 3, so it begins with the
    ''' mode value itself.
    ''' </summary>
    Public Delegate Sub RecCommCmdSetWorkModeFor3YEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal mode As EnumCmdCorrectTimeMode, ByVal data As String)
    Public Event RecCommCmdSetWorkModeFor3Y As RecCommCmdSetWorkModeFor3YEventHandler
    ''' <summary>
    ''' data holds bytes converted from a hex string in field 6; workDay is the integer from field
    ''' 5.
    ''' </summary>
    Public Delegate Sub RecCommCmdSetWorkDayFor3YEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal mode As EnumCmdCorrectTimeMode, ByVal subMode As EnumCmdCorrectTimeMode2, ByVal workDay As Integer, ByVal data() As Byte)
    Public Event RecCommCmdSetWorkDayFor3Y As RecCommCmdSetWorkDayFor3YEventHandler
    Public Delegate Sub RecCommCmdControlEquipmentEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal openOrClose As Boolean, ByVal workTime As Integer, ByVal tempUpper As Integer, ByVal tempLower As Integer)
    Public Event RecCommCmdControlEquipment As RecCommCmdControlEquipmentEventHandler
    Public Delegate Sub RecCommCmdVoiceModiListenChannelEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal listenChannel As Byte)
    Public Event RecCommCmdVoiceModiListenChannel As RecCommCmdVoiceModiListenChannelEventHandler
    Public Delegate Sub RecCommCmdVoiceModiChannelLockStatusEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal isLockIt As Boolean)
    Public Event RecCommCmdVoiceModiChannelLockStatus As RecCommCmdVoiceModiChannelLockStatusEventHandler
    Public Delegate Sub RecCommCmdVoiceOpenCloseModeEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal oc As GBPlatform.EnumVoiceOpenCloseMode)
    Public Event RecCommCmdVoiceOpenCloseMode As RecCommCmdVoiceOpenCloseModeEventHandler
    Public Delegate Sub RecCommCmdVoiceModiSpeakChannelEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal speakChannel As Byte)
    Public Event RecCommCmdVoiceModiSpeakChannel As RecCommCmdVoiceModiSpeakChannelEventHandler
    Public Delegate Sub RecCommCmdVoiceModiServerEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo, ByVal ip As String, ByVal port As UInt16)
    Public Event RecCommCmdVoiceModiServer As RecCommCmdVoiceModiServerEventHandler
    Public Delegate Sub RecCommCmdVoiceQueryParaEventHandler(ByVal o As Object, ByVal ti As ClassTerminalLoginInfo)
    Public Event RecCommCmdVoiceQueryPara As RecCommCmdVoiceQueryParaEventHandler

    ''' <summary>
    ''' Keyed by ClassTaxiMsg.TaxiMsgNo and created in the constructor, so the add, get and remove
    ''' methods depend on New having run.
    ''' </summary>
    Private taxiMsgList As Dictionary(Of String, ClassTaxiMsg)
    ''' <summary>
    ''' The first message stored under a number is kept and a later one with the same number is
    ''' ignored without notice; any exception, such as a Nothing key, is logged as critical rather
    ''' than thrown.
    ''' </summary>
    Public Sub AddTaxiMsg(ByVal tm As ClassTaxiMsg)
        Try
            If Not taxiMsgList.ContainsKey(tm.TaxiMsgNo) Then
                taxiMsgList.Add(tm.TaxiMsgNo, tm)
            End If

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "AddTaxiMsg")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored message, or Nothing when the number is absent or the lookup throws (the
    ''' exception is logged), so callers must test the result for Nothing.
    ''' </summary>
    Public Function GetTaxiMsg(ByVal msgNo As String) As ClassTaxiMsg
        Try
            If taxiMsgList.ContainsKey(msgNo) Then
                Return taxiMsgList(msgNo)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetTaxiMsg")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The entry is chosen by msgNo; a number that is not present leaves the dictionary unchanged,
    ''' and exceptions are logged rather than thrown.
    ''' </summary>
    Public Sub RemoveTaxiMsg(ByVal tid As String, ByVal msgNo As String)
        Try

            If taxiMsgList.ContainsKey(msgNo) Then

                taxiMsgList.Remove(msgNo)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "RemoveTaxiMsg")
        End Try
    End Sub
    Public Sub New()
        taxiMsgList = New Dictionary(Of String, ClassTaxiMsg)
    End Sub
    ''' <summary>
    ''' Parses one command string and raises the matching event plus RecCommCmdAck. tm may be
    ''' Nothing, in which case every terminal is treated as unknown. When isEnableLimiteTidLen is
    ''' True, tidLen and isNumberic are passed to the terminal id check. Conversion or index errors
    ''' anywhere below end in the outer Catch, which logs them, and no acknowledgement is raised.
    ''' </summary>
    Public Sub BatchCommStr(ByVal para As String, ByVal tidLen As Integer, ByVal isNumberic As Boolean, ByVal tm As ClassTerminalLoginInfoManager, Optional ByVal isEnableLimiteTidLen As Boolean = True)
        Try
            ' Strings shorter than 10 characters are dropped before any parsing. For example
            ' "cmdReset,1" is exactly 10 characters and passes this check, but it splits into two
            ' fields and is then dropped by the field-count check below.
            If para.Length < 10 Then
                Exit Sub
            End If
            ' Semicolons are removed anywhere in the string, not only at the end, so no field can
            ' carry a literal semicolon; cmdSendMsg uses "//" as an escape for one instead.
            para = para.Replace(";", "")
            Dim logArr() As String = para.Split(",")
            ' An empty command name, e.g. a string that starts with a comma, ends processing
            ' silently.
            If logArr(0).Length = 0 Then
                Exit Sub
            End If
            If logArr.Length < 3 Then
                Exit Sub
            End If
            ' Field 1 must be numeric; a non-numeric value throws here and is logged by the outer
            ' Catch with no acknowledgement.
            Dim RecCmdSn As Integer = CInt(logArr(1))
            Dim tid As String = logArr(2)
            ''2.限制终端编号
            If isEnableLimiteTidLen Then
                ' With the flag on, a terminal id that fails the length and numeric check ends
                ' processing silently, so no event or acknowledgement is raised.
                If Not ModuleFuctions.ISValideTerminalID(tid, tidLen, isNumberic) Then
                    Exit Sub
                End If
            End If
            Dim cmdType As EnumCommCmd

            Try
                ' Matching ignores case, and Enum.Parse also accepts a numeric string naming an
                ' enum value; any name that does not parse exits without logging or acknowledging.
                cmdType = System.Enum.Parse(GetType(EnumCommCmd), logArr(0).ToLower, True)
            Catch ex As Exception
                Exit Sub
            End Try
            Dim ti As ClassTerminalLoginInfo
            ' After this block ti is never Nothing: a terminal the manager does not know, or any
            ' terminal when tm is Nothing, gets an offline placeholder with no ITcp, so handlers
            ' must not assume they can send on it.
            If Not tm Is Nothing Then
                ti = tm.IsContainsTerminal(tid)
                If ti Is Nothing Then
                    ti = New ClassTerminalLoginInfo() With {.terminalID = tid, .isOnline = False, .ITcp = Nothing}
                End If
            Else
                ti = New ClassTerminalLoginInfo() With {.terminalID = tid, .isOnline = False, .ITcp = Nothing}
            End If


            ' Cases that never assign sendAckInfo still reach the acknowledgement step, so
            ' RecCommCmdAck fires with AckInfo.None for them.
            Dim sendAckInfo As AckInfo = AckInfo.None
            Dim sm As New ClassSendMsg ''这部分的发送消息
            Try
                With sm
                    ' Stores the whole command with commas shown as "//"; for example
                    ' "cmdReset,5,123456" becomes "cmdReset//5//123456". Semicolons are already
                    ' stripped at this point.
                    .MySendInfoSeq = para.Replace(",", "//")
                End With
                ' Arguments start at field 3. Many cases pass string fields straight to Integer,
                ' Byte, Double, Boolean or enum parameters and rely on implicit conversion, so a
                ' missing or malformed field throws. The outer Catch logs it, and the Finally
                ' still disposes sm.
                Select Case cmdType
                    Case EnumCommCmd.cmdModiVoiceListenChannel
                        ' These voice cases, and the equipment case below, raise their event but
                        ' leave sendAckInfo at AckInfo.None.
                        RaiseEvent RecCommCmdVoiceModiListenChannel(logArr, ti, logArr(3))
                    Case EnumCommCmd.cmdModiChannelLockStatus
                        RaiseEvent RecCommCmdVoiceModiChannelLockStatus(logArr, ti, logArr(3))
                    Case EnumCommCmd.cmdVoiceOpenCloseMode
                        RaiseEvent RecCommCmdVoiceOpenCloseMode(logArr, ti, logArr(3))
                    Case EnumCommCmd.cmdModiSpeakChannel
                        RaiseEvent RecCommCmdVoiceModiSpeakChannel(logArr, ti, logArr(3))
                    Case EnumCommCmd.cmdModiVoiceServer
                        ' Field 4 is converted to UInt16, so a port outside 0 to 65535 throws
                        ' during the conversion and is logged without an event.
                        RaiseEvent RecCommCmdVoiceModiServer(logArr, ti, logArr(3), logArr(4))
                    Case EnumCommCmd.cmdVoiceQueryPara
                        RaiseEvent RecCommCmdVoiceQueryPara(logArr, ti)
                    Case EnumCommCmd.cmdControlEquipment
                        ' Field 3 becomes the open/close Boolean and fields 4 to 6 are the work
                        ' time, upper and lower temperature, in that order.
                        RaiseEvent RecCommCmdControlEquipment(logArr, ti, logArr(3), logArr(4), logArr(5), logArr(6))

                    Case EnumCommCmd.cmdCorrectTime
                        ' Field 3 selects one of three sub-forms; a value matching none of them
                        ' raises no event, but the acknowledgement below is still set.
                        Dim cmdMode As EnumCmdCorrectTimeMode = logArr(3)
                        Select Case cmdMode
                            ' Field 4 then chooses between a time query and a time correction; any
                            ' other value raises nothing.
                            Case EnumCmdCorrectTimeMode.查询或校准时间
                                Dim mode0 As EnumCmdCorrectTimeMode0 = logArr(4)
                                Select Case mode0
                                    Case EnumCmdCorrectTimeMode0.Query
                                        RaiseEvent RecCommCmdQueryTime(logArr, ti)
                                    Case EnumCmdCorrectTimeMode0.CorrectTime

                                        RaiseEvent RecCommCmdCorrectTime(logArr, ti)
                                End Select
                            Case EnumCmdCorrectTimeMode.设置个性化时间
                                ' Field 4 is the sub-mode, field 5 the work-day number and field 6
                                ' a hex string that is turned into the byte array handed to the
                                ' event.
                                Dim mode2 As Byte = logArr(4)
                                Dim subSn As Integer = logArr(5)
                                Dim strInfo As String = logArr(6)
                                Dim dataArr() As Byte = ConvertHexStringToArray1(strInfo)
                                RaiseEvent RecCommCmdSetWorkDayFor3Y(logArr, ti, cmdMode, mode2, subSn, dataArr)
                            Case EnumCmdCorrectTimeMode.设置工作模式
                                ' Rejoins every field from index 3 with commas and drops the
                                ' leading comma. For fields [..., "2", "08:00", "18:00"] the loop
                                ' builds ",2,08:00,18:00" and Mid trims it to "2,08:00,18:00".
                                Dim idx As Integer = 3
                                Dim modeStr As String = String.Empty
                                While idx < logArr.Length
                                    modeStr = modeStr & "," & logArr(idx)
                                    idx = idx + 1
                                End While
                                If modeStr.Length > 0 Then
                                    modeStr = Mid(modeStr, 2, modeStr.Length - 1)
                                End If
                                RaiseEvent RecCommCmdSetWorkModeFor3Y(logArr, ti, cmdMode, modeStr)
                        End Select
                        ' The acknowledgement code is the numeric value of
                        ' EnumCommCmd.cmdCorrectTime cast to AckInfo, so it only matches if the
                        ' two enums keep that number aligned; it applies to all three sub-forms.
                        sendAckInfo = CType(EnumCommCmd.cmdCorrectTime, AckInfo)

                    Case EnumCommCmd.cmdoilom
                        ' Reading field 4 means a cmdoilom command with fewer than five fields
                        ' throws here and is logged with no event or acknowledgement.
                        Dim oilOmString As String = logArr(4)
                        Dim idx As Integer = 3
                        If Not ti Is Nothing Then
                            ' Passes every field from index 3 on, rejoined with commas. For
                            ' example, fields [cmdoilom, 7, T1, a, b] give "a,b".
                            RaiseEvent RecCommCmdOilOm(logArr, ti, String.Join(",", logArr, idx, logArr.Length - idx))
                            sendAckInfo = AckInfo.cmdoilom
                        End If

                    Case EnumCommCmd.cmdPosition
                        If Not ti Is Nothing Then

                            RaiseEvent RecCommCmdPosition(logArr, ti)
                            sendAckInfo = AckInfo.AckPositionOk
                        End If

                    Case EnumCommCmd.cmdComControl
                        If Not ti Is Nothing Then
                            RaiseEvent RecCommCmdComCtrl(logArr, ti, logArr(3), logArr(4))
                            sendAckInfo = AckInfo.ackComControl
                        End If

                    Case EnumCommCmd.cmdInterval
                        If Not ti Is Nothing Then
                            ' Defaults used when the optional trailing fields are absent.
                            Dim batch As Integer = 1
                            Dim driverNotLoginInterval As Integer = 120
                            Dim emergencyInterval As Integer = 120
                            Dim isTmpControl As Boolean = False
                            ' Fields 3 to 5 are always read and field 6 is never used. With more
                            ' than 9 fields, fields 7 to 9 supply batch and the two extra
                            ' intervals, and an 11th field sets the temporary-control flag. With
                            ' exactly 8 or 9 fields only batch is read from field 7.
                            If logArr.Length > 9 Then
                                batch = logArr(7)
                                driverNotLoginInterval = logArr(8)
                                emergencyInterval = logArr(9)
                                If logArr.Length > 10 Then
                                    isTmpControl = logArr(10)
                                End If
                            Else
                                If logArr.Length > 7 Then
                                    batch = logArr(7)
                                End If
                            End If

                            RaiseEvent RecCommCmdInterval(logArr, ti, CInt(logArr(3)), CInt(logArr(4)), CInt(logArr(5)), batch, driverNotLoginInterval, emergencyInterval, isTmpControl)
                            sendAckInfo = AckInfo.AckIntervalOk
                        End If

                    Case EnumCommCmd.cmdupdate
                        If Not ti Is Nothing Then
                            RaiseEvent RecCommCmdUpdate(logArr, ti)
                            sendAckInfo = AckInfo.cmdupdate
                        End If

                    Case EnumCommCmd.cmdAccAlert
                        If Not ti Is Nothing Then
                            RaiseEvent RecCommCmdAccAlert(logArr, ti, CInt(logArr(3)))
                            sendAckInfo = AckInfo.AckAccAlertOk
                        End If

                    Case EnumCommCmd.cmdCorrectIP
                        If Not ti Is Nothing Then
                            Dim newip As String = logArr(3)
                            Dim newport As Integer = 0
                            ' An empty address ends the whole method, so no event and no
                            ' acknowledgement are raised.
                            If newip.Length = 0 Then
                                Exit Sub
                            End If
                            ' Spaces are removed from the address before it is passed on.
                            newip = newip.Replace(" ", "")
                            ' The port is taken from field 5, not field 4, and stays 0 when the
                            ' command has fewer than six fields.
                            If logArr.Length >= 6 Then
                                newport = logArr(5)
                            End If
                            RaiseEvent RecCommCmdModifyIp(logArr, ti, newip, newport)
                            sendAckInfo = AckInfo.AckModifyIPOk
                        End If

                    Case EnumCommCmd.cmdModiId
                        If Not ti Is Nothing Then
                            Dim newid As String = logArr(3)
                            ' As with the IP case, an empty id leaves the method without an
                            ' acknowledgement; spaces in the new id are then removed.
                            If newid.Length = 0 Then
                                Exit Sub
                            End If
                            newid = newid.Replace(" ", "")
                            RaiseEvent RecCommCmdModifyId(logArr, ti, newid)
                            sendAckInfo = AckInfo.AckModifyIdOk
                        End If

                    Case EnumCommCmd.cmdCancelAlert
                        If Not ti Is Nothing Then
                            RaiseEvent RecCommCmdCancelAlert(logArr, ti)
                            sendAckInfo = AckInfo.AckCancelAlertOk
                        End If

                    Case EnumCommCmd.cmdStopAlert
                        If Not ti Is Nothing Then
                            ' Field 3 is the stop time as an integer; field 4 becomes the
                            ' EnumSetModePara mode.
                            RaiseEvent RecCommCmdStopAlert(logArr, ti, CInt(logArr(3)), logArr(4))
                            sendAckInfo = AckInfo.AckStopAlertOk
                        End If

                    Case EnumCommCmd.cmdDriveLongTimeAlert
                        If Not ti Is Nothing Then
                            ' Field 3 becomes the operation mode; fields 4 and 5 are the work and
                            ' rest times.
                            Dim mode As EnumDriveLongTimeAlertOprMode = logArr(3)
                            RaiseEvent RecCommCmdDLTAlert(logArr, ti, mode, CInt(logArr(4)), CInt(logArr(5)))
                            sendAckInfo = AckInfo.AckDriveLongTimeAlertOk
                        End If

                    Case EnumCommCmd.cmdLowSpdAlert
                        If Not ti Is Nothing Then
                            ' Field 3 is converted to the Byte stop time and field 4 to the set
                            ' mode.
                            RaiseEvent RecCommCmdLowSpdAlert(logArr, ti, logArr(3), logArr(4))
                            sendAckInfo = AckInfo.AckLowSpdAlertOk
                        End If

                    Case EnumCommCmd.cmdSendMsg
                        If Not ti Is Nothing Then
                            ''终端收到信息，并设置信息
                            If logArr.Length > 4 Then
                                ' Restores escaped separators: "//" becomes ";" and "\\" becomes
                                ' ",", since raw semicolons were stripped and raw commas split the
                                ' fields. For example "Hi//there\\ok" arrives as "Hi;there,ok".
                                RaiseEvent RecCommCmdSendMsg(logArr, ti, logArr(3).Replace("//", ";").Replace("\\", ","), CBool(logArr(4)))
                            Else
                                RaiseEvent RecCommCmdSendMsg(logArr, ti, logArr(3).Replace("//", ";").Replace("\\", ","), False)
                            End If

                            sendAckInfo = AckInfo.AckSendMsgOk
                        End If

                    Case EnumCommCmd.cmdDistance
                        If Not ti Is Nothing Then
                            ' Field 3 selects the EnumDistanceMode and field 4 is the distance.
                            RaiseEvent RecCommCmdDistance(logArr, ti, logArr(3), CInt(logArr(4)))
                            sendAckInfo = AckInfo.AckDistanceOk
                        End If

                    Case EnumCommCmd.cmdSetDistance
                        If Not ti Is Nothing Then
                            ''距离设置
                            ' $ tid [ ，离线计时时间 ] ，进入隐藏伪装状态时间 ，进入紧急状态距离
                            Dim offLineCheckInterval As Integer = 200
                            Dim sleepDistance As Integer = 200
                            Dim emergencyDistance As Integer = 200
                            ' Field 3 is the base distance and field 4 is never used. Only a
                            ' command of at least eight fields overrides the three 200 defaults
                            ' with fields 5 to 7; a shorter one keeps all three defaults.
                            If logArr.Length >= 8 Then
                                offLineCheckInterval = CInt(logArr(5))
                                sleepDistance = CInt(logArr(6))
                                emergencyDistance = CInt(logArr(7))
                            End If
                            RaiseEvent RecCommCmdSetDistance(logArr, ti, CInt(logArr(3)), offLineCheckInterval, sleepDistance, emergencyDistance)
                            sendAckInfo = AckInfo.AckCmdSetDistance
                        End If

                    Case EnumCommCmd.cmdCut
                        If Not ti Is Nothing Then
                            ' Field 3 is converted to EnumCmdCutMode.
                            RaiseEvent RecCommCmdCut(logArr, ti, logArr(3))
                            sendAckInfo = AckInfo.AckCutOk
                        End If

                    Case EnumCommCmd.cmdOverspeed
                        If Not ti Is Nothing Then
                            ' The continuation time defaults to 180 and is taken from field 4 when
                            ' present; field 3 is the speed.
                            Dim lastIntvalTime As Integer = 180
                            If logArr.Length > 4 Then
                                lastIntvalTime = CInt(logArr(4))
                            End If
                            RaiseEvent RecCommCmdOverspeed(logArr, ti, logArr(3), lastIntvalTime)
                            sendAckInfo = AckInfo.AckOverspeedOk
                        End If

                    Case EnumCommCmd.cmdOverspeedTips
                        If Not ti Is Nothing Then
                            ' Acknowledged with the same code as cmdOverspeed, so the
                            ' acknowledgement alone cannot tell the two apart.
                            RaiseEvent RecCommCmdOverspeedTips(logArr, ti, logArr(3))
                            sendAckInfo = AckInfo.AckOverspeedOk
                        End If

                    Case EnumCommCmd.cmdModeSelect
                        If Not ti Is Nothing Then
                            ' Fields 3 and 4 are passed as the two integer mode values.
                            RaiseEvent RecCommCmdModeSelect(logArr, ti, logArr(3), logArr(4))
                            sendAckInfo = AckInfo.AckModeSelectOk
                        End If

                    Case EnumCommCmd.cmdPhoneSet
                        If Not ti Is Nothing Then
                            ' Field 3 is the store position, field 4 the set mode and field 5 the
                            ' phone number.
                            RaiseEvent RecCommCmdPhoneSet(logArr, ti, logArr(3), logArr(4), logArr(5))
                            sendAckInfo = AckInfo.AckPhoneSetOk
                        End If

                    Case EnumCommCmd.cmdLedOpenClose
                        If Not ti Is Nothing Then
                            ' The field is shifted up by one before being used as EnumSetModePara;
                            ' "0" yields 1 and "1" yields 2.
                            Dim dtmp As Byte = logArr(3) + 1
                            RaiseEvent RecCommCmdLedOpenClose(logArr, ti, dtmp)
                            sendAckInfo = AckInfo.AckLedOpenCloseOk
                        End If

                    Case EnumCommCmd.cmdLedMsgBoxDelete
                        If Not ti Is Nothing Then
                            RaiseEvent RecCommCmdlEDMsgBoxDelete(logArr, ti)
                            sendAckInfo = AckInfo.AckLedMsgBoxDeleteOk
                        End If

                    Case EnumCommCmd.cmdLedTime
                        If Not ti Is Nothing Then
                            ' The time sent is the local clock at parse time, not a value from the
                            ' command.
                            RaiseEvent RecCommCmdlEDTime(logArr, ti, Now)
                            sendAckInfo = AckInfo.AckLedTimeOk
                        End If

                    Case EnumCommCmd.cmdLedLight
                        If Not ti Is Nothing Then
                            RaiseEvent RecCommCmdlEDLight(logArr, ti, logArr(3))
                            sendAckInfo = AckInfo.AckLedLightOk
                        End If

                    Case EnumCommCmd.cmdListen
                        If Not ti Is Nothing Then
                            ' Field 3 is the phone number and field 4 the listen type.
                            RaiseEvent RecCommCmdListen(logArr, ti, logArr(3), logArr(4))
                            sendAckInfo = AckInfo.AckListenOk
                        End If

                    Case EnumCommCmd.cmdoil_alert
                        If Not ti Is Nothing Then
                            ' The order is swapped against the field order: field 4 is passed as
                            ' the continue time, field 3 as the alert value, and field 5 as the
                            ' mode.
                            RaiseEvent RecCommCmdOilAlert(logArr, ti, logArr(4), logArr(3), logArr(5))
                            sendAckInfo = AckInfo.AckOilAlertOk
                        End If
                    Case EnumCommCmd.cmdReset
                        If Not ti Is Nothing Then
                            RaiseEvent RecCommCmdReset(logArr, ti)
                            sendAckInfo = AckInfo.AckResetOk
                        End If
                    Case EnumCommCmd.cmdQuery
                        If Not ti Is Nothing Then
                            ' The query, sleep and area cases each convert a single field 3 to the
                            ' event's parameter type.
                            RaiseEvent RecCommCmdQuery(logArr, ti, logArr(3))
                            sendAckInfo = AckInfo.AckQueryOk
                        End If
                    Case EnumCommCmd.cmdSleep
                        If Not ti Is Nothing Then
                            RaiseEvent RecCommCmdSleep(logArr, ti, logArr(3))
                            sendAckInfo = AckInfo.AckSleepOk
                        End If
                    Case EnumCommCmd.cmdjzarea
                        If Not ti Is Nothing Then
                            RaiseEvent RecCommCmdJZArea(logArr, ti, logArr(3))
                            sendAckInfo = AckInfo.AckJZAreaOk
                        End If
                    Case EnumCommCmd.cmdTakePhoto
                        If Not ti Is Nothing Then
                            ' Field 3 is the encode type, field 4 the resolution and field 5 the
                            ' camera number.
                            RaiseEvent RecCommCmdTakePhoto(logArr, ti, logArr(3), logArr(4), logArr(5))
                            sendAckInfo = AckInfo.AckTakePhotoOk
                        End If
                    Case EnumCommCmd.cmdSetMultiMediaAttributeParameter
                        If Not ti Is Nothing Then
                            ' Maps 0, 1 and 2 to the three modes; any other byte leaves actionMode
                            ' at the enum's zero value, and the event is still raised.
                            Dim action As Byte = logArr(3)
                            Dim actionMode As EnumSetModePara
                            Select Case action
                                Case 0
                                    actionMode = EnumSetModePara.查询
                                Case 1
                                    actionMode = EnumSetModePara.设置或打开
                                Case 2
                                    actionMode = EnumSetModePara.取消或清零或关闭
                            End Select
                            ' Fields 4 and 5 must parse as dates; fields 6 to 8 are the camera,
                            ' interval and resolution.
                            RaiseEvent RecCommCmdAutoTakePhotoSet(logArr, ti, actionMode, CDate(logArr(4)), CDate(logArr(5)),
                                                                  logArr(6), CInt(logArr(7)), logArr(8))
                            sendAckInfo = AckInfo.AckAtpSetOk
                        End If

                    Case EnumCommCmd.cmdMsg
                        If Not ti Is Nothing Then
                            Dim action As EnumMsgOprMode
                            ' Going through a Byte means a value outside 0 to 255 throws before it
                            ' reaches the enum.
                            Dim arg As Byte = logArr(3)
                            action = arg
                            RaiseEvent RecCommCmdMsgTransMit(logArr, ti, action)
                            sendAckInfo = AckInfo.AckMsgOk
                        End If

                    Case EnumCommCmd.cmdGetPosForMobile
                        If Not ti Is Nothing Then
                            ' Logs the target terminal, address and phone, raises the event and
                            ' then leaves the method, so RecCommCmdAck is never raised for this
                            ' command even though sendAckInfo is set; the Finally still disposes
                            ' sm. The Xin variant below does the same.
                            My.Application.Log.WriteEntry(String.Format("向终端：{0},地址：{1},电话：{2}", ti.terminalID, logArr(3), logArr(4)))
                            RaiseEvent RecCommCmdPosForMobile(logArr, ti, logArr(3), logArr(4))
                            sendAckInfo = AckInfo.AckGetPosForMobile
                            Exit Sub
                        End If
                    Case EnumCommCmd.cmdGetPosForMobileXin
                        If Not ti Is Nothing Then
                            My.Application.Log.WriteEntry(String.Format("向终端：{0},地址：{1},电话：{2}", ti.terminalID, logArr(3), logArr(4)))
                            RaiseEvent RecCommCmdPosForMobileXin(logArr, ti, logArr(3), logArr(4))
                            sendAckInfo = AckInfo.AckGetPosForMobile
                            Exit Sub
                        End If
                    Case EnumCommCmd.cmddefaultTTS
                        If Not ti Is Nothing Then

                            ' Field 3 is the default TTS content kind and field 5 the point name;
                            ' field 4 is skipped.
                            RaiseEvent RecCommCmdDftTTS(logArr, ti, logArr(3), logArr(5))
                            sendAckInfo = AckInfo.AckSendMsgOk
                        End If
                    Case EnumCommCmd.cmdbusTTS
                        If Not ti Is Nothing Then
                            ' Field 4 is passed as the AckInfo command, field 3 as the point name
                            ' and field 5 as the next name.
                            RaiseEvent RecCommCmdBusTTS(logArr, ti, logArr(4), logArr(3), logArr(5))
                            sendAckInfo = AckInfo.AckSendMsgOk
                        End If
                    Case EnumCommCmd.cmdcomoil_set
                        If Not ti Is Nothing Then
                            ' No acknowledgement code is set, so the acknowledgement goes out with
                            ' AckInfo.None; cmdVinfo below behaves the same way.
                            RaiseEvent RecCommCmdComOilSet(logArr, ti, logArr(3))
                        End If
                    Case EnumCommCmd.cmdVehicle
                        ' Does not use ti. The vehicle is read from field 4 onward; if parsing
                        ' fails, Exit Select skips the event but the acknowledgement is still
                        ' raised with AckInfo.None.
                        Dim opr As EnumVehicleOpr = logArr(3)
                        Dim v As New ClassVehicleInfo
                        If Not v.FromStr(logArr, 4) Then
                            Exit Select
                        End If
                        RaiseEvent RecCommCmdVehicle(logArr, opr, v, RecCmdSn)
                    Case EnumCommCmd.cmdVinfo
                        If Not ti Is Nothing Then
                            RaiseEvent RecCommVinfo(logArr, ti)
                        End If
                    Case EnumCommCmd.cmdLedAlert
                        If Not ti Is Nothing Then
                            RaiseEvent RecCommLedAlert(logArr, ti)
                            sendAckInfo = AckInfo.AckLedAlertOk
                        End If
                    Case EnumCommCmd.cmdGuaiDian
                        If Not ti Is Nothing Then
                            RaiseEvent RecCommCmdGuaiDian(logArr, ti, logArr(3))
                            sendAckInfo = AckInfo.cmdgdian
                        End If
                    Case EnumCommCmd.cmdIpt
                        ' Uses the raw tid and converts fields 3 and 4 to longitude and latitude;
                        ' no acknowledgement code is set.
                        RaiseEvent RecCmdIpt(logArr, tid, logArr(3), logArr(4))
                    Case EnumCommCmd.cmdtmsg
                        Dim taxiMsg As New ClassTaxiMsg

                        ' Parses the message from field 3 on. On success it is stored; a duplicate
                        ' number keeps the older stored copy, yet RecTaxiMsg still fires with the
                        ' newly parsed one. On failure nothing is raised and the acknowledgement
                        ' uses AckInfo.None.
                        If taxiMsg.FromStr(logArr, 3) Then
                            AddTaxiMsg(taxiMsg)
                            RaiseEvent RecTaxiMsg(logArr, RecCmdSn, taxiMsg)
                            sendAckInfo = AckInfo.cmdtmsg
                        End If
                    Case EnumCommCmd.cmdoknavi
                        If Not ti Is Nothing Then
                            ' Fields 3 and 4 are converted to longitude and latitude.
                            RaiseEvent RecCmdOKNavi(logArr, ti, logArr(3), logArr(4))
                            sendAckInfo = AckInfo.cmdoknavi
                        End If
                    Case EnumCommCmd.cmdshakealert
                        If Not ti Is Nothing Then
                            'shakealert,xalert,yalert,zalert,xwarning, ywarning, zwarning
                            RaiseEvent RecCmdShakeAlert(logArr, ti, logArr(3), logArr(4), logArr(5), logArr(6), logArr(7), logArr(8))
                            sendAckInfo = AckInfo.cmdshakealert
                        End If
                    Case EnumCommCmd.cmdsetltinterval
                        If Not ti Is Nothing Then
                            ' Field 3 is the GPS-validity flag, field 4 the interval byte and
                            ' field 5 the count byte.
                            RaiseEvent RecCmdSetLtInterval(logArr, ti, logArr(3), logArr(4), logArr(5))
                            sendAckInfo = AckInfo.cmdsetltinterval
                        End If
                    Case EnumCommCmd.cmdNaviRoute
                        If Not ti Is Nothing Then
                            ' Field 3 is kept as the raw route text while MMLine parses from the
                            ' same index; the event fires only on a successful parse, but the
                            ' acknowledgement code is set either way.
                            Dim jsonstr As String = logArr(3)
                            Dim mml As New Mapx.MMLine
                            Dim IsOK As Boolean = mml.FromStrForTrans(logArr, 3)
                            If IsOK Then
                                RaiseEvent RecNaviRoute(logArr, ti, jsonstr, mml)
                            End If
                            sendAckInfo = AckInfo.NaviRoute
                        End If
                    Case EnumCommCmd.cmdcmdTaxiFeeSet
                        If Not ti Is Nothing Then

                            ' Field 3 is URL-decoded and then deserialized from JSON into
                            ' ClassTaxiFeeSet; this event passes this instance as sender rather
                            ' than the field array.
                            Dim str As String = System.Web.HttpUtility.UrlDecode(logArr(3))
                            Dim feeSet As New ClassTaxiFeeSet
                            Dim jh As New ClassJSONHelper
                            feeSet = jh.JsonDeserializer(Of ClassTaxiFeeSet)(str, feeSet)
                            RaiseEvent RecCmdTaxiFeeSet(Me, ti, feeSet)
                            sendAckInfo = AckInfo.cmdTaxiFeeSet
                        End If



                    Case EnumCommCmd.cmdVoiceAdv
                        ' No terminal check or acknowledgement code; fields 4 and 5 are each
                        ' decoded with FromBase64NoZip, and zipFlag is reset between the two calls
                        ' so the second decode does not see the first one's flag.
                        Dim advType As GBPlatform.EnumAdvType = logArr(3)
                        Dim zipFlag As Boolean = False
                        Dim advContent As String = ModuleZip.FromBase64NoZip(logArr(4), zipFlag)
                        zipFlag = False
                        Dim advProperty As String = ModuleZip.FromBase64NoZip(logArr(5), zipFlag)
                        RaiseEvent RecVoiceAdv(logArr, ti, advType, advContent, advProperty)
                    Case EnumCommCmd.cmdTransData

                        ' Field 3 holds the payload as hex text; the bytes are decoded as GBK to
                        ' get the real text back.
                        Dim realData As String = logArr(3)
                        Dim transArray As Byte() = ModulePacket.ConvertHexStringToArray1(realData)
                        realData = System.Text.Encoding.GetEncoding("GBK").GetString(transArray)
                        ' Full-width commas in the decoded text are turned into ASCII commas,
                        ' since an ASCII comma in the payload would have split the command into
                        ' extra fields.
                        realData = realData.Replace("，", ",")
                        Dim transDataMode As EnumTransDataMode = logArr(4)
                        Dim transDataFormat As EnumTransDataFormat = logArr(5)
                        Dim transDataType As GBPlatform.EnumGBDataTransType = logArr(6)
                        Dim sendBytes As Byte() = New Byte() {}
                        ' Field 5 picks how the text becomes bytes; a format none of the cases
                        ' covers leaves sendBytes as an empty array, and the event is still
                        ' raised. The Utf8String case encodes with GBK.
                        Select Case transDataFormat
                            Case EnumTransDataFormat.HexString
                                sendBytes = ModulePacket.ConvertHexStringToArray(realData)
                            Case EnumTransDataFormat.binary
                                sendBytes = ModulePacket.ConvertHexStringToArray3(realData)
                            Case EnumTransDataFormat.HexStringAscii
                                sendBytes = ModulePacket.ConvertHexStringToArray1(realData)
                            Case EnumTransDataFormat.Utf8String
                                sendBytes = System.Text.Encoding.GetEncoding("GBK").GetBytes(realData)
                        End Select
                        RaiseEvent RecTransData(logArr, tid, sendBytes, transDataMode, transDataType)

                End Select

                ' The sequence number from field 1 is stored in MyRecBytesTotal, so
                ' acknowledgement handlers read it from there.
                sm.MyTerminalID = tid
                sm.MyProtocolNo = sendAckInfo
                sm.MyRecBytesTotal = RecCmdSn

                ' Raised for every case that falls through the Select, including those with
                ' AckInfo.None; handlers must finish with sm before returning because it is
                ' disposed next.
                RaiseEvent RecCommCmdAck(logArr, sm)
            Finally
                ' Runs on every exit from the inner Try, including the Exit Sub paths and
                ' exceptions, so sm is disposed whether or not an acknowledgement was raised.
                If sm IsNot Nothing Then
                    DirectCast(sm, IDisposable).Dispose()
                End If
            End Try
        Catch ex As Exception
            ' Catches everything from parsing, conversion and any event handler; the exception is
            ' logged as critical and the caller gets no error back.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchCommStr")
        End Try

    End Sub


    ''' <summary>
    ''' Raised only from the cmdtmsg case, after the message has been offered to the dictionary; csn
    ''' is the command sequence number from field 1.
    ''' </summary>
    Public Event RecTaxiMsg(ByVal sender As Object, ByVal csn As Integer, ByVal tam As ClassTaxiMsg)

End Class
