' A table layout panel that paints its client area with a vertical gradient from color1 to color2,
' on top of the base background.
Namespace MyControls
    Public Class YTableLayoutPanel
        Inherits System.Windows.Forms.TableLayoutPanel
        Dim color1, color2 As Color
        Dim fillRec As Rectangle
        Dim LG As Drawing2D.LinearGradientBrush
        Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaintBackground(e)
            ' Makes every later resize repaint the whole surface, so the gradient is stretched to
            ' the new height.
            Me.ResizeRedraw = True
            fillRec = Me.ClientRectangle
            LG = New Drawing2D.LinearGradientBrush(fillRec, color1, color2, Drawing2D.LinearGradientMode.Vertical)
            e.Graphics.FillRectangle(LG, fillRec)
        End Sub
    End Class
End Namespace
