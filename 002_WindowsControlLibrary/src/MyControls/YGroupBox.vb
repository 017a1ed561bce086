' A group box that paints its client area with a vertical gradient whose two end colours are both
' BackColor, so the fill is one solid colour. It then draws only its text in black at (10, 1),
' skipping the base OnPaint. The text lives in a private field instead of the base Text.
Namespace MyControls
    Public Class YGroupBox
        Inherits System.Windows.Forms.GroupBox
        Dim fillRec As Rectangle
        Dim LG As Drawing2D.LinearGradientBrush
        Private textValue As String = ""
        Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaintBackground(pevent)
            fillRec = Me.ClientRectangle
            LG = New Drawing2D.LinearGradientBrush(fillRec, BackColor, BackColor, Drawing2D.LinearGradientMode.Vertical)
            pevent.Graphics.FillRectangle(LG, fillRec)
        End Sub
        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            ' MyBase.OnPaint is not called, so whatever the base GroupBox would draw is replaced
            ' by this single string.
            e.Graphics.DrawString(Me.Text, Me.Font, Brushes.Black, 10, 1)
        End Sub
        Public Overrides Property Text As String
            Get
                Return textValue
            End Get
            Set(ByVal value As String)
                textValue = value
            End Set
        End Property

    End Class


End Namespace
