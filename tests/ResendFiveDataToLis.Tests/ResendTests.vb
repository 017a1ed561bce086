Imports System.IO
Imports Newtonsoft.Json.Linq

''' <summary>
''' One StandIns is shared by every test in the class, so the received-record files keep growing;
''' each check counts the records before a send and looks only at the new ones.
''' </summary>
Public Class ResendTests
    Implements IClassFixture(Of StandIns)

    Private ReadOnly stands As StandIns

    Public Sub New(ByVal stands As StandIns)
        Me.stands = stands
    End Sub

    ''' <summary>
    ''' Resends through the form to the production or test URL and returns just the records that the
    ''' matching LisStub appended during this call.
    ''' </summary>
    Private Function Send(ByVal docNum As String, ByVal state As String, ByVal lineId As String, Optional ByVal isTest As Boolean = False) As List(Of JObject)
        Dim file As String = If(isTest, stands.LisTestFile, stands.LisFile)
        Dim before As Integer = StandIns.Received(file).Count
        Dim log As String = ""
        FormDriver.RunOnSta(
            Sub()
                Using d As New FormDriver
                    d.Control(Of CheckBox)("CheckBoxIsTest").Checked = isTest
                    d.Resend(docNum, state, lineId)
                    ' Waits up to 30 s for the acknowledgement line and passes the whole log as
                    ' the failure message, so a timeout shows what the form did log.
                    Assert.True(d.WaitForLog("aldanex ack:", 30), d.LogText)
                    ' Copied out inside the Using block because the form is disposed when the
                    ' block ends on the STA thread.
                    log = d.LogText
                End Using
            End Sub)
        ' The acknowledgement must carry a count, checked only after the form is gone.
        Assert.Contains("""count""", log)
        Return StandIns.Received(file).Skip(before).ToList
    End Function

    ''' <summary>
    ''' Line_Id of each FiveDetailDataList entry, in order, so a record can be compared with the
    ''' lines it should carry.
    ''' </summary>
    Private Shared Function Lines(ByVal record As JObject) As String()
        Return record("FiveDetailDataList").Select(Function(l) CStr(l("Line_Id"))).ToArray
    End Function

    <Fact>
    Public Sub StartDepartureSendsEveryRecordWithTheDriverOfItsImei()
        ' One departure yields two records, L001 with L002 and then L003, all for the same
        ' document, with syncType 0 and one operator.
        Dim got = Send("ZXD2026120001", "Factory_StartDeparture", "")
        Assert.Equal(2, got.Count)
        For Each r In got
            Assert.Equal("ZXD2026120001", CStr(r("Doc_Number")))
            Assert.Equal(0, CInt(r("syncType")))
            Assert.Equal("王师傅", CStr(r("oprMan")))
        Next
        Assert.Equal({"L001", "L002"}, Lines(got(0)))
        Assert.Equal({"L003"}, Lines(got(1)))
    End Sub

    <Fact>
    Public Sub StartInTransitSendsTheLineWithTheTransitCarrierDriverAndDepot()
        ' Single also asserts that exactly one record was sent for the line.
        Dim r = Send("ZXD2026120001", "Transit_StartInTransit", "L002").Single
        Assert.Equal(1, CInt(r("syncType")))
        Assert.Equal({"L002"}, Lines(r))
        Assert.Equal("中转运输公司", CStr(r("Carrier_Name")))
        Assert.Equal("C100", CStr(r("Carrier_Number")))
        Assert.Equal("赵师傅", CStr(r("Driver_Name")))
        Assert.Equal("13800000003", CStr(r("Driver_Phone")))
        Assert.Equal("赵师傅", CStr(r("oprMan")))
        Assert.Equal("豫B67890", CStr(r("Car_Card_Number")))
        Assert.Equal("G002", CStr(r("Gps_Num")))
        Assert.Equal("ReceivingParty_中转库", CStr(r("UNLOAD_DESC")))
        Assert.Equal("ReceivingParty_中转库", CStr(r("UNLOAD_TYPE")))
        Assert.Equal(21, CInt(r("unload_id")))
    End Sub

    <Fact>
    Public Sub PortReceiptConfirmationSendsTheLineWithTheTransitMan()
        ' syncType runs 0 to 3 in the same order as the four states in the status box.
        Dim r = Send("ZXD2026120001", "Port_TransitReceiptConfirmation", "L002").Single
        Assert.Equal(2, CInt(r("syncType")))
        Assert.Equal("周库管", CStr(r("oprMan")))
        Assert.Equal({"L002"}, Lines(r))
        ' The driver name is the departure driver's, not the transit driver that
        ' Transit_StartInTransit sends.
        Assert.Equal("王师傅", CStr(r("Driver_Name")))
    End Sub

    <Fact>
    Public Sub TransitReceiptConfirmationGoesToTheTestAddressWhenTheBoxIsChecked()
        ' Counted on the production file so the last assert can show that nothing reached it while
        ' the test box was checked.
        Dim prodBefore As Integer = StandIns.Received(stands.LisFile).Count
        Dim r = Send("ZXD2026120001", "Transit_ReceiptConfirmation", "L002", True).Single
        Assert.Equal(3, CInt(r("syncType")))
        Assert.Equal("周库管", CStr(r("oprMan")))
        Assert.Equal({"L002"}, Lines(r))
        Assert.Equal(prodBefore, StandIns.Received(stands.LisFile).Count)
    End Sub

    <Fact>
    Public Sub RefusalsShowTheirMessageAndSendNothing()
        ' Each case holds the document, state, line ID and expected message: empty line ID,
        ' unknown document, line not at the transit depot, and unknown line.
        Dim cases = {
            ({"ZXD2026120001", "Transit_StartInTransit", "", "行号不可为空，必须输入"}),
            ({"ZXD2026129999", "Factory_StartDeparture", "", "装箱单号ZXD2026129999不存在"}),
            ({"ZXD2026120001", "Port_TransitReceiptConfirmation", "L001", "在中转库中未找到对应的行ID"}),
            ({"ZXD2026120001", "Transit_StartInTransit", "L009", "未找到对应的行ID"})}
        Dim before As Integer = StandIns.Received(stands.LisFile).Count
        FormDriver.RunOnSta(
            Sub()
                For Each c In cases
                    Using d As New FormDriver
                        d.Resend(c(0), c(1), c(2))
                        Assert.True(d.WaitForLog(c(3), 10), d.LogText)
                        ' Splitting the log on CR and LF makes the message match a whole log line,
                        ' not just part of one.
                        Assert.Contains(c(3), d.LogText.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
                        ' The start-of-sending message must be absent, so each refusal happened
                        ' before any request was built.
                        Assert.DoesNotContain("开始发送", d.LogText)
                    End Using
                Next
            End Sub)
        ' The half-second pause gives a late request time to land in the file before the counts
        ' are compared.
        Threading.Thread.Sleep(500)
        Assert.Equal(before, StandIns.Received(stands.LisFile).Count)
    End Sub

End Class
