''' <summary>
''' Resets the form's customer and entry labels, indicator colour and photo, and draws a solid
''' border around the client area whenever the form repaints.
''' </summary>
Public Class frmAccessi1


    Private Sub PulisciForm()

        LblCliente.Text = Nothing
        LblIngresso.Text = Nothing
        ' Green is the indicator's cleared state.
        ShpSemaforo.BackColor = Color.Green
        ImgFoto.Image = Nothing

    End Sub

    Private formRegion As Rectangle

    Private borderColor As Color = Color.White

    Private borderWidth As Integer = 1

    Private Sub frmAccessi1_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
        ' Read on every paint, so the border follows the current client size after a resize.
        formRegion = Me.ClientRectangle
        ControlPaint.DrawBorder(e.Graphics, formRegion, borderColor, borderWidth, ButtonBorderStyle.Solid, borderColor, borderWidth, ButtonBorderStyle.Solid, borderColor, borderWidth, ButtonBorderStyle.Solid, borderColor, borderWidth, ButtonBorderStyle.Solid)

    End Sub

End Class
