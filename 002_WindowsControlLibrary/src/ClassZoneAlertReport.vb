''' <summary>
''' Pairs three zone alerts for one Vsn to measure time spent outside and then inside a zone:
''' ZoneOutTime spans LastOutZoneAlert to InZoneAlert, and ZoneInTime spans InZoneAlert to
''' OutZoneAlert. Both are computed on each read from the alerts' SystemTime values and are
''' formatted by ModuleFuctions.ConvertSecondToHourStr. ToString joins Vsn and the three alerts' own
''' '*' records with '|'. FromStr parses that layout back into this instance, filling the existing
''' alert objects through ClassZoneAlert.FromString.
''' </summary>
Public Class ClassZoneAlertReport
    ''' <summary>
    ''' Seconds from LastOutZoneAlert to InZoneAlert. Returns 0 if either alert still has the
    ''' default 未知 state, so a fresh report reads 0 rather than a span from the default Date.
    ''' Example: out at 10:00:00 and in at 10:05:30 gives 330.
    ''' </summary>
    Public ReadOnly Property ZoneOutTime As Long
        Get
            If Me.InZoneAlert.ZoneAlertType = EnumZoneState.未知 Then
                Return 0
            End If
            If Me.LastOutZoneAlert.ZoneAlertType = EnumZoneState.未知 Then
                Return 0
            End If
            Return DateDiff(DateInterval.Second, Me.LastOutZoneAlert.SystemTime, Me.InZoneAlert.SystemTime)
        End Get
    End Property
    Public ReadOnly Property ZoneOutTimeString As String
        Get
            Return ModuleFuctions.ConvertSecondToHourStr(Me.ZoneOutTime)
        End Get
    End Property

    Public ReadOnly Property ZoneInTimeString As String
        Get
            Return ModuleFuctions.ConvertSecondToHourStr(Me.ZoneInTime)
        End Get
    End Property

    ''' <summary>
    ''' Seconds from InZoneAlert to OutZoneAlert, with the same 0 rule when either state is 未知. The
    ''' result is negative if OutZoneAlert's time is earlier than InZoneAlert's.
    ''' </summary>
    Public ReadOnly Property ZoneInTime As Long
        Get
            If Me.OutZoneAlert.ZoneAlertType = EnumZoneState.未知 Then
                Return 0
            End If
            If Me.InZoneAlert.ZoneAlertType = EnumZoneState.未知 Then
                Return 0
            End If
            Return DateDiff(DateInterval.Second, Me.InZoneAlert.SystemTime, Me.OutZoneAlert.SystemTime)
        End Get
    End Property

    ''' <summary>
    ''' Each alert starts as a new ClassZoneAlert, so the duration properties never meet Nothing
    ''' unless a caller assigns it.
    ''' </summary>
    Private lastOutZoneAlertValue As New ClassZoneAlert
    Public Property LastOutZoneAlert As ClassZoneAlert
        Get
            Return lastOutZoneAlertValue
        End Get
        Set(ByVal value As ClassZoneAlert)
            lastOutZoneAlertValue = value
        End Set
    End Property
    Private outZoneAlertValue As New ClassZoneAlert
    Public Property OutZoneAlert As ClassZoneAlert
        Get
            Return outZoneAlertValue
        End Get
        Set(ByVal value As ClassZoneAlert)
            outZoneAlertValue = value
        End Set
    End Property
    Private inZoneAlertValue As New ClassZoneAlert
    Public Property InZoneAlert As ClassZoneAlert
        Get
            Return inZoneAlertValue
        End Get
        Set(ByVal value As ClassZoneAlert)
            inZoneAlertValue = value
        End Set
    End Property
    Private vsnValue As Integer
    Public Property Vsn As Integer
        Get
            Return vsnValue
        End Get
        Set(ByVal value As Integer)
            vsnValue = value
        End Set
    End Property
    Public Overrides Function ToString() As String
        ' The alert records use '*' internally, so splitting on '|' yields four parts as long as
        ' no zone name contains '|'.
        Return Me.Vsn & "|" & Me.LastOutZoneAlert.ToString & "|" & Me.InZoneAlert.ToString & "|" & Me.OutZoneAlert.ToString
    End Function
    Public Function FromStr(ByVal recStr As String) As ClassZoneAlertReport
        Try
            Dim recStrArr() As String = recStr.Split("|")
            ' Four parts are read; with exactly three, reading index 3 throws and the Catch
            ' returns Nothing.
            If recStrArr.Length < 3 Then
                Return Nothing
            End If
            Dim index As Integer = 0
            Me.Vsn = CInt(recStrArr(index))
            index += 1

            ' A sub-record that fails to parse returns Nothing; that Nothing is not stored in the
            ' property, and this function returns Nothing instead.
            Dim parsedAlert As ClassZoneAlert = Me.LastOutZoneAlert.FromString(recStrArr(index))
            If parsedAlert Is Nothing Then Return Nothing
            Me.LastOutZoneAlert = parsedAlert
            index += 1
            ' Vsn and LastOutZoneAlert are already overwritten at this point, so a Nothing result
            ' here can leave this report partly updated.
            parsedAlert = Me.InZoneAlert.FromString(recStrArr(index))
            If parsedAlert Is Nothing Then Return Nothing
            Me.InZoneAlert = parsedAlert
            index += 1
            parsedAlert = Me.OutZoneAlert.FromString(recStrArr(index))
            If parsedAlert Is Nothing Then Return Nothing
            Me.OutZoneAlert = parsedAlert
            Return Me
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassZoneAlertReport_FromStr")
        End Try
        Return Nothing
    End Function
End Class
