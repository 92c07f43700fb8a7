' Spins a guardian in place by adding RotationSpeed times delta to Angle, then pulling it back by
' one turn once it passes 2π.
Imports System.Drawing

Public Class GolemGuardian
    Public Property Bounds As RectangleF
    Public Property Angle As Single
    Public Property RotationSpeed As Single

    Public Sub Update(delta As Single)
        Angle += RotationSpeed * delta
        If Angle > Math.PI * 2 Then Angle -= CSng(Math.PI * 2)
    End Sub
End Class
