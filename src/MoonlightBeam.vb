' Stores a beam's area, on flag, on and off durations (2 and 2.5 by default) and next toggle time.
Imports System.Drawing

Public Class MoonlightBeam
    Public Property Bounds As RectangleF
    Public Property Active As Boolean
    Public Property OnDuration As Double = 2
    Public Property OffDuration As Double = 2.5
    Public Property NextToggle As DateTime
End Class
