''' <summary>
''' Holds the exit rules that forms share. The first mouse position seen becomes the baseline, and
''' only a move of more than 10 pixels on either axis counts. Suspended disables this, and
''' ResetMouse clears the baseline.
''' </summary>
Public Module SaverInput

    'Ignore small stray mouse movements; only exit on an obvious move.
    Private Const MoveThresholdPixels As Integer = 10
    Private startPoint As Point?
    Public Property Suspended As Boolean

    Public Function MovedFarEnough(screenPos As Point) As Boolean
        If Suspended Then Return False
        If Not startPoint.HasValue Then
            startPoint = screenPos
            Return False
        End If
        Return Math.Abs(screenPos.X - startPoint.Value.X) > MoveThresholdPixels OrElse
               Math.Abs(screenPos.Y - startPoint.Value.Y) > MoveThresholdPixels
    End Function

    Public Sub ResetMouse()
        startPoint = Nothing
    End Sub

End Module
