''' <summary>The rules in the classes beside Form1 that the jobs rest on.</summary>
Public Class RuleTests
    <Fact>
    Public Sub AWerewolfMovesOnAtEachPointWrapsRestartsAnIndexOutOfRangeAndKeepsInside()
        ' The wolf patrols from (0, 0) to (100, 0) at 10 px/s, so each Update(1) may move it 10
        ' px.
        Dim wolf As New WerewolfNPC With {.Bounds = New RectangleF(0, 0, 40, 40), .Speed = 10}
        wolf.PatrolPoints.AddRange({New PointF(0, 0), New PointF(100, 0)})
        Dim area As New Size(800, 600)
        ' Starting on point 0, this frame only advances the index to 1; X stays 0.
        wolf.Update(1, area)
        Assert.Equal(1, wolf.CurrentIndex)
        Assert.Equal(0F, wolf.Bounds.X)
        ' 5 px short of point 1, the 10 px step stops at 100 instead of passing it; the next call
        ' wraps the index to 0.
        wolf.Bounds = New RectangleF(95, 0, 40, 40)
        wolf.Update(1, area)
        Assert.Equal(100.0F, wolf.Bounds.X)
        wolf.Update(1, area)
        Assert.Equal(0, wolf.CurrentIndex)
        ' An out-of-range index restarts at 0, and the wolf heads back from 100 to 90.
        wolf.CurrentIndex = 5
        wolf.Update(1, area)
        Assert.Equal(0, wolf.CurrentIndex)
        Assert.Equal(90.0F, wolf.Bounds.X)
        wolf.PatrolPoints(0) = New PointF(300, 0)
        wolf.Speed = 100
        ' Heading for 300 at 100 px/s would reach 190, but the 150-wide area less the 40 px width
        ' holds X at 110.
        wolf.Update(1, New Size(150, 100))
        Assert.Equal(110.0F, wolf.Bounds.X)
    End Sub

    <Fact>
    Public Sub APlatformHeadsBackAtItsEndWithNoMoveOnThatFrame()
        ' From X 95 at 10 px/s, the platform stops at its end, 100, and returns the 5 px it moved;
        ' the next frame turns it round without moving.
        Dim platform As New MovingPlatform With {.Bounds = New RectangleF(95, 0, 50, 10), .StartPoint = New PointF(0, 0), .EndPoint = New PointF(100, 0), .Speed = 10}
        Assert.Equal(New PointF(5, 0), platform.Update(1))
        Assert.Equal(PointF.Empty, platform.Update(1))
        Assert.Equal(-1, platform.Direction)
        Assert.Equal(New PointF(-10, 0), platform.Update(1))
    End Sub

    <Fact>
    Public Sub AForestSpiritBouncesOffTheClientEdges()
        Dim spirit As New ForestSpiritNPC With {.Bounds = New RectangleF(1, 79, 20, 20), .Speed = 10}
        Dim direction = GetType(ForestSpiritNPC).GetField("direction", BindingFlags.Instance Or BindingFlags.NonPublic)
        direction.SetValue(spirit, New PointF(-0.6F, 0.8F))
        ' Moving by (-6, 8) takes it past the left edge (X -5) and the bottom edge (bottom 107),
        ' so both parts of the direction flip.
        spirit.Update(1, New Size(100, 100))
        Assert.Equal(New PointF(0.6F, -0.8F), direction.GetValue(spirit))
        ' Still outside but heading back in: the direction holds.
        spirit.Bounds = New RectangleF(-50, 40, 20, 20)
        spirit.Update(1, New Size(100, 100))
        Assert.Equal(New PointF(0.6F, -0.8F), direction.GetValue(spirit))
    End Sub
End Class
