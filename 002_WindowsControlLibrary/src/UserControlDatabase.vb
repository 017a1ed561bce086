''' <summary>
''' Lets the user view and edit a database address, username, password and port. On load, the text
''' boxes are filled from application settings and then locked. Each box's TextChanged handler
''' copies the trimmed text into a private backing field. The Modify button works as a two-state
''' toggle: the first click unlocks the boxes, and the second builds a dbCfg from the backing
''' fields, raises valueChanged and locks the boxes again.
''' </summary>
Public Class UserControlDatabase
    ''' <summary>
    ''' Handlers receive a new dbCfg built by SetValue, a snapshot taken at confirm time rather than
    ''' a live view of the control.
    ''' </summary>
    Public Event valueChanged(sender As Object, e As dbCfg)
    Private Sub TextBoxDBPass_TextChanged(sender As Object, e As EventArgs) Handles TextBoxDBPass.TextChanged
        Try
            ' Trimming happens here, so the backing field lags the box only until the next
            ' keystroke; the public getters therefore return trimmed text.
            dbPassValue = Trim(Me.TextBoxDBPass.Text)
        Catch ex As Exception
            MsgBox(My.Resources.appError, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub TextBoxDBAddr_TextChanged(sender As Object, e As EventArgs) Handles TextBoxDBAddr.TextChanged
        Try
            dbAddrValue = Trim(Me.TextBoxDBAddr.Text)
        Catch ex As Exception
            MsgBox(My.Resources.appError, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub TextBoxDBUsername_TextChanged(sender As Object, e As EventArgs) Handles TextBoxDBUsername.TextChanged
        Try
            dbUsernameValue = Trim(Me.TextBoxDBUsername.Text)
        Catch ex As Exception
            MsgBox(My.Resources.appError, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' A port box that holds no number, such as an empty one, gives port 0.
    ''' </summary>
    Private Sub TextBoxDBPort_TextChanged(sender As Object, e As EventArgs) Handles TextBoxDBPort.TextChanged
        Try
            ' TryParse writes the result straight into the field, so " 3306 " becomes 3306 after
            ' Trim, while "abc" leaves 0.
            Integer.TryParse(Trim(Me.TextBoxDBPort.Text), dbPortValue)
        Catch ex As Exception
            MsgBox(My.Resources.appError, MsgBoxStyle.Critical)
        End Try
    End Sub


    Private Sub ButtonModi_Click(sender As Object, e As EventArgs) Handles ButtonModi.Click
        With Me.ButtonModi
            ' The caption itself is the edit state. The first caption means locked, so a click
            ' unlocks the boxes and shows the second caption. The second caption means editing, so
            ' a click commits and relocks.
            Select Case .Text
                Case "修改"
                    .Text = "确定"
                    Me.SetModiState(True)
                Case "确定"
                    .Text = "修改"
                    ' Values are published before the boxes are locked, and the button is passed
                    ' on as the event sender.
                    Me.SetValue(sender)
                    Me.SetModiState(False)

            End Select
        End With

    End Sub
    Public Sub SetValue(sender As Object)
        Dim dbcf As New dbCfg
        With dbcf
            ' Reads go through the properties, so they take the backing fields rather than the raw
            ' box text.
            .DBPass = Me.DBPass
            .DBPort = Me.DBPort
            .DBUsername = Me.DBUsername
            .DBAddr = Me.DBAddr
        End With
        RaiseEvent valueChanged(sender, dbcf)
    End Sub
    Public Sub SetModiState(state As Boolean)
        Me.TextBoxDBPort.Enabled = state
        Me.TextBoxDBAddr.Enabled = state
        Me.TextBoxDBPass.Enabled = state
        Me.TextBoxDBUsername.Enabled = state

    End Sub

    Private dbPassValue As String
    Public Property DBPass As String
        Get
            Return dbPassValue
        End Get
        Set(value As String)
            dbPassValue = value
            ' Assigning Text raises TextChanged when the text differs, which stores the trimmed
            ' form over the raw value just saved.
            TextBoxDBPass.Text = value
        End Set
    End Property
    Private dbUsernameValue As String
    Public Property DBUsername As String
        Get
            Return dbUsernameValue
        End Get
        Set(value As String)
            dbUsernameValue = value
            TextBoxDBUsername.Text = value
        End Set
    End Property

    Private dbPortValue As Integer
    Public Property DBPort As Integer
        Get
            Return dbPortValue
        End Get
        Set(value As Integer)
            dbPortValue = value
            ' A port of 0 is shown as "0", which parses back to 0.
            TextBoxDBPort.Text = CStr(value)
        End Set
    End Property
    Private dbAddrValue As String
    Public Property DBAddr As String
        Get
            Return dbAddrValue
        End Get
        Set(value As String)
            dbAddrValue = value
            TextBoxDBAddr.Text = value
        End Set
    End Property


    Private Sub UserControlComm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        'non-change parameters
        Me.TextBoxDBAddr.Text = My.Settings.appDbAddr
        ' Each assignment fires its TextChanged handler, which fills the backing fields; loading
        ' does not raise valueChanged.
        Me.TextBoxDBPass.Text = My.Settings.appDbPass
        Me.TextBoxDBPort.Text = CStr(My.Settings.appDbPort)
        Me.TextBoxDBUsername.Text = My.Settings.appDbUsername

        'change parameters
        Me.SetModiState(False)

    End Sub

    Private Sub UserControlComm_valueChanged(sender As Object, e As dbCfg) Handles Me.valueChanged

    End Sub
End Class

''' <summary>
''' Carries the four database values out through valueChanged.
''' </summary>
Public Class dbCfg
    Property DBAddr As String
    Property DBUsername As String
    Property DBPort As Integer

    Property DBPass As String
End Class
