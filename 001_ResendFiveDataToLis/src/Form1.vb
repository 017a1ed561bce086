' A desktop tool for resending one packing-list record, fetched from SQL Server by its document
' number, to a remote HTTP service as JSON, tagged with a sync state picked from a combo box. Load
' sets up a daily file log and fills the combo box with the state names. The resend click
' validates input and opens a connection. It then builds a payload for the chosen state and queues
' SendJsonThread on the thread pool with a two-item object array. The worker serializes and POSTs
' the list to a URL chosen by the shared isTest flag. WriteLog can be called from either thread
' and marshals output to the UI.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports WindowsControlLibrary
Imports WindowsControlLibrary.ZenriRen

Public Class Form1

    ''' <summary>
    ''' Lets WriteLog hand WriteLogInvoke to BeginInvoke when called from a thread-pool thread.
    ''' </summary>
    Public Delegate Sub DelegateWriteLog(ByVal s As String)

    ''' <summary>
    ''' Built once from the settings when the form is created, so setting changes made after that do
    ''' not reach this connection string.
    ''' </summary>
    Dim DatabaseConnectionString As String = "server=TCP:" & My.Settings.appDataBaseAddr & "," & My.Settings.appDataBasePort & ";Initial Catalog=" & My.Settings.dbName & ";Persist Security Info=True;User ID=" & My.Settings.appDataBaseUser & ";pwd=" & My.Settings.appDataBasePass
    Private zenriRenManager As New ClassZenriRenManager
    Private jsonParser As New ClassJSONHelper

    ''' <summary>
    ''' Set only by the test checkbox and read by SendJsonThread on a pool thread at the moment it
    ''' picks the URL.
    ''' </summary>
    Private isTest As Boolean
    Private vehicleManager As New ClassVehicleInfoManager
    Private zenriRenTransitCategoryManager As New ZenriRen.ClassZenriRenTransitCategoryManager
    Private zenriRenCarrierManager As New ClassZenriRenCarrierManager
    Private zenriRenReceivingPartyManager As New ZenriRen.ClassZenriRenTransitReceivePartyManager


    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 通过定义日志属性触发日志记录
        With My.Application.Log.DefaultFileLogWriter
            .Location = Logging.LogFileLocation.Custom ' 新建Custom 枚举值，自定义路径，避免日志写在System 目录下
            .CustomLocation = Application.StartupPath  ' 自定义文件路径为程序启动目录下
            .BaseFileName = "resendlog"             ' 自定义输出日志文件名资讯
            .LogFileCreationSchedule = Logging.LogFileCreationScheduleOption.Daily ' 按天生成日志
            .Append = True               ' 日志追加
            .AutoFlush = True            ' 自动flush 
            .Delimiter = "---"              ' 日志间隔符
            ' Adds a timestamp to each entry so resends can be matched to server acknowledgements
            ' later.
            .TraceOutputOptions = TraceOptions.DateTime
            .MaxFileSize = 1024 * 1024 * 100 '100兆
        End With
        My.Application.Log.WriteEntry("load")
        With ComboBoxStatus
            ' The items are the enum member names as strings, so SelectedValue is a name that
            ' Enum.Parse turns back into a member.
            .DataSource = [Enum].GetNames(GetType(EnumFiveDataState))
        End With
    End Sub

    Private Sub ButtonResend_Click(sender As Object, e As EventArgs) Handles ButtonResend.Click
        Try
            WriteLog("开始处理")

            ' A missing selection makes Enum.Parse throw. A member value outside 0 to 255 fails
            ' the Byte conversion. Either error is only logged by the outer catch.
            Dim status As EnumFiveDataState = CByte(System.Enum.Parse(GetType(EnumFiveDataState), ComboBoxStatus.SelectedValue))

            Dim docNum As String = Trim(TextBoxDocNum.Text)
            ' Rejection needs both conditions: "12345" is refused, but "ZXD1" passes because it
            ' contains ZXD, and any 13-character string passes without ZXD.
            If docNum.Length < 13 = True AndAlso docNum.Contains("ZXD") = False Then
                WriteLog("装箱单号格式不正确")
                Exit Sub
            End If

            WriteLog("连接数据库")
            ' The connection is disposed when this block ends, so all database lookups must finish
            ' here; the queued worker only receives lists that are already built.
            Using cn As New SqlConnection(DatabaseConnectionString)
                cn.Open()
                WriteLog("打开数据库成功")

                Dim list As List(Of ClassFiveData) = zenriRenManager.GetFiveDataByDocNumberExact(docNum, cn)
                If list Is Nothing OrElse list.Count = 0 Then
                    WriteLog(String.Format("装箱单号{0}不存在", docNum))
                    Exit Sub
                End If
                WriteLog("得到装箱单")
                ' Only the first record is used by the three line-ID states; the departure state
                ' uses the whole list.
                Dim fiveData As ClassFiveData = list(0)
                Select Case status
                    Case EnumFiveDataState.Transit_StartInTransit
                        Dim lineID As String = Trim(TextBoxLineID.Text)
                        If lineID.Length = 0 Then
                            WriteLog("行号不可为空，必须输入")
                            Exit Sub
                        End If
                        Dim newList As New List(Of ClassFiveData)
                        Dim updateLineList As New List(Of ClassFiveDetailData)
                        For Each item As ClassFiveDetailData In fiveData.FiveDetailDataList
                            updateLineList.Add(item)
                        Next

                        ' The state is applied to a clone, so the record fetched at 61 keeps its
                        ' original fields.
                        Dim startInTransitData As ClassFiveData = fiveData.Clone
                        With startInTransitData
                            .FiveDetailDataList.Clear()
                            ' Exact, case-sensitive match on Line_Id; several detail lines can
                            ' match, and all of them are sent.
                            .FiveDetailDataList = (From fde In fiveData.FiveDetailDataList Where fde.Line_Id = lineID Select fde).ToList
                            If .FiveDetailDataList Is Nothing OrElse .FiveDetailDataList.Count = 0 Then
                                WriteLog("未找到对应的行ID")
                                Exit Sub
                            End If

                            ' The transit record for the line supplies the outbound carrier, IMEI,
                            ' vehicle number, terminal and operator used below.
                            Dim transitCategoryData As ZenriRen.ClassZenriRenTransitCategory = zenriRenTransitCategoryManager.GetClassByLineID(cn, lineID)
                            If transitCategoryData Is Nothing Then
                                WriteLog("在中转库中未找到对应的行ID")
                                Exit Sub
                            End If

                            .syncType = EnumFiveDataState.Transit_StartInTransit
                            .Carrier_Name = transitCategoryData.OutTransitCarrier

                            Dim carrierNumber As String = ""
                            ' Carrier number comes from the first carrier with that name and stays
                            ' an empty string when none is found.
                            Dim carrierList = zenriRenCarrierManager.GetListByCarrier_name(cn, transitCategoryData.OutTransitCarrier)
                            If carrierList Is Nothing = False Then
                                If carrierList.Count > 0 Then
                                    carrierNumber = carrierList(0).carrier_num
                                End If
                            End If

                            .Carrier_Number = carrierNumber

                            'getTerminalInfo
                            Dim vehicleInfo = vehicleManager.GetVehicleInfoByTid(transitCategoryData.OutTransitImei, cn, True, False, -1)
                            ' Driver name and phone come from the vehicle's first user; when the
                            ' vehicle is unknown they are blank and the operator is blank too.
                            If vehicleInfo Is Nothing = False Then
                                .Driver_Name = vehicleInfo.FirstUserName
                                .Driver_Phone = vehicleInfo.FirstUserPhone

                                .oprMan = .Driver_Name
                            Else
                                .Driver_Name = ""
                                .Driver_Phone = ""

                                .oprMan = .Driver_Name
                            End If

                            .Car_Card_Number = transitCategoryData.OutTransitVehicleNo
                            .Gps_Num = transitCategoryData.OutTransitTerminalid

                            '获取卸货点的unloaddesc
                            .UNLOAD_DESC = [Enum].GetName(GetType(Mapx.EnumMapxZoneType), Mapx.EnumMapxZoneType.ReceivingParty_中转库)

                            ' The receiving party is looked up by the same zone-type name that is
                            ' written into UNLOAD_DESC and UNLOAD_TYPE.
                            Dim transitReceivingParty As ZenriRen.ClassZenriRenTransitReceiveParty = zenriRenReceivingPartyManager.GetClassByUNLOAD_DESC(cn, [Enum].GetName(GetType(Mapx.EnumMapxZoneType), Mapx.EnumMapxZoneType.ReceivingParty_中转库))

                            ' Stays 0 when no receiving party matches, so the payload always
                            ' carries an unload_id.
                            .unload_id = 0
                            If transitReceivingParty Is Nothing = False Then
                                .unload_id = transitReceivingParty.unload_id
                            End If

                            .UNLOAD_TYPE = [Enum].GetName(GetType(Mapx.EnumMapxZoneType), Mapx.EnumMapxZoneType.ReceivingParty_中转库)

                        End With
                        newList.Add(startInTransitData)

                        WriteLog("开始发送,中转库启运")
                        ' Index 0 must be the list and index 1 the source label, because
                        ' SendJsonThread unpacks the array in that order.
                        ThreadPool.QueueUserWorkItem(AddressOf SendJsonThread, New Object() {newList, "中转库启运"})

                    Case EnumFiveDataState.Port_TransitReceiptConfirmation
                        Dim lineID As String = Trim(TextBoxLineID.Text)
                        If lineID.Length = 0 Then
                            WriteLog("行号不可为空，必须输入")
                            Exit Sub
                        End If
                        ' The transit record is checked before cloning; here it only supplies the
                        ' operator name.
                        Dim transitCategoryData As ZenriRen.ClassZenriRenTransitCategory = zenriRenTransitCategoryManager.GetClassByLineID(cn, lineID)
                        If transitCategoryData Is Nothing Then
                            WriteLog("在中转库中未找到对应的行ID")
                            Exit Sub
                        End If

                        Dim newList As New List(Of ClassFiveData)
                        Dim updateLineList As New List(Of ClassFiveDetailData)
                        For Each item As ClassFiveDetailData In fiveData.FiveDetailDataList
                            updateLineList.Add(item)
                        Next

                        Dim portUnloadConfirmData As ClassFiveData = fiveData.Clone
                        With portUnloadConfirmData
                            .syncType = EnumFiveDataState.Port_TransitReceiptConfirmation

                            ' The operator is the transit record's outbound man, not a driver from
                            ' vehicle data.
                            .oprMan = transitCategoryData.OutTransitMan

                            .FiveDetailDataList = (From fde In fiveData.FiveDetailDataList Where fde.Line_Id = lineID Select fde).ToList
                        End With
                        newList.Add(portUnloadConfirmData)

                        WriteLog("开始发送,港口卸货确认")
                        ThreadPool.QueueUserWorkItem(AddressOf SendJsonThread, New Object() {newList, "港口卸货确认"})

                    Case EnumFiveDataState.Transit_ReceiptConfirmation
                        Dim lineID As String = Trim(TextBoxLineID.Text)
                        If lineID.Length = 0 Then
                            WriteLog("行号不可为空，必须输入")
                            Exit Sub
                        End If
                        ' Same line-ID and transit checks as the port confirmation; only the sync
                        ' type and label differ.
                        Dim transitCategoryData As ZenriRen.ClassZenriRenTransitCategory = zenriRenTransitCategoryManager.GetClassByLineID(cn, lineID)
                        If transitCategoryData Is Nothing Then
                            WriteLog("在中转库中未找到对应的行ID")
                            Exit Sub
                        End If

                        Dim newList As New List(Of ClassFiveData)
                        Dim updateLineList As New List(Of ClassFiveDetailData)
                        For Each item As ClassFiveDetailData In fiveData.FiveDetailDataList
                            updateLineList.Add(item)
                        Next

                        Dim transitUnloadConfirmData As ClassFiveData = fiveData.Clone

                        With transitUnloadConfirmData
                            .FiveDetailDataList = (From fde In fiveData.FiveDetailDataList Where fde.Line_Id = lineID Select fde).ToList
                            .syncType = EnumFiveDataState.Transit_ReceiptConfirmation
                            .oprMan = transitCategoryData.OutTransitMan
                        End With
                        newList.Add(transitUnloadConfirmData)

                        WriteLog("开始发送,中转库卸货确认")
                        ThreadPool.QueueUserWorkItem(AddressOf SendJsonThread, New Object() {newList, "中转库卸货确认"})
                    ' No line ID is needed; the driver is found from the record's beginImei.
                    Case EnumFiveDataState.Factory_StartDeparture
                        Dim vehicleInfo = vehicleManager.GetVehicleInfoByTid(fiveData.beginImei, cn, True, False, -1)
                        Dim userName As String = ""
                        If vehicleInfo Is Nothing = False Then
                            userName = vehicleInfo.FirstUserName
                        End If

                        ' Every record returned for the document is changed in place, not cloned,
                        ' and the whole list is sent.
                        For Each item As ClassFiveData In list
                            With item
                                .oprMan = userName
                                .syncType = EnumFiveDataState.Factory_StartDeparture
                            End With
                        Next

                        WriteLog("开始发送,启运")
                        ThreadPool.QueueUserWorkItem(AddressOf SendJsonThread, New Object() {list, "启运"})
                    ' Any other state is refused before anything is queued.
                    Case Else
                        WriteLog("状态不允许")
                        Exit Sub
                End Select

            End Using
        Catch ex As Exception
            ' Errors from parsing, the database or the lookups end here and are only logged;
            ' errors raised later on the worker are handled inside SendJsonThread.
            WriteLog(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the file log on the calling thread. BeginInvoke does not wait, so a worker thread
    ''' continues before the text shows in the box.
    ''' </summary>
    Public Sub WriteLog(ByVal s As String)
        My.Application.Log.WriteEntry(s)
        With RichTextBox1
            If .InvokeRequired = True Then
                .BeginInvoke(New DelegateWriteLog(AddressOf WriteLogInvoke), New Object() {s})
            Else
                WriteLogInvoke(s)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Must run on the UI thread; it appends one line and scrolls so the newest entry stays
    ''' visible.
    ''' </summary>
    Public Sub WriteLogInvoke(ByVal s As String)
        With RichTextBox1
            .AppendText(s & vbCrLf)
            .ScrollToCaret()
        End With
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread with the object array queued by the click handler. The outer
    ''' catch covers unpacking and serialization; the inner catch covers the HTTP exchange, and each
    ''' logs under its own source name.
    ''' </summary>
    Public Sub SendJsonThread(obj As Object)
        Try

            Dim fiveDataList As List(Of ClassFiveData) = CType(obj(0), List(Of ClassFiveData))
            Dim sendSrc As String = obj(1)

            Dim json As String = jsonParser.JsonSerializerListNoZipNoUrlEncode(Of ClassFiveData)(fiveDataList)
            ' The request length is the UTF-8 byte count, not the character count: "中转库" is 3
            ' characters but 9 bytes.
            Dim jsonbByteArray As Byte() = Encoding.UTF8.GetBytes(json)

            Try
                Dim url As String = My.Settings.lisUrl
                ' The flag is read here, so toggling the checkbox affects any queued send that has
                ' not yet reached this line.
                If isTest Then
                    url = My.Settings.lisTestUrl
                End If


                ' Written before the request is made, so "Ok" here only means serialization
                ' succeeded.
                WriteLog(String.Format("send Json Ok,url:{0},sendSrc:{1},content:{2}", url, sendSrc, json))

                Dim objhttpWebRequest As HttpWebRequest = HttpWebRequest.Create(url) '定义连接

                With objhttpWebRequest
                    .ContentType = "application/json"
                    .Method = "post"
                    ' Must be set before GetRequestStream, and the bytes written must total
                    ' exactly this length.
                    .ContentLength = jsonbByteArray.Length
                End With


                '写参数
                Using objStreamWriter As Stream = objhttpWebRequest.GetRequestStream()
                    objStreamWriter.Write(jsonbByteArray, 0, jsonbByteArray.Length)
                End Using

                ' A non-success HTTP status makes GetResponse throw, so only successful replies
                ' reach the acknowledgement log.
                Using objWebResponse As HttpWebResponse = objhttpWebRequest.GetResponse()
                    Using objStreamReader As New StreamReader(objWebResponse.GetResponseStream())
                        Dim responseContent As String = objStreamReader.ReadToEnd
                        WriteLog("aldanex ack:" & responseContent)
                    End Using
                End Using

            Catch ex As Exception
                ' Logged as critical with the request-stage source name and also echoed to the UI
                ' box.
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "AddFiveDataWithDetail_JsonSend")
                WriteLog(ex.Message)
            End Try

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "AddFiveDataWithDetail_Json")
            WriteLog(ex.Message)
        End Try
    End Sub


    Private Sub CheckBoxIsTest_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxIsTest.CheckedChanged
        ' Takes effect only on sends that have not yet chosen their URL.
        isTest = CheckBoxIsTest.Checked
    End Sub

    ''' <summary>
    ''' Only the three states that filter detail lines by line ID enable the box; the departure
    ''' state ignores it.
    ''' </summary>
    Private Sub ComboBoxStatus_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxStatus.SelectedIndexChanged
        Try
            Dim status As EnumFiveDataState = CByte(System.Enum.Parse(GetType(EnumFiveDataState), ComboBoxStatus.SelectedValue))
            Select Case status
                Case EnumFiveDataState.Transit_StartInTransit
                    TextBoxLineID.Enabled = True
                Case EnumFiveDataState.Transit_ReceiptConfirmation
                    TextBoxLineID.Enabled = True
                Case EnumFiveDataState.Port_TransitReceiptConfirmation
                    TextBoxLineID.Enabled = True
                Case Else
                    TextBoxLineID.Enabled = False
            End Select
        Catch ex As Exception
            ' Also catches a failed parse during data binding at load, so the form still opens.
            WriteLog(ex.Message)
        End Try
    End Sub
End Class
