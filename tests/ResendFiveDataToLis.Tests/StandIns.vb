Imports System.IO
Imports Newtonsoft.Json.Linq

''' <summary>
''' The SQL Server stand-in on the sample data and two LIS stand-ins (the production and the test
''' address), with the program's settings pointed at them.
''' </summary>
Public Class StandIns
    Implements IDisposable

    ''' <summary>
    ''' A new temp folder per fixture, so both record files start absent and Received returns an
    ''' empty list for them.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))
    Public ReadOnly LisFile As String = Path.Combine(folder, "lis.jsonl")
    Public ReadOnly LisTestFile As String = Path.Combine(folder, "lis-test.jsonl")
    Private ReadOnly processes As New List(Of StandInProcess)

    Public Sub New()
        Directory.CreateDirectory(folder)
        Dim sql = StandInProcess.SqlServer("001_ResendFiveDataToLis/sample/sample_data.sql")
        ' Quoted because the temp path may contain spaces; each LisStub gets its own output file
        ' as the argument after its port.
        Dim lis = New StandInProcess("stubs/LisStub/bin/Debug/net48/LisStub.exe", """" & LisFile & """")
        Dim lisTest = New StandInProcess("stubs/LisStub/bin/Debug/net48/LisStub.exe", """" & LisTestFile & """")
        processes.AddRange({sql, lis, lisTest})
        ' My.MySettings is reached by reflection through its shared Default instance, and each
        ' value is set through its string indexer by late binding.
        Dim settings As Object = GetType(ResendFiveDataToLis.Form1).Assembly.GetType("ResendFiveDataToLis.My.MySettings").GetProperty("Default").GetValue(Nothing)
        settings("appDataBaseAddr") = "127.0.0.1"
        settings("appDataBasePort") = sql.Port
        ' Both URLs share the same path and differ only in port, so the file a record lands in
        ' shows which address the form used.
        settings("lisUrl") = "http://127.0.0.1:" & lis.Port & "/logi/fiveData_transit/"
        settings("lisTestUrl") = "http://127.0.0.1:" & lisTest.Port & "/logi/fiveData_transit/"
    End Sub

    Public Shared Function Received(ByVal file As String) As List(Of JObject)
        ' A file that has not been written yet counts as no records; otherwise each line is parsed
        ' as one JSON object.
        If Not IO.File.Exists(file) Then Return New List(Of JObject)
        Return IO.File.ReadAllLines(file).Select(Function(l) JObject.Parse(l)).ToList
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the SQL Server process and both LisStub processes started in the constructor.
        processes.ForEach(Sub(p) p.Dispose())
    End Sub
End Class
