' A panel whose background is transparent from construction onward.
Namespace MyControls

    Public Class YPanel
        Inherits System.Windows.Forms.Panel
        Public Sub New()
            MyBase.New()
            Me.BackColor = Color.Transparent
        End Sub

    End Class

End Namespace
