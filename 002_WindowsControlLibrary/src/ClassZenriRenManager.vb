Imports System.Data.SqlClient

Public Class ClassZenriRenManager

    ''' <summary>
    ''' Loads the header rows whose Doc_Number matches exactly, in ID order, then attaches each
    ''' header's detail rows. Returns Nothing after a logged failure, so callers must not treat
    ''' Nothing as an empty result.
    ''' </summary>
    Public Function GetFiveDataByDocNumberExact(ByVal docNumber As String, ByVal sqlConn As SqlConnection) As List(Of ClassFiveData)
        Try
            Dim list As New List(Of ClassFiveData)
            Using cmd As New SqlCommand("select * from FiveData where Doc_Number=@Doc_Number order by ID", sqlConn)
                cmd.Parameters.AddWithValue("@Doc_Number", docNumber)
                ' All headers are read and the reader closed before any detail query runs. An
                ' ADO.NET connection allows only one open reader at a time unless multiple active
                ' result sets are enabled.
                Using reader As SqlDataReader = cmd.ExecuteReader
                    While reader.Read
                        Dim fd As New ClassFiveData
                        With fd
                            .ID = isIntDbNull(reader, "ID")
                            .Doc_Number = isStrDbNull(reader, "Doc_Number")
                            .syncType = isIntDbNull(reader, "syncType")
                            .oprMan = isStrDbNull(reader, "oprMan")
                            .beginImei = isStrDbNull(reader, "beginImei")
                            .Carrier_Name = isStrDbNull(reader, "Carrier_Name")
                            .Carrier_Number = isStrDbNull(reader, "Carrier_Number")
                            .Driver_Name = isStrDbNull(reader, "Driver_Name")
                            .Driver_Phone = isStrDbNull(reader, "Driver_Phone")
                            .Car_Card_Number = isStrDbNull(reader, "Car_Card_Number")
                            .Gps_Num = isStrDbNull(reader, "Gps_Num")
                            .unload_id = isIntDbNull(reader, "unload_id")
                            .UNLOAD_DESC = isStrDbNull(reader, "UNLOAD_DESC")
                            .UNLOAD_TYPE = isStrDbNull(reader, "UNLOAD_TYPE")
                        End With
                        list.Add(fd)
                    End While
                End Using
            End Using
            ' Runs one detail query per header, so a document with N headers costs N+1 round trips
            ' on the same connection.
            For Each fd As ClassFiveData In list
                Using cmd As New SqlCommand("select * from FiveDetailData where Five_Id=@Five_Id order by ID", sqlConn)
                    cmd.Parameters.AddWithValue("@Five_Id", fd.ID)
                    Using reader As SqlDataReader = cmd.ExecuteReader
                        While reader.Read
                            ' Five_Id is copied from the header instead of read from the row. This
                            ' relies on FiveDetailDataList already being a non-null list when
                            ' ClassFiveData is created.
                            fd.FiveDetailDataList.Add(New ClassFiveDetailData With {.ID = isIntDbNull(reader, "ID"), .Five_Id = fd.ID, .Line_Id = isStrDbNull(reader, "Line_Id")})
                        End While
                    End Using
                End Using
            Next
            Return list
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetFiveDataByDocNumberExact")
        End Try
        Return Nothing
    End Function

End Class
