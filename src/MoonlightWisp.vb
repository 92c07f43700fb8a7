' Moves a wisp around an ellipse centred on Center. Update advances Phase by Speed times delta,
' and Position turns that phase into a point on the ellipse.
Imports System.Drawing

Public Class MoonlightWisp
    Public Property Center As PointF
    Public Property RadiusX As Single
    Public Property RadiusY As Single
    Public Property Speed As Single
    Public Property Phase As Single

    Public ReadOnly Property Position As PointF
        Get
            ' With Phase 0 the point is Center shifted right by RadiusX; with π/2 it is shifted
            ' down by RadiusY.
            Return New PointF(Center.X + CSng(Math.Cos(Phase) * RadiusX),
                              Center.Y + CSng(Math.Sin(Phase) * RadiusY))
        End Get
    End Property

    Public Sub Update(delta As Single)
        Phase += Speed * delta
        If Phase > Math.PI * 2 Then
            Phase -= CSng(Math.PI * 2)
        End If
    End Sub
End Class
