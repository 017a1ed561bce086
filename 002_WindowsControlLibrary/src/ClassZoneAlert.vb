''' <summary>
''' Holds one zone alert (serial numbers Vsn and ZoneSn, zone name, in/out state, speed, time) and
''' converts it to and from one '*'-separated text record. ToString writes six fields in the order
''' Vsn, ZoneSn, ZoneName, numeric state, Speed, SystemTime, and FromString reads them back in that
''' same order. FromString overwrites this instance's fields and returns the same object. On any
''' parse error it logs and returns Nothing, possibly with some fields already changed.
''' </summary>
Public Class ClassZoneAlert
    ''' <summary>
    ''' -1 marks a serial number not yet set; ZoneSn uses the same default.
    ''' </summary>
    Private vsnValue As Integer = -1

    Public Property Vsn() As Integer
        Get
            Return vsnValue
        End Get
        Set(ByVal Value As Integer)
            vsnValue = Value
        End Set
    End Property

    Private speedValue As UInt16 = 0

    Public Property Speed() As UInt16
        Get
            Return speedValue
        End Get
        Set(ByVal Value As UInt16)
            speedValue = Value
        End Set
    End Property

    Private zoneSnValue As Integer = -1
    Public Property ZoneSn() As Integer
        Get
            Return zoneSnValue
        End Get
        Set(ByVal Value As Integer)
            zoneSnValue = Value
        End Set
    End Property

    Private zoneNameValue As String = String.Empty
    Public Property ZoneName() As String
        Get
            Return zoneNameValue
        End Get
        Set(ByVal Value As String)
            zoneNameValue = Value
        End Set
    End Property
    Private zoneAlertTypeValue As EnumZoneState = EnumZoneState.未知
    Public Property ZoneAlertType() As EnumZoneState
        Get
            Return zoneAlertTypeValue
        End Get
        Set(ByVal Value As EnumZoneState)
            zoneAlertTypeValue = Value
        End Set
    End Property
    Private systemTimeValue As Date = New Date
    Public Property SystemTime() As Date
        Get
            Return systemTimeValue
        End Get
        Set(ByVal Value As Date)
            systemTimeValue = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' The enum is narrowed to Byte so the record holds its numeric code, which FromString
        ' turns back into the enum with CByte.
        Dim zt As Byte = ZoneAlertType
        Return Me.Vsn & "*" & Me.ZoneSn & "*" & Me.ZoneName & "*" & zt & "*" & Me.Speed & "*" & Me.SystemTime
    End Function

    Public Function FromString(ByVal s As String) As ClassZoneAlert
        Try
            Dim arr() As String = s.Split("*")
            ' Six fields are read; with exactly five, reading index 5 throws and the Catch returns
            ' Nothing.
            If arr.Length < 5 Then
                Return Nothing
            End If
            Dim index As Integer = 0
            Me.Vsn = CInt(arr(index))
            index += 1
            Me.ZoneSn = CInt(arr(index))
            index += 1
            Me.ZoneName = arr(index)
            index += 1
            Me.ZoneAlertType = CByte(arr(index))
            index += 1
            Me.Speed = CUShort(arr(index))
            index += 1
            ' ToString's date concatenation and CDate both use the current culture's format, so a
            ' record reads back as written only under the same culture.
            Me.SystemTime = CDate(arr(index))

            Return Me
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZoneAlert_FromString")
        End Try
        Return Nothing
    End Function
End Class
