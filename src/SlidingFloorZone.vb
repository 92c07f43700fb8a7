Imports System.Drawing

''' <summary>
''' Data only; this class never applies SlideStrength itself.
''' </summary>
Public Class SlidingFloorZone
    Public Property Bounds As RectangleF
    Public Property SlideStrength As Single = 0.92F
End Class
