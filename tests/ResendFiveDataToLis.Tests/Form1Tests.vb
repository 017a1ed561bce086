''' <summary>
''' Opens the form on an STA thread and checks that the status box lists four states in order. It
''' also checks that the line-ID box is enabled for every state except Factory_StartDeparture, and
''' that ABC123 is refused with a format error before any database connection is logged.
''' </summary>
Public Class Form1Tests

    <Fact>
    Public Sub LoadsTheStatesAndRefusesABadNumberBeforeTheDatabase()
        FormDriver.RunOnSta(
            Sub()
                Using d As New FormDriver
                    Dim states = d.Control(Of ComboBox)("ComboBoxStatus").Items.Cast(Of String).ToList
                    Assert.Equal({"Factory_StartDeparture", "Transit_StartInTransit", "Port_TransitReceiptConfirmation", "Transit_ReceiptConfirmation"}, states)

                    Dim lineBox = d.Control(Of TextBox)("TextBoxLineID")
                    For Each s As String In states
                        d.Control(Of ComboBox)("ComboBoxStatus").SelectedItem = s
                        Application.DoEvents()
                        Assert.Equal(s <> "Factory_StartDeparture", lineBox.Enabled)
                    Next

                    d.Resend("ABC123", "Factory_StartDeparture", "")
                    Assert.Contains("装箱单号格式不正确", d.LogText)
                    ' The connection message never appears, which shows the number is checked
                    ' before any database work starts.
                    Assert.DoesNotContain("连接数据库", d.LogText)
                End Using
            End Sub)
    End Sub

End Class
