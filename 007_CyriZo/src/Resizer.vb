''' <summary>
''' Keeps every control of a form in proportion when the form is resized: FindAllControls records each control's bounds
''' as fractions of its parent's client area and its font size against the form's, ResizeAllControls applies them to the
''' current size. Docked controls are left to their dock.
''' </summary>
Public Class Resizer

    Private Structure ControlInfo
        Public Left, Top, Width, Height As Double
        Public FontSize As Single
    End Structure

    Private ReadOnly _controls As New Dictionary(Of Control, ControlInfo)
    Private _formSize As Size

    Public Sub FindAllControls(ByVal container As Control)
        If TypeOf container Is Form Then _formSize = container.ClientSize
        For Each c As Control In container.Controls
            Dim p As Size = container.ClientSize
            If p.Width > 0 AndAlso p.Height > 0 Then
                _controls(c) = New ControlInfo With {.Left = c.Left / p.Width, .Top = c.Top / p.Height,
                                                     .Width = c.Width / p.Width, .Height = c.Height / p.Height,
                                                     .FontSize = c.Font.Size}
            End If
            FindAllControls(c)
        Next
    End Sub

    Public Sub ResizeAllControls(ByVal container As Control)
        If _controls.Count = 0 OrElse _formSize.Width = 0 OrElse _formSize.Height = 0 Then Exit Sub
        If container.ClientSize.Width = 0 OrElse container.ClientSize.Height = 0 Then Exit Sub
        Dim ratio As Double = Math.Min(container.ClientSize.Width / _formSize.Width, container.ClientSize.Height / _formSize.Height)
        For Each kv In _controls
            Dim c As Control = kv.Key
            If c.IsDisposed OrElse c.Parent Is Nothing Then Continue For
            Dim p As Size = c.Parent.ClientSize
            If c.Dock = DockStyle.None Then
                c.SetBounds(CInt(kv.Value.Left * p.Width), CInt(kv.Value.Top * p.Height),
                            CInt(kv.Value.Width * p.Width), CInt(kv.Value.Height * p.Height))
            End If
            c.Font = New Font(c.Font.FontFamily, CSng(Math.Max(1, kv.Value.FontSize * ratio)), c.Font.Style)
        Next
    End Sub

End Class
