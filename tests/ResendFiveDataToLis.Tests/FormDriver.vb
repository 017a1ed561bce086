Imports System.Threading

''' <summary>
''' Runs Form1 on a thread of its own, as the program does, and reaches its controls by name.
''' </summary>
Public Class FormDriver
    Implements IDisposable

    ''' <summary>
    ''' Created and shown in the constructor, closed and disposed in Dispose; every control lookup
    ''' goes through it.
    ''' </summary>
    Public ReadOnly Form As ResendFiveDataToLis.Form1

    Public Sub New()
        Form = New ResendFiveDataToLis.Form1
        Form.Show()
        ' DoEvents pumps the messages queued by Show so the form is settled before a test reads
        ' its controls.
        Application.DoEvents()
    End Sub

    Public Function Control(Of T As Control)(ByVal name As String) As T
        ' The string indexer searches only the form's direct children; for an unknown name the
        ' cast of Nothing returns Nothing.
        Return CType(Form.Controls(name), T)
    End Function

    Public ReadOnly Property LogText As String
        Get
            Return Control(Of RichTextBox)("RichTextBox1").Text
        End Get
    End Property

    Public Sub Resend(ByVal docNum As String, ByVal state As String, ByVal lineId As String)
        Control(Of TextBox)("TextBoxDocNum").Text = docNum
        Control(Of ComboBox)("ComboBoxStatus").SelectedItem = state
        Control(Of TextBox)("TextBoxLineID").Text = lineId
        ' PerformClick runs the Click handler at once and DoEvents drains what it posted; replies
        ' that come later are awaited with WaitForLog.
        Control(Of Button)("ButtonResend").PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Pumps messages and checks the log every 20 ms until the text appears or the seconds run out,
    ''' returning False on timeout instead of throwing.
    ''' </summary>
    Public Function WaitForLog(ByVal text As String, ByVal seconds As Integer) As Boolean
        Dim limit As Date = Now.AddSeconds(seconds)
        While Now < limit
            Application.DoEvents()
            If LogText.Contains(text) Then Return True
            Thread.Sleep(20)
        End While
        Return False
    End Function

    Public Shared Sub RunOnSta(ByVal body As Action)
        Dim failure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    body()
                                Catch ex As Exception
                                    ' Failed asserts are exceptions too, so they are captured here
                                    ' and rethrown on the calling thread after Join.
                                    failure = ex
                                End Try
                            End Sub)
        ' Windows Forms needs a single-threaded apartment, so the body runs on this new STA thread
        ' and Join blocks until it ends.
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        t.Join()
        ' Wrapped so the original exception, with its stack, is kept as InnerException.
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
        Form.Dispose()
    End Sub
End Class
