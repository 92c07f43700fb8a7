''' <summary>One test a job of the game, through Form1 as the program shows it.</summary>
Public Class JobTests
    <Fact>
    Public Sub StartPlacesTheFirstSetShowsInstructionsAndTheGameTimerTicks()
        ' Runs live, so the game timer keeps ticking. The Instructions box was already shown and
        ' closed while the harness was built.
        GameHarness.Run(
            Sub(h)
                Assert.True(h.InstructionsSeen)
                For Each placed In {("moonFragments", 6), ("shadowTraps", 3), ("werewolves", 1), ("speedBoosts", 1),
                                    ("movingPlatforms", 1), ("windZones", 1), ("fogZones", 1), ("moonlightBeams", 1),
                                    ("forestSpirits", 2), ("moonlightWisps", 3), ("golemGuardians", 1)}
                    Assert.Equal(placed.Item2, h.Count(placed.Item1))
                Next
                ' The time the Instructions box stood is not played on the first tick.
                Assert.True(h.Field(Of DateTime)("lastTick") >= h.InstructionsClosedAt)
                ' Pumping 300 ms lets the live timer tick; frameCount above zero shows the ticks
                ' reached the game loop.
                h.Pump(300)
                Assert.True(h.Field(Of Integer)("frameCount") > 0)
            End Sub, live:=True)
    End Sub

    <Fact>
    Public Sub HeldKeysMoveThePlayerTheEdgeHoldsItAndAGolemPushesItOut()
        GameHarness.Run(
            Sub(h)
                ' Beams and golems go first, so only the keys move the player.
                h.Clear("moonlightBeams", "golemGuardians")
                Dim start = h.Player
                h.Press(Keys.Right)
                h.Press(Keys.S)
                h.Invoke("UpdatePlayer", 0.1F)
                ' Right and down together cover 20 px in 0.1 s, split evenly between the axes: 20
                ' / sqrt(2), about 14.142 px each, checked to 3 places.
                Assert.Equal(start.X + 20 / Math.Sqrt(2), h.Player.X, 3)
                Assert.Equal(start.Y + 20 / Math.Sqrt(2), h.Player.Y, 3)
                ' The right edge is one pixel short of the client width. The 20 px step would
                ' overshoot by 19, and the edge clamps it so Right equals the width.
                h.Player = New RectangleF(h.Form.ClientSize.Width - 33, 100, 32, 32)
                h.Invoke("UpdatePlayer", 0.1F)
                Assert.Equal(CSng(h.Form.ClientSize.Width), h.Player.Right)
                Dim golem As New GolemGuardian With {.Bounds = New RectangleF(start.X + 10, start.Y - 8, 48, 48)}
                h.Place("golemGuardians", golem)
                h.Player = start
                ' With zero time, the held keys add nothing, and any move comes from the golem's
                ' push.
                h.Invoke("UpdatePlayer", 0F)
                Assert.False(h.Player.IntersectsWith(golem.Bounds))
            End Sub)
    End Sub

    <Fact>
    Public Sub TouchingAFragmentCollectsItAndTheFiftiethShowsTheMilestone()
        GameHarness.Run(
            Sub(h)
                ' With traps, wolves and fragments cleared, the one fragment placed on the
                ' player's own rectangle is the only thing touched.
                h.Clear("shadowTraps", "werewolves", "moonFragments")
                h.SetField("totalFragmentsCollected", 49)
                h.Place("moonFragments", h.Player)
                h.Invoke("CheckCollisions")
                Assert.Equal(1, h.Field(Of Integer)("score"))
                Assert.Equal(50, h.Field(Of Integer)("totalFragmentsCollected"))
                Assert.True(h.Field(Of Boolean)("achievement50FragmentsUnlocked"))
            End Sub)
    End Sub

    <Fact>
    Public Sub ReachingTheTargetCompletesTheLevelAndSpaceResumes()
        GameHarness.Run(
            Sub(h)
                h.Clear("shadowTraps", "werewolves", "moonFragments")
                ' Score 9 plus one fragment reaches the level-1 target, so the level advances.
                h.SetField("score", 9)
                h.Place("moonFragments", h.Player)
                h.Invoke("CheckCollisions")
                ' At level 2 the score is back to 0, the target is 15, and the new set is placed
                ' as checked below.
                Assert.Equal(2, h.Field(Of Integer)("level"))
                Assert.Equal(0, h.Field(Of Integer)("score"))
                Assert.Equal(15, h.Field(Of Integer)("targetScore"))
                For Each placed In {("shadowTraps", 4), ("werewolves", 1), ("timeFreezes", 1), ("magnetPickups", 1),
                                    ("ghostPickups", 1), ("stickyMudZones", 1)}
                    Assert.Equal(placed.Item2, h.Count(placed.Item1))
                Next
                ' Painting the level's dialogue pauses the game; Space then dismisses it and
                ' resumes.
                h.Paint()
                Assert.True(h.Field(Of Boolean)("paused"))
                h.Press(Keys.Space)
                Assert.False(h.Field(Of Boolean)("showDialogue"))
                Assert.False(h.Field(Of Boolean)("paused"))
            End Sub)
    End Sub

    <Fact>
    Public Sub TrapsFollowTheLevelAndADrainTakesOncePerContact()
        GameHarness.Run(
            Sub(h)
                ' The behaviour of a newly spawned trap at levels 2, 3, 5 and 7.
                For Each expected In {(2, Form1.TrapBehavior.SlowOnly), (3, Form1.TrapBehavior.SlowAndDrain),
                                      (5, Form1.TrapBehavior.Pulsing), (7, Form1.TrapBehavior.Teleporting)}
                    h.Clear("shadowTraps")
                    h.SetField("level", expected.Item1)
                    h.Invoke("SpawnTraps", 1)
                    Assert.Equal(expected.Item2, h.Field(Of List(Of Form1.ShadowTrap))("shadowTraps")(0).Behavior)
                Next
                h.Clear("shadowTraps", "werewolves", "moonFragments")
                Dim start = h.Player
                ' A draining trap laid exactly on the player, starting from score 5.
                h.Place("shadowTraps", New Form1.ShadowTrap With {.Bounds = start, .Behavior = Form1.TrapBehavior.SlowAndDrain})
                h.SetField("score", 5)
                h.Invoke("CheckCollisions")
                ' Two checks during the same contact take only one point: 5 to 4.
                h.Invoke("CheckCollisions")
                Assert.Equal(4, h.Field(Of Integer)("score"))
                Assert.True(h.Field(Of DateTime)("slowUntil") > DateTime.Now)
                ' Moving to the corner ends the contact. Going back starts a new one, which drains
                ' again: 4 to 3.
                h.Player = New RectangleF(0, 0, 32, 32)
                h.Invoke("CheckCollisions")
                h.Player = start
                h.Invoke("CheckCollisions")
                Assert.Equal(3, h.Field(Of Integer)("score"))
            End Sub)
    End Sub

    <Fact>
    Public Sub AWerewolfTakesOnePointPerContactPushesThePlayerOffAndFreezeStopsIt()
        GameHarness.Run(
            Sub(h)
                h.Clear("shadowTraps", "werewolves", "moonFragments")
                Dim start = h.Player
                ' A 40 px wolf overlapping the 32 px player by 12 by 8 px.
                Dim wolf As New WerewolfNPC With {.Bounds = New RectangleF(start.X + 20, start.Y + 24, 40, 40)}
                ' A patrol point gives the wolf somewhere to go, so its staying still below shows
                ' the freeze rather than a lack of target.
                wolf.PatrolPoints.Add(New PointF(0, 0))
                h.Place("werewolves", wolf)
                h.SetField("score", 3)
                h.Invoke("CheckCollisions")
                Assert.Equal(2, h.Field(Of Integer)("score"))
                ' The contact took one point, 3 to 2, and pushed the player clear.
                Assert.False(h.Player.IntersectsWith(wolf.Bounds))
                h.Player = start
                ' Set straight back onto the wolf, the player loses no second point.
                h.Invoke("CheckCollisions")
                Assert.Equal(2, h.Field(Of Integer)("score"))
                h.SetField("freezeUntil", DateTime.Now.AddSeconds(3))
                ' Half a second of update with the freeze active leaves the wolf where it was
                ' placed.
                h.Invoke("UpdateWerewolves", 0.5F)
                Assert.Equal(New RectangleF(start.X + 20, start.Y + 24, 40, 40), wolf.Bounds)
            End Sub)
    End Sub

    <Fact>
    Public Sub PowerUpsStartTheirEffectsTheMagnetPullsAndGhostWalksOverTraps()
        GameHarness.Run(
            Sub(h)
                ' Speed boosts are cleared too, since level 1 places one.
                h.Clear("shadowTraps", "werewolves", "moonFragments", "speedBoosts")
                ' One pickup of each kind lies on the player's rectangle, and all are collected by
                ' a single check.
                For Each pickup In {"speedBoosts", "timeFreezes", "magnetPickups", "ghostPickups"}
                    h.Place(pickup, h.Player)
                Next
                h.Invoke("CheckCollisions")
                For Each effect In {"boostUntil", "freezeUntil", "magnetUntil", "ghostUntil"}
                    Assert.True(h.Field(Of DateTime)(effect) > DateTime.Now, effect)
                Next
                ' A fragment 50 px to the right moves toward the player under the magnet.
                h.Place("moonFragments", New RectangleF(h.Player.X + 50, h.Player.Y, 18, 18))
                h.Invoke("ApplyMagnetAura", 0.1F)
                Assert.True(h.Field(Of List(Of RectangleF))("moonFragments")(0).X < h.Player.X + 50)
                h.Place("shadowTraps", New Form1.ShadowTrap With {.Bounds = h.Player})
                h.Invoke("CheckCollisions")
                ' Ghost is active, so touching the trap leaves slowUntil unset.
                Assert.Equal(DateTime.MinValue, h.Field(Of DateTime)("slowUntil"))
            End Sub)
    End Sub

    <Fact>
    Public Sub TheForestPushesSlowsDrawsFragmentsAndFogsTheScreen()
        GameHarness.Run(
            Sub(h)
                h.Clear("windZones", "moonlightBeams", "moonFragments", "moonlightWisps", "golemGuardians", "fogZones")
                Dim start = h.Player
                ' Wind of strength 50 over 0.1 s pushes the player 50 x 0.1 = 5 px to the right.
                h.Place("windZones", New WindZone With {.Bounds = RectangleF.Inflate(start, 10, 10), .Strength = 50})
                h.Invoke("ApplyWindZones", 0.1F)
                Assert.Equal(start.X + 5, h.Player.X, 3)
                ' A beam that is on and never toggles off, covering the player.
                h.Place("moonlightBeams", New MoonlightBeam With {.Bounds = RectangleF.Inflate(start, 40, 40), .Active = True, .NextToggle = DateTime.MaxValue})
                h.Press(Keys.Right)
                h.Invoke("UpdatePlayer", 0.1F)
                ' Under the beam, a right step in 0.1 s covers 11 px, where the unhindered step
                ' above covered 20.
                Assert.Equal(start.X + 5 + 11, h.Player.X, 3)
                h.Place("moonFragments", New RectangleF(100, 100, 18, 18))
                ' A wisp 40 px right of the fragment's centre (109, 109) draws the fragment
                ' rightward.
                h.Place("moonlightWisps", New MoonlightWisp With {.Center = New PointF(149, 109)})
                h.Invoke("UpdateMoonlightWisps", 0.1F)
                Assert.True(h.Field(Of List(Of RectangleF))("moonFragments")(0).X > 100)
                h.Place("fogZones", New FogZone With {.Bounds = RectangleF.Inflate(h.Player, 10, 10), .Intensity = 0.9F})
                For i = 1 To 10
                    h.Invoke("UpdateFogZones", 0.1F)
                Next
                ' A pixel near the bottom-left corner sits more than 20 red units above the
                ' background, so the fog tints the drawn screen.
                Dim corner = h.Paint().GetPixel(2, h.Form.ClientSize.Height - 2)
                Assert.True(corner.R > h.Field(Of Color)("backgroundColor").R + 20)
            End Sub)
    End Sub

    <Fact>
    Public Sub SpacePausesAndResumesAndRRestartsAtLevelOne()
        GameHarness.Run(
            Sub(h)
                ' Pause first, then hold Right; the sleep lets time pass during the pause.
                h.Press(Keys.Space)
                h.Press(Keys.Right)
                Dim start = h.Player
                Threading.Thread.Sleep(50)
                Dim pausedTick = DateTime.Now
                ' A tick is called by hand, since the game timer is stopped; a paused tick leaves
                ' the player in place.
                h.Invoke("OnGameTick", h.Form, EventArgs.Empty)
                Assert.Equal(start, h.Player)
                ' The paused time is not played on the first tick after resuming.
                Assert.True(h.Field(Of DateTime)("lastTick") >= pausedTick)
                h.Press(Keys.Space)
                Assert.False(h.Field(Of Boolean)("paused"))
                h.SetField("level", 4)
                h.SetField("score", 3)
                h.Press(Keys.R)
                Assert.Equal(1, h.Field(Of Integer)("level"))
                Assert.Equal(0, h.Field(Of Integer)("score"))
                Assert.Equal(6, h.Count("moonFragments"))
            End Sub)
    End Sub
End Class
