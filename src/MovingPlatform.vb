' Shuttles a platform's top-left corner between StartPoint and EndPoint. Update steps toward the
' current target and returns the offset it applied, so a caller can move other things by the same
' amount. Within one unit of the target, Update reverses Direction and returns zero without
' moving.
Imports System.Drawing

Public Class MovingPlatform
    Public Property Bounds As RectangleF
    Public Property StartPoint As PointF
    Public Property EndPoint As PointF
    Public Property Speed As Single = 80F
    Public Property Direction As Integer = 1

    Public Function Update(delta As Single) As PointF
        ' Only a Direction of exactly 1 targets EndPoint, and any other value targets StartPoint.
        ' Multiplying by -1 toggles between the two.
        Dim target = If(Direction = 1, EndPoint, StartPoint)
        Dim diff = New PointF(target.X - Bounds.X, target.Y - Bounds.Y)
        Dim distance = Math.Sqrt(diff.X * diff.X + diff.Y * diff.Y)
        If distance < 1 Then
            Direction *= -1
            Return PointF.Empty
        End If

        Dim normX = diff.X / CSng(distance)
        Dim normY = diff.Y / CSng(distance)
        ' A step never passes the target, so the platform arrives there whatever the frame time.
        Dim stepLength = Math.Min(Speed * delta, CSng(distance))
        Dim deltaX = normX * stepLength
        Dim deltaY = normY * stepLength
        Bounds = New RectangleF(Bounds.X + deltaX, Bounds.Y + deltaY, Bounds.Width, Bounds.Height)
        Return New PointF(deltaX, deltaY)
    End Function
End Class
