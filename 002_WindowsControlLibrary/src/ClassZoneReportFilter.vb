''' <summary>
''' Scans an ordered list of zone alerts and turns the sequence of states into events. FilterBegin
''' fires when a known state follows 未知 (including at the start), FilterChange fires when the state
''' flips between 出区域 and 入区域, and a repeated state fires nothing. Example: 出, 出, 入, 未知, 入 raises
''' Begin(出), nothing, Change(入), nothing, Begin(入). Handlers receive the whole list as sender.
''' </summary>
Public Class ClassZoneReportFilter
    Public Delegate Sub FilterBeginEventHandler(ByVal sender As Object, ByVal za As ClassZoneAlert, ByVal zoneAlertType As WindowsControlLibrary.EnumZoneState)
    ''' <summary>
    ''' 首次报警事件
    ''' </summary>
    ''' <remarks></remarks>
    Public Event FilterBegin As FilterBeginEventHandler

    Public Delegate Sub FilterChangeEventHandler(ByVal sender As Object, ByVal za As ClassZoneAlert, ByVal zoneAlertType As WindowsControlLibrary.EnumZoneState)
    ''' <summary>
    ''' 报警发生改变事件
    ''' </summary>
    ''' <remarks></remarks>
    Public Event FilterChange As FilterChangeEventHandler

    Public Sub BatchReport(ByVal cza As Generic.List(Of ClassZoneAlert))
        Try
            Dim cnt As Integer = 0
            Dim lastZoneAlertType As EnumZoneState = EnumZoneState.未知

            Do While cnt < cza.Count

                Dim zoneAlert As ClassZoneAlert = cza.Item(cnt)
                Select Case zoneAlert.ZoneAlertType
                    Case EnumZoneState.出区域
                        Select Case lastZoneAlertType
                            Case EnumZoneState.出区域
                            Case EnumZoneState.入区域
                                RaiseEvent FilterChange(cza, cza.Item(cnt), EnumZoneState.出区域)
                            Case EnumZoneState.未知
                                RaiseEvent FilterBegin(cza, cza.Item(cnt), EnumZoneState.出区域)
                        End Select
                    Case EnumZoneState.入区域
                        Select Case lastZoneAlertType
                            Case EnumZoneState.出区域
                                RaiseEvent FilterChange(cza, cza.Item(cnt), EnumZoneState.入区域)
                            Case EnumZoneState.入区域

                            Case EnumZoneState.未知
                                RaiseEvent FilterBegin(cza, cza.Item(cnt), EnumZoneState.入区域)
                        End Select
                    Case EnumZoneState.未知

                End Select

                ' Updated for every alert, 未知 included, so an unknown alert resets the sequence
                ' and the next known state raises FilterBegin again.
                lastZoneAlertType = zoneAlert.ZoneAlertType
                zoneAlert = Nothing
                cnt += 1
            Loop
        Catch ex As Exception
            ' Any exception, including one thrown by an event handler, ends the scan, and later
            ' alerts are not reported.
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchReport")
        End Try
    End Sub

End Class
