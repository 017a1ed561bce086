''' <summary>
''' Holds a record's header fields and its list of ClassFiveDetailData lines; ID starts at -1 and
''' every string starts empty.
''' </summary>
Public Class ClassFiveData
    Public Property ID As Integer = -1
    Public Property Doc_Number As String = ""
    Public Property syncType As EnumFiveDataState
    Public Property oprMan As String = ""
    Public Property beginImei As String = ""
    Public Property Carrier_Name As String = ""
    Public Property Carrier_Number As String = ""
    Public Property Driver_Name As String = ""
    Public Property Driver_Phone As String = ""
    Public Property Car_Card_Number As String = ""
    Public Property Gps_Num As String = ""
    Public Property unload_id As Integer
    Public Property UNLOAD_DESC As String = ""
    Public Property UNLOAD_TYPE As String = ""
    Public Property FiveDetailDataList As New List(Of ClassFiveDetailData)

    ''' <summary>
    ''' Copies every field, then gives the copy its own list, so adding or removing lines on the
    ''' clone leaves the source list alone; the detail objects themselves stay shared.
    ''' </summary>
    Public Function Clone() As ClassFiveData
        Dim c As ClassFiveData = CType(Me.MemberwiseClone, ClassFiveData)
        c.FiveDetailDataList = New List(Of ClassFiveDetailData)(FiveDetailDataList)
        Return c
    End Function
End Class
