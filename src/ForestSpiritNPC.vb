' Moves a spirit in a random straight line at Speed pixels per second, choosing a fresh direction
' every one to four seconds. Update first checks whether the current heading has expired, then
' advances Bounds by direction times Speed times delta. When the sprite crosses a client edge,
' Update reverses the component that points outward. The constructor picks a heading at once, so
' the first Update already moves. With Speed 30 and delta 0.5, the step is 15 pixels.
Imports System.Drawing

Public Class ForestSpiritNPC
    Public Property Bounds As RectangleF
    Public Property Speed As Single = 30F

    ''' <summary>
    ''' Unit length, except in the rare case where both random components are zero.
    ''' </summary>
    Private direction As PointF
    Private changeDirTime As DateTime = DateTime.Now

    Public Sub New()
        PickNewDirection()
    End Sub

    Public Sub Update(delta As Single, clientSize As Size)
        If DateTime.Now >= changeDirTime Then
            PickNewDirection()
        End If
        Dim newX = Bounds.X + direction.X * Speed * delta
        Dim newY = Bounds.Y + direction.Y * Speed * delta
        Bounds = New RectangleF(newX, newY, Bounds.Width, Bounds.Height)

        ' Bounces by flipping a component that points outward. Position is not clamped, so a sprite
        ' outside heads back in over the next frames.
        If (Bounds.X < 0 AndAlso direction.X < 0) OrElse (Bounds.Right > clientSize.Width AndAlso direction.X > 0) Then direction.X *= -1
        If (Bounds.Y < 0 AndAlso direction.Y < 0) OrElse (Bounds.Bottom > clientSize.Height AndAlso direction.Y > 0) Then direction.Y *= -1
    End Sub

    Private Sub PickNewDirection()
        ' Each component is drawn from -1 to 1 before scaling to length 1.
        Dim x = CSng(Form1.rand.NextDouble() * 2 - 1)
        Dim y = CSng(Form1.rand.NextDouble() * 2 - 1)
        Dim mag = Math.Sqrt(x * x + y * y)
        ' Guards against dividing by zero when both draws are exactly zero.
        If mag > 0 Then
            x /= CSng(mag)
            y /= CSng(mag)
        End If
        direction = New PointF(x, y)
        ' NextDouble gives 0 to 1, so the next change comes 1 to 4 seconds from now.
        changeDirTime = DateTime.Now.AddSeconds(Form1.rand.NextDouble() * 3 + 1)
    End Sub
End Class
