' Models rotating wind. Update turns Angle by RotationSpeed times delta, and Direction gives the
' unit vector for the current angle. Strength is stored here but not used.
Imports System.Drawing

Public Class WindZone
    Public Property Bounds As RectangleF
    Public Property Angle As Single
    Public Property RotationSpeed As Single
    Public Property Strength As Single

    Public ReadOnly Property Direction As PointF
        Get
            Return New PointF(CSng(Math.Cos(Angle)), CSng(Math.Sin(Angle)))
        End Get
    End Property

    Public Sub Update(delta As Single)
        ' Angle is never wrapped. Cos and sin repeat every 2π, so Direction comes out the same
        ' either way.
        Angle += RotationSpeed * delta
    End Sub
End Class
