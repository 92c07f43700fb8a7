' Data holder for a fog rectangle, its intensity and a pulsate flag.
Imports System.Drawing

Public Class FogZone
    Public Property Bounds As RectangleF
    Public Property Intensity As Single
    Public Property Pulsate As Boolean
End Class
