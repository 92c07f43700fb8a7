Imports System.Drawing

Public Class StickyMudZone
    Public Property Bounds As RectangleF
    ''' <summary>
    ''' Multiplied into a speed, the default 0.35 turns 100 into 35.
    ''' </summary>
    Public Property SlowMultiplier As Single = 0.35F
End Class
