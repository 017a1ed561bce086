' Lets the user pick an alarm type and an alert sound from two combo boxes filled with enum names,
' and plays the chosen sound. Load fills both lists, SetAlertType and SetAlertSound select an
' entry by enum name, and user picks are parsed back into enum values and raised as
' AlertTypeSelected or AlertSoundSelected. Errors in the play and load handlers are logged, not
' shown.
Option Explicit On
Option Infer Off

Public Class UserControlSoundPlayer

    Private Sub ButtonPlay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonPlay.Click
        Try
            Dim audioPath As String = CType(ComboBoxAlertSound.SelectedItem, String)
            With My.Computer
                ' The selected name N maps to CurrentDirectory\Resources\N.wav, based on the
                ' working directory; with no selection the name concatenates as empty, giving
                ' Resources\.wav.
                audioPath = My.Computer.FileSystem.CurrentDirectory + "\Resources\" + audioPath + ".wav"
                If .FileSystem.FileExists(audioPath) Then
                    .Audio.Play(audioPath, AudioPlayMode.Background)
                Else
                    MsgBox("No file found" & audioPath, MsgBoxStyle.Information)
                End If
            End With

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ButtonPlay_Click")
        End Try

    End Sub

    Private Sub UserControlSoundPlayer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The items are the enum names as strings, which is why the setters and commit
            ' handlers convert through names.
            ComboBoxAlertType.DataSource = [Enum].GetNames(GetType(EnumGBAlarm))
            ComboBoxAlertSound.DataSource = [Enum].GetNames(GetType(EnumALertSoundType))

        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "UserControlSoundPlayer_Load")
        End Try
    End Sub

    ''' <summary>
    ''' This works only after Load has filled the list; SelectionChangeCommitted fires only on user
    ''' changes, so this selection raises no event.
    ''' </summary>
    Public Sub SetAlertType(ByVal at As EnumGBAlarm)
        ComboBoxAlertType.SelectedItem = [Enum].GetName(GetType(EnumGBAlarm), at)
    End Sub

    Public Sub SetAlertSound(ByVal ass As EnumALertSoundType)
        ComboBoxAlertSound.SelectedItem = [Enum].GetName(GetType(EnumALertSoundType), ass)
    End Sub

    Public Delegate Sub AlertTypeSelectedEventHandler(ByVal sender As Object, ByVal at As EnumGBAlarm)
    Public Event AlertTypeSelected As AlertTypeSelectedEventHandler

    Public Delegate Sub AlertSoundSelectedEventHandler(ByVal sender As Object, ByVal ass As EnumALertSoundType)
    Public Event AlertSoundSelected As AlertSoundSelectedEventHandler

    Private Sub ComboBoxAlertType_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxAlertType.SelectionChangeCommitted
        RaiseEvent AlertTypeSelected(sender, [Enum].Parse(GetType(EnumGBAlarm), CType(ComboBoxAlertType.SelectedItem, String)))
    End Sub

    Private Sub ComboBoxAlertSound_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxAlertSound.SelectionChangeCommitted
        RaiseEvent AlertSoundSelected(sender, [Enum].Parse(GetType(EnumALertSoundType), CType(ComboBoxAlertSound.SelectedItem, String)))
    End Sub

End Class
