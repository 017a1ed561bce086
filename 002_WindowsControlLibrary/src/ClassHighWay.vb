' Polls a highway web service for blocked road sections, fetches each section's details, and
' stores the combined result in SQL Server. BatchGetHighWayInfo starts an asynchronous request for
' the summary list. Its callback pulls JSON arrays out of the wrapped response and raises a
' private event. That event's handler stores the summaries in hwList and requests the first
' block's details. Each detail callback appends matching fragments to totalHighwayInfo and starts
' the next request, so details are fetched one at a time; after the last block the fragments are
' merged into one array, raised through recHighWayTotalDetailInfo and inserted. GetLastInfo reads
' back the newest stored row.
Imports System.Net
Imports System.IO
Imports System.Text.RegularExpressions
Imports System
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Public Class ClassHighWayBlockInfoManager
    ''' <summary>
    ''' Connection string given to the constructor; it is used only when a finished detail batch is
    ''' inserted.
    ''' </summary>
    Dim databaseStr As String = ""
    ''' <summary>
    ''' 批量获取返回非json的数据信息
    ''' </summary> 
    Public Event recHighWayTotalDetailInfo(ByVal o As Object, hwList As List(Of ClassHighWayBlockDetailInfo), jsonStr As String)
    ''' <summary>
    ''' Carries each summary array from the response callback to the handler below, which starts the
    ''' detail chain.
    ''' </summary>
    Private Event recHighWayTotalInfo(ByVal o As Object, hwList As List(Of ClassHighWayBlockInfo), jsonStr As String)
    ''' <summary>
    ''' Holds the detail array fragments of the current run, as "[{...}][{...}]", until they are
    ''' merged into one array.
    ''' </summary>
    Dim totalHighwayInfo As String = String.Empty
    ''' <summary>
    ''' Number of detail requests started in this run; the request in flight is for hwList at this
    ''' value minus one.
    ''' </summary>
    Dim totalHighwayInfoCOunt As Integer = 0
    Dim hwList As New List(Of ClassHighWayBlockInfo)
    Sub New(ByVal dbStr As String)
        databaseStr = dbStr
    End Sub
    ''' <remarks>只获取详细信息即可</remarks>
    Sub BatchGetHighWayInfo()
        Try
            ' Shared run state is cleared before a new run, so leftovers from an earlier run that
            ' failed partway are not carried into this one.
            totalHighwayInfo = ""
            totalHighwayInfoCOunt = 0
            hwList = New List(Of ClassHighWayBlockInfo)
            Dim httpReq As HttpWebRequest = WebRequest.Create(String.Format("{0}/chinahighway/newMsg.do?callback=newBlockHandler", My.Settings.highWayUrl))
            ' The request travels in a one-element array as the async state, so the callback can
            ' recover it and read its response.
            httpReq.BeginGetResponse(AddressOf BatchGetHighWayInfo, New HttpWebRequest() {httpReq})
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchGetHighWayInfo")
        End Try

    End Sub
    Private Sub BatchGetHighWayInfo(ByVal ir As IAsyncResult)
        Try
            Dim httpReq As HttpWebRequest = ir.AsyncState(0)
            Using stmR As New StreamReader(httpReq.GetResponse.GetResponseStream, True)
                Dim strSource As String = stmR.ReadToEnd()
                Dim pattern As String
                ' The match is non-greedy and uses Singleline, so each match runs from a "[{" to
                ' the first "}]" after it, across line breaks. This strips a wrapper such as
                ' newBlockHandler(...) and keeps only the array text.
                pattern = "(\[\{.*?\}\])"
                Dim defaultRegex As New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim mc As MatchCollection = defaultRegex.Matches(strSource)
                For Each mat As Match In mc
                    If mat.Success Then
                        strSource = mat.Value
                        Try
                            ' A fragment that fails to deserialize, for example because of an
                            ' unparseable start_time, is logged and skipped; other matches are
                            ' still raised.
                            Dim hww As List(Of ClassHighWayBlockInfo) = JsonConvert.DeserializeObject(Of List(Of ClassHighWayBlockInfo))(strSource)
                            RaiseEvent recHighWayTotalInfo(ir, hww, strSource)
                        Catch ex As Exception
                            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchGetHighWayInfo1")
                        End Try
                    End If
                Next
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchGetHighWayInfo")
        End Try
    End Sub
    Public Function GetLastInfo(ByVal dbStr As String) As List(Of ClassHighWayBlockDetailInfo)
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                ' Using closes the connection once the overload returns; on any failure the caller
                ' gets Nothing.
                Return GetLastInfo(sqlConn)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHighWayBlockInfoManager_Getlastinfo")
        End Try
        Return Nothing
    End Function
    Public Function GetLastInfo(ByVal sqlConn As SqlClient.SqlConnection) As List(Of ClassHighWayBlockDetailInfo)
        Try
            ' Takes the newest row by createdate. Its text must be a JSON array of detail objects,
            ' in the form Insert stores.
            Dim sqlText As String = "select top 1 highwayInfo from highwayinfo order by createdate desc"
            Dim res As String = SqlGetExecuteScalar(sqlConn, sqlText)
            Dim hwList As List(Of ClassHighWayBlockDetailInfo) = JsonConvert.DeserializeObject(Of List(Of ClassHighWayBlockDetailInfo))(res)
            Return hwList
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHighWayBlockInfoManager_Getlastinfo")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the rows affected, 1 for a normal insert, or -1 if opening the connection or
    ''' inserting throws.
    ''' </summary>
    Public Function Insert(ByVal dbStr As String, jsStr As String) As Integer
        Try
            Using sqlConn As New SqlClient.SqlConnection(dbStr)
                sqlConn.Open()
                Return Insert(sqlConn, jsStr)
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHighWayBlockInfoManager_insert")
        End Try
        Return -1
    End Function
    Public Function Insert(ByVal sqlConn As SqlClient.SqlConnection, jsStr As String) As Integer
        Try
            Dim sqlText As String = "INSERT INTO HighWayInfo (highwayInfo )VALUES (@highwayInfo)"
            My.Application.Log.WriteEntry(String.Format("插入highWayInfo:{0}", jsStr))
            Using sqlCmd As New SqlClient.SqlCommand(sqlText, sqlConn)
                ' The JSON goes in as a parameter, trimmed of surrounding whitespace, rather than
                ' being spliced into the SQL text.
                sqlCmd.Parameters.AddWithValue("@highwayInfo", Trim(jsStr))
                Return sqlCmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHighWayBlockInfoManager_insert")
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' The parameter hwList shadows the field, so Me.hwList is the accumulated list. If no
    ''' summaries arrive, no detail request starts, and this run raises no detail event and inserts
    ''' nothing.
    ''' </summary>
    Private Sub ClassHighWayBlockInfoManager_recHighWayTotalInfo(ByVal o As Object, hwList As System.Collections.Generic.List(Of ClassHighWayBlockInfo), jsonStr As String) Handles Me.recHighWayTotalInfo
        Try
            Me.hwList.AddRange(hwList)
            If Me.hwList.Count > 0 Then
                Me.totalHighwayInfoCOunt += 1
                BatchGetHighWayDetailInfo(Me.hwList(Me.totalHighwayInfoCOunt - 1).block_id)
            End If
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassHighWayBlockInfoManager_recHighWayTotalInfo")
        End Try
        
    End Sub
    Public Sub BatchGetHighWayDetailInfo(ByVal block_id As String)
        Try
            ' onePageCount=5 and currentPage=1 request only the first page of up to five detail
            ' records for the block.
            Dim httpReq As HttpWebRequest = WebRequest.Create(String.Format("{1}/chinahighway/idLinker.do?onePageCount=5&currentPage=1&id={0}", block_id, My.Settings.highWayUrl))
            httpReq.BeginGetResponse(AddressOf BatchGetHighWayDetailInfo, New HttpWebRequest() {httpReq})
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchGetHighWayDetailInfo")
        End Try
    End Sub
    Private Sub BatchGetHighWayDetailInfo(ByVal ir As IAsyncResult)
        Try
            Dim httpReq As HttpWebRequest = ir.AsyncState(0)
            Using stmR As New StreamReader(httpReq.GetResponse.GetResponseStream, True)
                Dim strSource As String = stmR.ReadToEnd()
                Dim pattern As String
                pattern = "(\[\{.*?\}\])"
                Dim defaultRegex As New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim mc As MatchCollection = defaultRegex.Matches(strSource)
                For Each mat As Match In mc
                    If mat.Success Then
                        Try
                            strSource = mat.Value
                            ' Only a fragment that holds both keys is kept.
                            If strSource.Length > 2 And strSource.Contains("block_reason") And strSource.Contains("road_code") Then
                                totalHighwayInfo += strSource
                            End If
                        Catch ex As Exception
                            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchGetHighWayDetailInfo1")
                        End Try

                    End If
                Next
                ' Details are fetched one at a time: the next request starts only after this
                ' response is parsed, whether or not it held details. totalHighwayInfoCOunt is
                ' the index of the next block to request, so equal to hwList.Count means every
                ' block has answered.
                If totalHighwayInfoCOunt < hwList.Count Then
                    totalHighwayInfoCOunt += 1
                    BatchGetHighWayDetailInfo(hwList(totalHighwayInfoCOunt - 1).block_id)
                Else
                    ' Joins the fragments into one JSON array, so "[{a}][{b}]" becomes
                    ' "[{a},{b}]".
                    totalHighwayInfo = totalHighwayInfo.Replace("][", ",")
                    Dim hww As List(Of ClassHighWayBlockDetailInfo) = JsonConvert.DeserializeObject(Of List(Of ClassHighWayBlockDetailInfo))(totalHighwayInfo)
                    ' If deserialization above throws, the outer catch logs it, and both this
                    ' event and the insert are skipped.
                    RaiseEvent recHighWayTotalDetailInfo(Me.hwList, hww, totalHighwayInfo)
                    Insert(Me.databaseStr, totalHighwayInfo)
                    ' Resets the run state so the next run starts empty; hwList is kept until
                    ' BatchGetHighWayInfo clears it.
                    totalHighwayInfoCOunt = 0
                    totalHighwayInfo = ""
                End If
            End Using
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "BatchGetHighWayDetailInfo")
        End Try
    End Sub
End Class
''' <summary>
''' Detail record that Newtonsoft fills by matching JSON keys to these property names. It inherits
''' the summary fields, so coordinates and start time are parsed the same way.
''' </summary>
Public Class ClassHighWayBlockDetailInfo
    Inherits ClassHighWayBlockInfo
    Private _id As String
    Public Property description As String
    Public Property section_uuid As String
    Public Property block_reason As String
    Public Property road_code As String
    Public Property road_name As String
    Public Property start_stake As String
    Public Property end_stake As String
    Public Property coords As String
    Public Property start_coord As String
    Public Property end_coord As String
    Public Property block_way As Integer
    Public Property block_way_type As Integer
    Public Property block_type As String
    Public Property unit_name As String
    Public Property province_id As String
    Public Property nei_disd_list As String
    Public Property photo_path_list As String
    Public Property load_time As String
    Public Property estimate_time As String
    Public Property resume_time As String
    Public Property recover_mark As Integer
    ''' <summary>
    ''' Setting id also sets the inherited block_id, so detail records carry the same key that the
    ''' summaries use for their requests.
    ''' </summary>
    Public Property id As String
        Set(value As String)
            _id = value
            block_id = value
        End Set
        Get
            Return _id
        End Get
    End Property

End Class
Public Class ClassHighWayBlockInfo
    Private _center_coord As String
    Private _start_time As String
    Public Property str As String
    Public Property center_coord As String
        Set(value As String)
            _center_coord = value
            If Len(value) > 0 Then
                Dim cos() As String = value.Split(" ")
                If cos.Length = 2 Then
                    lng = CDbl(cos(0))
                    lat = CDbl(cos(1))

                End If
            End If
        End Set
        Get
            Return _center_coord
        End Get
    End Property

    Public Property start_time As String
        Set(value As String)
            ' DateTime.Parse throws on text it cannot read, which fails deserialization of the
            ' whole fragment. StartTimeDate is kept in step through its backing field.
            _start_time = value
            Me._StartTimeDate = DateTime.Parse(value)
        End Set
        Get
            Return _start_time
        End Get
    End Property
    ''' <summary>
    ''' Set only by the center_coord setter, unless a JSON key of the same name is also present.
    ''' </summary>
    Public Property lat As Double
    Public Property lng As Double

    Public Property StartTimeDate As DateTime

    Public Property block_id As String

End Class
