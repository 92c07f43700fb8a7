' Walks a werewolf's top-left corner through PatrolPoints in order and loops back to the first
' point after the last. Each Update either steps toward the current point at Speed per second, or
' advances the index once the werewolf is within 1.5 units. No movement happens on the frame the
' index advances. After moving, Update clamps Bounds inside the client area, checking the left,
' top, right and bottom edges in that order.
Imports System.Drawing

Public Class WerewolfNPC
    Public Property Bounds As RectangleF
    Public Property PatrolPoints As New List(Of PointF)
    Public Property CurrentIndex As Integer = 0
    Public Property Speed As Single = 40F

    Public Sub Update(delta As Single, clientSize As Size)
        ' With an empty list the werewolf stands still, and the modulo below is never reached.
        If PatrolPoints.Count = 0 Then Return
        ' Resets the index when it lies past the end, for example after points are removed from
        ' the list.
        If CurrentIndex >= PatrolPoints.Count Then CurrentIndex = 0
        Dim target = PatrolPoints(CurrentIndex)
        Dim dx = target.X - Bounds.X
        Dim dy = target.Y - Bounds.Y
        Dim dist = Math.Sqrt(dx * dx + dy * dy)
        If dist < 1.5 Then
            ' With three points, index 2 wraps to 0.
            CurrentIndex = (CurrentIndex + 1) Mod PatrolPoints.Count
            Return
        End If
        Dim nx = dx / CSng(dist)
        Dim ny = dy / CSng(dist)
        ' A step never passes the point, so the wolf arrives there whatever the frame time.
        Dim stepLength = Math.Min(Speed * delta, CSng(dist))
        Dim newX = Bounds.X + nx * stepLength
        Dim newY = Bounds.Y + ny * stepLength
        Bounds = New RectangleF(newX, newY, Bounds.Width, Bounds.Height)
        ' The clamp sets position directly and leaves the heading alone; the next frame recomputes
        ' the heading from the target.
        If Bounds.X < 0 Then Bounds = New RectangleF(0, Bounds.Y, Bounds.Width, Bounds.Height)
        If Bounds.Y < 0 Then Bounds = New RectangleF(Bounds.X, 0, Bounds.Width, Bounds.Height)
        If Bounds.Right > clientSize.Width Then Bounds = New RectangleF(clientSize.Width - Bounds.Width, Bounds.Y, Bounds.Width, Bounds.Height)
        If Bounds.Bottom > clientSize.Height Then Bounds = New RectangleF(Bounds.X, clientSize.Height - Bounds.Height, Bounds.Width, Bounds.Height)
    End Sub
End Class
