' Mutable particle record: position, velocity, remaining life and size, kept as fields.
Imports System.Drawing

Public Class MagnetParticle
    Public Position As PointF
    Public Velocity As PointF
    Public Life As Single
    Public Size As Single
End Class
