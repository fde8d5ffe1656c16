''' <summary>
''' Covers one monitor in black, borderless and topmost, without taking focus when shown. It ends
''' the whole application when SaverInput reports a large enough mouse move, or on any click or key
''' press while SaverInput is not suspended.
''' </summary>
Public Class BlankScreenForm
    Inherits Form

    Public Sub New(screen As Screen)
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        Bounds = screen.Bounds
        BackColor = Color.Black
        TopMost = True
        ShowInTaskbar = False
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If SaverInput.MovedFarEnough(PointToScreen(e.Location)) Then Application.Exit()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If Not SaverInput.Suspended Then Application.Exit()
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If Not SaverInput.Suspended Then Application.Exit()
    End Sub

End Class
