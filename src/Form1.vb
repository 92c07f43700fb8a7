''' <summary>
''' Runs a top-down game in a fixed 900×640 window: the player moves a circle to collect moon
''' fragments while traps, patrolling NPCs, platforms, wind, fog and light beams change movement and
''' score. Load spawns the first set of objects, shows the instructions and only then starts the
''' timers. Each game tick measures elapsed wall-clock time, runs the update methods in a fixed
''' order, resolves pickups and hazards in CheckCollisions, and invalidates so Paint redraws
''' everything from the same fields. Timed effects are DateTime deadlines shared by the update,
''' collision and paint code. Reaching the target score raises the level, adds more objects and
''' raises a dialog that pauses play until Space is pressed.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' One-way flag: it is set once 50 fragments have been collected in total and is only cleared
    ''' by ending the program, so the milestone banner stays on screen.
    ''' </summary>
    Private achievement50FragmentsUnlocked As Boolean = False
    Private achievementNoSlow5LevelsUnlocked As Boolean = False
    ''' <summary>
    ''' Read by OnGameTick to skip every update; it is set by Space, cleared by Space, ResumeGame
    ''' and RestartGame, and also forced on by Paint while the level-complete dialog is shown.
    ''' </summary>
    Private paused As Boolean = False
    Private showDialogue As Boolean = False
    ''' <summary>
    ''' Set whenever a moonlight beam or a trap slows the player; checked and cleared at level-up to
    ''' count consecutive unslowed levels.
    ''' </summary>
    Private slowedThisLevel As Boolean = False
    ''' <summary>
    ''' Edge flags for contact: they stay true while contact lasts, so a werewolf or draining trap
    ''' costs score once per contact rather than once per tick.
    ''' </summary>
    Private touchingWerewolf As Boolean = False
    Private touchingTraps As Boolean = False
    Private ambientTint As Color = Color.White
    Private backgroundColor As Color = Color.FromArgb(25, 25, 40)
    ''' <summary>
    ''' Timed-effect deadlines: an effect is active while DateTime.Now is earlier than its field, so
    ''' MinValue means inactive and picking up an effect again simply moves the deadline later.
    ''' </summary>
    Private boostUntil As DateTime = DateTime.MinValue
    Private freezeUntil As DateTime = DateTime.MinValue
    Private ghostUntil As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Movement keys currently held; KeyDown adds and KeyUp removes, and UpdatePlayer polls it
    ''' every tick instead of reacting to key events.
    ''' </summary>
    Private keysDown As New HashSet(Of Keys)()
    Private lastTick As DateTime = DateTime.Now
    Private magnetUntil As DateTime = DateTime.MinValue
    Private slowUntil As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Together with frameCount, this is read and reset once a second by OnFpsTick to produce the
    ''' FPS number in the HUD.
    ''' </summary>
    Private fpsAccum As Double = 0.0
    Private Const freezeDuration As Double = 3.0
    Private Const ghostDuration As Double = 4.0
    Private Const magnetDuration As Double = 5.0
    Private Const boostSize As Integer = 20
    Private Const fragmentSize As Integer = 18
    Private Const freezeSize As Integer = 22
    Private Const ghostBaseAlpha As Integer = 90
    Private Const ghostSize As Integer = 22
    Private Const magnetSize As Integer = 22
    Private Const maxMagnetParticles As Integer = 80
    Private Const trapSize As Integer = 28
    Private currentFps As Integer = 0
    ''' <summary>
    ''' Alpha of the full-screen fog overlay, from 0 to 200; UpdateFogZones eases it toward a target
    ''' and spirits fade as it rises.
    ''' </summary>
    Private fogAlpha As Integer = 0
    Private frameCount As Integer = 0
    Private level As Integer = 1
    Private levelsWithoutSlow As Integer = 0
    Private score As Integer = 0
    ''' <summary>
    ''' Score needed to finish the current level; it starts at 10 and grows by 5 per level.
    ''' </summary>
    Private targetScore As Integer = 10
    Private totalFragmentsCollected As Integer = 0
    Private currentTheme As LevelTheme = LevelTheme.BlueForest
    Private fogZones As New List(Of FogZone)()
    Private forestSpirits As New List(Of ForestSpiritNPC)()
    Private golemGuardians As New List(Of GolemGuardian)()
    Private magnetParticles As New List(Of MagnetParticle)()
    Private moonlightBeams As New List(Of MoonlightBeam)()
    Private moonlightWisps As New List(Of MoonlightWisp)()
    Private movingPlatforms As New List(Of MovingPlatform)()
    Private ghostPickups As New List(Of RectangleF)()
    Private magnetPickups As New List(Of RectangleF)()
    Private moonFragments As New List(Of RectangleF)()
    Private speedBoosts As New List(Of RectangleF)()
    Private timeFreezes As New List(Of RectangleF)()
    Private shadowTraps As New List(Of ShadowTrap)()
    Private slidingFloors As New List(Of SlidingFloorZone)()
    Private stickyMudZones As New List(Of StickyMudZone)()
    Private werewolves As New List(Of WerewolfNPC)()
    Private windZones As New List(Of WindZone)()
    ''' <summary>
    ''' Per-tick displacement in pixels, not a per-second speed; on sliding floors it carries over
    ''' between ticks to give momentum.
    ''' </summary>
    Private slideVelocity As PointF = PointF.Empty
    ''' <summary>
    ''' Input direction, normalized to length 1 when any key is held, so it only gives the direction
    ''' and the speed comes from spd.
    ''' </summary>
    Private velocity As PointF = New PointF(0, 0)
    Public rand As New Random()
    ''' <summary>
    ''' Player hitbox in client coordinates; movement, wind, platforms, golems and werewolves all
    ''' edit it directly, so the order of the updates in a tick decides the final position.
    ''' </summary>
    Private player As RectangleF
    Private Const boostMultiplier As Single = 1.8F
    Private Const ghostPulseSpeed As Single = 6.0F
    Private Const magnetRadius As Single = 70.0F
    Private Const magnetStrength As Single = 150.0F
    ''' <summary>
    ''' Speed factor while inside an active moonlight beam; it stacks by multiplication with the
    ''' trap slow and the boost in UpdatePlayer.
    ''' </summary>
    Private Const moonlightSlowMultiplier As Single = 0.55F
    Private Const wispAttractRadius As Single = 55.0F
    Private Const wispAttractStrength As Single = 35.0F
    Private fogPulseTime As Single = 0.0F
    Private moonlightShimmerTime As Single = 0.0F
    Private playerBlurAmount As Single = 0.0F
    Private playerSpeed As Single = 200.0F
    Private currentStageGimmick As StageGimmick = StageGimmick.None
    Private ReadOnly fpsTimer As Timer
    Private ReadOnly gameTimer As Timer
    Private uiFont As New Font("Segoe UI", 10.0F)
    Private bigFont As New Font("Segoe UI", 28.0F, FontStyle.Bold)
    Private smallFont As New Font("Segoe UI", 11.0F)
    Private titleFont As New Font("Segoe UI", 14.0F, FontStyle.Bold)
    Private speedboostFont As New Font("Segoe UI Emoji", 10.0F, FontStyle.Bold)
    Private timefreezeFont As New Font("Segoe UI Emoji", 11.0F, FontStyle.Bold)
    ''' <summary>
    ''' Single brush reused for the fog overlay; Paint changes its color each frame instead of
    ''' creating a new brush.
    ''' </summary>
    Private fogBrush As New SolidBrush(Color.FromArgb(fogAlpha, ambientTint))

    Public Sub New()
        ' Window setup
        Me.Text = "Night of the Kindly Wolf - A Forest Where Nothing Hunts You"
        ' Client size fixes the playfield, and all spawning and clamping read ClientSize, so
        ' changing it changes where objects appear.
        Me.ClientSize = New Size(900, 640)
        Me.DoubleBuffered = True
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Icon = My.Resources.WEREWOLF
        Me.KeyPreview = True
        ' Centers the 32×32 player: (900 − 32) / 2 = 434 across and (640 − 32) / 2 = 304 down.
        player = New RectangleF((ClientSize.Width - 32) / 2.0F, (ClientSize.Height - 32) / 2.0F, 32, 32)
        ' The 8 ms interval is only a request; movement is scaled by measured delta, so game speed
        ' does not depend on how often ticks actually arrive.
        gameTimer = New Timer With {.Interval = 8}
        AddHandler gameTimer.Tick, AddressOf OnGameTick
        fpsTimer = New Timer With {.Interval = 1000}
        AddHandler fpsTimer.Tick, AddressOf OnFpsTick
        AddHandler Me.KeyDown, AddressOf Form1_KeyDown
        AddHandler Me.KeyUp, AddressOf Form1_KeyUp
        AddHandler Me.Paint, AddressOf Form1_Paint
    End Sub
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SpawnFragments(6)
        SpawnTraps(3)
        CreateWerewolves(1)
        SpawnSpeedBoost(1)
        SpawnMovingPlatforms(1)
        SpawnWindZones(1)
        SpawnFogZones(1)
        SpawnMoonlightBeams(1)
        SpawnForestSpirits(2)
        SpawnMoonlightWisps(3)
        SpawnGolemGuardians(1)
        ' The form is shown before the modal instructions box so the box appears over the visible
        ' game window.
        Me.Show()
        Dim instructionsText As String = "Collect Moon Fragments to increase your score. Avoid Shadow Traps (they are not enemies)." & Environment.NewLine &
                                     "Werewolves in this game are neutral NPCs that patrol — they will not chase you." & Environment.NewLine &
                                     "Space to pause." & Environment.NewLine &
                                     "Have fun!"
        MessageBox.Show(instructionsText, "Instructions", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Resetting lastTick after the dialog closes keeps the time spent reading the instructions
        ' out of the first delta; otherwise the first tick would move everything by several
        ' seconds' worth.
        lastTick = DateTime.Now
        gameTimer.Start()
        fpsTimer.Start()
    End Sub
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Stopping the timers before calling the base class matters because the base call raises
        ' FormClosing, whose handler disposes the fonts that a later tick's paint would use.
        gameTimer?.Stop()
        gameTimer?.Dispose()
        fpsTimer?.Stop()
        fpsTimer?.Dispose()
        MyBase.OnFormClosing(e)
    End Sub
    Private Sub SpawnFragments(count As Integer)
        For i = 1 To count
            moonFragments.Add(RandomRect(fragmentSize, fragmentSize))
        Next
    End Sub
    Private Sub SpawnTraps(count As Integer)
        For i = 1 To count
            Dim behavior As TrapBehavior
            ' Trap type depends on the level when the trap spawns: levels 1–2 give SlowOnly, 3–4
            ' SlowAndDrain, 5–6 Pulsing, 7 and up Teleporting. Traps spawned earlier keep their
            ' type, so later levels contain a mix.
            Select Case level
                Case Is < 3
                    behavior = TrapBehavior.SlowOnly
                Case Is < 5
                    behavior = TrapBehavior.SlowAndDrain
                Case Is < 7
                    behavior = TrapBehavior.Pulsing
                Case Else
                    behavior = TrapBehavior.Teleporting
            End Select
            shadowTraps.Add(New ShadowTrap() With {.Bounds = RandomRect(trapSize, trapSize), .Behavior = behavior})
        Next
    End Sub
    Private Sub CreateWerewolves(count As Integer)
        For i = 1 To count
            Dim werewolf As New WerewolfNPC With {.Bounds = RandomRect(40, 40)}
            ' The patrol runs between the spawn corner and a second random point kept 50–100 px
            ' inside the window edges.
            werewolf.PatrolPoints.Add(New PointF(werewolf.Bounds.X, werewolf.Bounds.Y))
            werewolf.PatrolPoints.Add(New PointF(rand.Next(50, ClientSize.Width - 100), rand.Next(50, ClientSize.Height - 100)))
            werewolf.Speed = rand.Next(30, 80)
            werewolves.Add(werewolf)
        Next
    End Sub
    Private Function RandomRect(w As Integer, h As Integer) As RectangleF
        ' Places the rectangle with a 20 px margin on every side; Random.Next excludes its upper
        ' bound, so for an 18 px fragment in a 900 px window x falls in 20..861. Math.Max keeps
        ' the upper bound above 20 so a window too small for the object still yields a valid
        ' range.
        Dim x As Integer = rand.Next(20, Math.Max(21, ClientSize.Width - w - 20))
        Dim y As Integer = rand.Next(20, Math.Max(21, ClientSize.Height - h - 20))
        Return New RectangleF(x, y, w, h)
    End Function
    Private Sub OnFpsTick(sender As Object, e As EventArgs)
        ' Divides the frames counted since the last reset by the accumulated seconds, using at
        ' least 1 as the divisor so a small or zero total cannot give a huge or undefined value.
        currentFps = CInt(frameCount / Math.Max(1, fpsAccum))
        frameCount = 0
        fpsAccum = 0.0
    End Sub
    Private Sub OnGameTick(sender As Object, e As EventArgs)
        ' While paused the clock is still advanced, so the tick after resuming gets a small delta
        ' instead of the whole pause length; Invalidate keeps the pause and dialogue overlays
        ' redrawn.
        If paused Then
            lastTick = DateTime.Now
            Invalidate()
            Exit Sub
        End If
        Dim now = DateTime.Now
        ' Delta is real elapsed seconds since the previous tick; every Update method multiplies
        ' speeds by it.
        Dim delta = CSng((now - lastTick).TotalSeconds)
        lastTick = now
        frameCount += 1
        fpsAccum += (now - lastTick).TotalSeconds
        ' The player moves first, then wind, fog, magnet, NPCs, platforms and traps act on the new
        ' position, and CheckCollisions runs last so pickups and hazards are tested where the
        ' player actually ends up this tick.
        UpdatePlayer(delta)
        UpdateWindZones(delta)
        ApplyWindZones(delta)
        UpdateFogZones(delta)
        ApplyMagnetAura(delta)
        UpdateWerewolves(delta)
        UpdateMagnetParticles(delta)
        UpdateMovingPlatforms(delta)
        UpdateMoonlightBeams()
        ' Shimmer time is kept outside any beam so every beam animates in step; it advances 3
        ' units per second.
        moonlightShimmerTime += delta * 3
        UpdateForestSpirits(delta)
        UpdateMoonlightWisps(delta)
        UpdateGolemGuardians(delta)
        UpdateShadowTraps()
        CheckCollisions()
        Invalidate()
    End Sub
    Private Sub UpdatePlayer(delta As Single)
        Dim spd = playerSpeed
        Dim now = DateTime.Now
        ' Ghost mode makes the player immune to the beam slowdown and the trap slowdown, but not
        ' to sticky mud.
        If now >= ghostUntil Then
            For Each beam In moonlightBeams
                If beam.Active AndAlso player.IntersectsWith(beam.Bounds) Then
                    ' Only the first active beam touched counts, so overlapping beams do not stack
                    ' their slowdowns.
                    spd *= moonlightSlowMultiplier
                    slowedThisLevel = True
                    Exit For
                End If
            Next
        End If
        ' Factors multiply: a beam, a trap slow and a boost together give 200 × 0.55 × 0.45 × 1.8
        ' ≈ 89 px/s.
        If now < slowUntil AndAlso now >= ghostUntil Then spd *= 0.45F
        If now < boostUntil Then spd *= boostMultiplier
        velocity = New PointF(0, 0)
        ' Opposite keys cancel: holding Left and Right leaves X at 0.
        If keysDown.Contains(Keys.Left) Or keysDown.Contains(Keys.A) Then velocity.X -= 1
        If keysDown.Contains(Keys.Right) Or keysDown.Contains(Keys.D) Then velocity.X += 1
        If keysDown.Contains(Keys.Up) Or keysDown.Contains(Keys.W) Then velocity.Y -= 1
        If keysDown.Contains(Keys.Down) Or keysDown.Contains(Keys.S) Then velocity.Y += 1
        Dim vlen = Math.Sqrt(velocity.X * velocity.X + velocity.Y * velocity.Y)
        ' Normalizing keeps diagonal speed equal to straight speed: (1, 1) becomes about (0.707,
        ' 0.707). The threshold skips the division when no key is held, avoiding a divide by zero.
        If vlen > 0.0001 Then
            velocity.X = CSng(velocity.X / vlen)
            velocity.Y = CSng(velocity.Y / vlen)
        End If
        Dim onSliding As Boolean = False
        Dim moveMultiplier As Single = 1.0F
        For Each z In slidingFloors
            If player.IntersectsWith(z.Bounds) Then
                onSliding = True
                Exit For
            End If
        Next
        ' Only the first mud zone touched sets the multiplier; with no mud it stays 1.
        For Each m In stickyMudZones
            If player.IntersectsWith(m.Bounds) Then
                moveMultiplier = m.SlowMultiplier
                Exit For
            End If
        Next
        spd *= moveMultiplier
        ' On a sliding floor 92% of the previous tick's displacement is kept and the new input is
        ' added, so the player drifts after releasing keys. The 0.92 decay is applied once per
        ' tick, not scaled by delta.
        If onSliding Then
            slideVelocity.X = slideVelocity.X * 0.92F + velocity.X * spd * delta
            slideVelocity.Y = slideVelocity.Y * 0.92F + velocity.Y * spd * delta
        Else
            slideVelocity = New PointF(velocity.X * spd * delta, velocity.Y * spd * delta)
        End If
        player.X += slideVelocity.X
        player.Y += slideVelocity.Y
        ' Clamps the player to the client area after movement; wind and platforms move the player
        ' later in the tick, and the next call clamps again.
        If player.X < 0 Then player.X = 0
        If player.Y < 0 Then player.Y = 0
        If player.Right > ClientSize.Width Then player.X = ClientSize.Width - player.Width
        If player.Bottom > ClientSize.Height Then player.Y = ClientSize.Height - player.Height
        ' Golems are solid: the overlap is measured on both axes and the player is pushed out
        ' along the shallower one, e.g. an overlap of 4 px across and 10 px down pushes 4 px
        ' sideways, away from the golem's left edge.
        For Each g In golemGuardians
            If player.IntersectsWith(g.Bounds) Then
                Dim dx = Math.Min(player.Right, g.Bounds.Right) - Math.Max(player.Left, g.Bounds.Left)
                Dim dy = Math.Min(player.Bottom, g.Bounds.Bottom) - Math.Max(player.Top, g.Bounds.Top)
                If dx > 0 AndAlso dy > 0 Then
                    If dx < dy Then
                        If player.X < g.Bounds.X Then player.X -= dx Else player.X += dx
                    Else
                        If player.Y < g.Bounds.Y Then player.Y -= dy Else player.Y += dy
                    End If
                End If
            End If
        Next
    End Sub
    Private Sub UpdateWerewolves(delta As Single)
        ' A time-freeze pickup stops werewolves, and forest spirits in their own update, until
        ' freezeUntil passes.
        If DateTime.Now < freezeUntil Then Exit Sub
        For Each w In werewolves
            w.Update(delta, ClientSize)
        Next
    End Sub
    Private Sub CheckCollisions()
        Dim now = DateTime.Now
        ' Loops count down so RemoveAt does not shift unvisited items; a respawned fragment is
        ' appended beyond the current index and is not tested until the next tick.
        For i = moonFragments.Count - 1 To 0 Step -1
            If player.IntersectsWith(moonFragments(i)) Then
                moonFragments.RemoveAt(i)
                score += 1
                totalFragmentsCollected += 1
                If Not achievement50FragmentsUnlocked AndAlso totalFragmentsCollected >= 50 Then achievement50FragmentsUnlocked = True
                ' An 80% chance of replacing each collected fragment means fragments on the map
                ' slowly thin out unless a level-up adds more.
                If rand.NextDouble() < 0.8 Then moonFragments.Add(RandomRect(fragmentSize, fragmentSize))
            End If
        Next
        For i = speedBoosts.Count - 1 To 0 Step -1
            If player.IntersectsWith(speedBoosts(i)) Then
                speedBoosts.RemoveAt(i)
                ' A boost lasts 4 s from the latest pickup; a second pickup restarts the 4 s
                ' instead of adding to them.
                boostUntil = now.AddSeconds(4)
                If rand.NextDouble() < 0.6 Then speedBoosts.Add(RandomRect(boostSize, boostSize))
            End If
        Next
        Dim touchingTrap As Boolean = False
        For Each t In shadowTraps
            ' Traps hidden by pulsing and any trap while ghost mode is active are ignored
            ' entirely, including for the slow.
            If Not t.Visible Then Continue For
            If now < ghostUntil Then Continue For
            If player.IntersectsWith(t.Bounds) Then
                touchingTrap = True
                slowedThisLevel = True
                Select Case t.Behavior
                    Case TrapBehavior.SlowOnly
                        ' The slow deadline is rewritten every tick while touching, so it expires
                        ' the given number of seconds after the player leaves the trap.
                        slowUntil = now.AddSeconds(1.6)
                    Case TrapBehavior.SlowAndDrain
                        slowUntil = now.AddSeconds(2.2)
                        ' A score drain happens only on the first tick of contact; touchingTraps
                        ' is shared by all traps, so moving straight from one trap onto another
                        ' without a gap does not drain again.
                        If Not touchingTraps Then
                            ' Score never goes below 0; Teleporting traps drain 2, so a score of 1
                            ' becomes 0.
                            score = Math.Max(0, score - 1)
                            touchingTraps = True
                        End If
                    Case TrapBehavior.Pulsing
                        slowUntil = now.AddSeconds(1.2)
                        If Not touchingTraps Then
                            score = Math.Max(0, score - 1)
                            touchingTraps = True
                        End If
                    Case TrapBehavior.Teleporting
                        slowUntil = now.AddSeconds(0.8)
                        If Not touchingTraps Then
                            score = Math.Max(0, score - 2)
                            touchingTraps = True
                        End If
                End Select
            End If
        Next
        ' Clearing the flag only after every trap is checked makes the next contact count as a new
        ' hit.
        If Not touchingTrap Then touchingTraps = False
        ' Ghost mode skips werewolves completely: no score loss and no push-out, so the player can
        ' pass through them.
        If now >= ghostUntil Then
            Dim touchingWere As Boolean = False
            For Each w In werewolves
                If player.IntersectsWith(w.Bounds) Then
                    touchingWere = True
                    If Not touchingWerewolf Then
                        score = Math.Max(0, score - 1)
                        touchingWerewolf = True
                    End If
                    ' Overlap depths are clamped at 0; the player is then pushed out along the
                    ' smaller overlap, as with golems.
                    Dim dx = Math.Max(0.0F, Math.Min(player.Right, w.Bounds.Right) - Math.Max(player.Left, w.Bounds.Left))
                    Dim dy = Math.Max(0.0F, Math.Min(player.Bottom, w.Bounds.Bottom) - Math.Max(player.Top, w.Bounds.Top))
                    If dx > 0 And dy > 0 Then
                        If dx < dy Then
                            If player.X < w.Bounds.X Then player.X -= dx Else player.X += dx
                        Else
                            If player.Y < w.Bounds.Y Then player.Y -= dy Else player.Y += dy
                        End If
                    End If
                End If
            Next
            If Not touchingWere Then touchingWerewolf = False
        End If
        For i = timeFreezes.Count - 1 To 0 Step -1
            If player.IntersectsWith(timeFreezes(i)) Then
                timeFreezes.RemoveAt(i)
                ' The freeze always lasts freezeDuration from the latest pickup.
                freezeUntil = now.AddSeconds(freezeDuration)
                If rand.NextDouble() < 0.5 Then timeFreezes.Add(RandomRect(freezeSize, freezeSize))
            End If
        Next
        For i = magnetPickups.Count - 1 To 0 Step -1
            If player.IntersectsWith(magnetPickups(i)) Then
                magnetPickups.RemoveAt(i)
                magnetUntil = now.AddSeconds(magnetDuration)
                If rand.NextDouble() < 0.6 Then magnetPickups.Add(RandomRect(magnetSize, magnetSize))
            End If
        Next
        For i = ghostPickups.Count - 1 To 0 Step -1
            If player.IntersectsWith(ghostPickups(i)) Then
                ghostPickups.RemoveAt(i)
                ghostUntil = now.AddSeconds(ghostDuration)
                If rand.NextDouble() < 0.6 Then ghostPickups.Add(RandomRect(ghostSize, ghostSize))
            End If
        Next
        ' Level-up: the whole score is spent, so excess points do not carry over, and each level
        ' needs 5 more than the last, e.g. 10 for level 1, 15 for level 2 and 20 for level 3.
        If score >= targetScore Then
            level += 1
            score = 0
            targetScore += 5
            ' An unbroken run of levels without slowing counts toward the achievement; any slowed
            ' level resets the run to 0.
            If Not slowedThisLevel Then
                levelsWithoutSlow += 1
            Else
                levelsWithoutSlow = 0
            End If
            If Not achievementNoSlow5LevelsUnlocked AndAlso levelsWithoutSlow >= 5 Then achievementNoSlow5LevelsUnlocked = True
            slowedThisLevel = False
            ' New objects are added to the existing lists without clearing them, so every level
            ' adds to what is already on the map; only sliding floors and mud are replaced, in
            ' SetupStageGimmicks.
            UpdateThemeForLevel()
            SpawnFragments(10)
            SpawnTraps(4)
            CreateWerewolves(1)
            SpawnSpeedBoost(1)
            SpawnTimeFreeze(1)
            SpawnMagnetAura(1)
            ghostPickups.Add(RandomRect(ghostSize, ghostSize))
            SpawnMovingPlatforms(1)
            SpawnWindZones(1)
            SpawnFogZones(1)
            SpawnMoonlightBeams(1)
            SpawnForestSpirits(2)
            SpawnMoonlightWisps(2)
            SpawnGolemGuardians(1)
            SetupStageGimmicks()
            ' The dialog flag makes the next paint pause the game, so gameplay stops right after
            ' the level-up tick.
            showDialogue = True
        End If
    End Sub
    Private Sub Form1_Paint(sender As Object, e As PaintEventArgs)
        Dim now = DateTime.Now
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' Everything is drawn in list order each frame, so objects listed later in this method
        ' appear on top of earlier ones; the player and HUD come near the end.
        g.Clear(backgroundColor)
        For Each f In moonFragments
            DrawMoonFragment(g, f)
        Next
        For Each t In shadowTraps
            If t.Visible Then DrawShadowTrap(g, t)
        Next
        For Each w In werewolves
            DrawWerewolf(g, w)
        Next
        For Each s In speedBoosts
            DrawSpeedBoost(g, s)
        Next
        For Each tf In timeFreezes
            DrawTimeFreeze(g, tf)
        Next
        For Each m In magnetPickups
            DrawMagnetAura(g, m)
        Next
        ' The magnet aura is three rings centered on the player with alphas 40, 30 and 20 and
        ' widths 4, 7 and 10.
        If now < magnetUntil Then
            For i = 0 To 2
                Using p As New Pen(Color.FromArgb(40 - i * 10, 190, 140, 255), 4 + i * 3)
                    g.DrawEllipse(p, player.X + player.Width / 2.0F - magnetRadius, player.Y + player.Height / 2.0F - magnetRadius, magnetRadius * 2, magnetRadius * 2)
                End Using
            Next
        End If
        For Each gh In ghostPickups
            DrawGhostWalk(g, gh)
        Next
        For Each pl In movingPlatforms
            DrawMovingPlatform(g, pl)
        Next
        For Each wz In windZones
            DrawWindZone(g, wz)
        Next
        For Each fz In fogZones
            DrawFogZone(g, fz)
        Next
        For Each beam In moonlightBeams
            DrawMoonlightBeam(g, beam)
        Next
        For Each spirit In forestSpirits
            DrawForestSpirit(g, spirit)
        Next
        For Each wisp In moonlightWisps
            DrawMoonlightWisp(g, wisp)
        Next
        For Each golem In golemGuardians
            DrawGolemGuardian(g, golem)
        Next
        For Each z In slidingFloors
            DrawSlidingFloor(g, z)
        Next
        For Each m In stickyMudZones
            DrawStickyMud(g, m)
        Next
        DrawMagnetParticles(g)
        DrawPlayer(g, player)
        ' The HUD rows sit at y = 8, 28, 48 and 68: status at 8, effect flags at 28, and the two
        ' achievement lines at 48 and 68.
        g.DrawString($"Score: {score}  Level: {level}  Target: {targetScore}  Fragments On Map: {moonFragments.Count}  Total Collected: {totalFragmentsCollected}", uiFont, Brushes.White, 8, 8)
        If achievement50FragmentsUnlocked Then g.DrawString("Achievements / Milestones: Collected 50 Fragments Total", uiFont, Brushes.Gold, 8, 48)
        g.DrawString($"Slow: {If(now < slowUntil, "YES", "NO")}  Boost: {If(now < boostUntil, "YES", "NO")}  Freeze: {If(now < freezeUntil, "YES", "NO")}  Magnet: {If(now < magnetUntil, "YES", "NO")}  FPS: {currentFps} Ghost: {If(now < ghostUntil, "YES", "NO")}  ", uiFont, Brushes.White, 8, 28)
        If paused Then
            Dim txt = "PAUSED"
            Dim ms = g.MeasureString(txt, bigFont)
            g.DrawString(txt, bigFont, Brushes.Yellow, (ClientSize.Width - ms.Width) / 2, (ClientSize.Height - ms.Height) / 2)
            g.DrawString("SPACE = Resume   R = Restart   Q = Quit", smallFont, Brushes.LightGray, 10, ClientSize.Height - 30)
        End If
        ' Paint also changes game state: while the dialog is up, paused is forced on every frame,
        ' so only Space can continue.
        If showDialogue Then
            paused = True
            DrawDialogueScreen(g)
        End If
        ' The fog tint is drawn after the dialog and pause text, so heavy fog also dims them; the
        ' five-level banner is drawn afterward and stays clear.
        If fogAlpha > 0 Then
            fogBrush.Color = Color.FromArgb(fogAlpha, ambientTint)
            g.FillRectangle(fogBrush, Me.ClientRectangle)
        End If
        If achievementNoSlow5LevelsUnlocked Then
            g.DrawString("Achievements / Milestones: Completed 5 Levels Without Being Slowed 🏆", uiFont, Brushes.Gold, 8, 68)
        End If
    End Sub
    Private Sub DrawPlayer(g As Graphics, r As RectangleF)
        Dim now = DateTime.Now
        Dim ghost As Boolean = now < ghostUntil
        ' Ghost mode draws the body at alpha 90 of 255; pulse maps a sine wave to 0–1 from the
        ' system tick count, so the aura breathes at the same rate whatever the frame rate.
        Dim alpha As Integer = If(ghost, ghostBaseAlpha, 255)
        Dim pulse As Single = 0.0F
        If ghost Then
            pulse = CSng((Math.Sin(Environment.TickCount / 1000.0 * ghostPulseSpeed) + 1.0) / 2.0)
        End If
        ' Orange-red shows an active trap slow even during ghost mode, where the slow does not
        ' affect speed.
        Dim bodyColor As Color = If(now < slowUntil, Color.OrangeRed, Color.CornflowerBlue)
        ' Fog blur is faked by stamping faint copies on a grid of offsets: a blur of 1 gives
        ' offsets −6..6 in steps of 2, i.e. 7 × 7 = 49 copies at alpha 60; a blur of 0.5 gives
        ' offsets −3, −1, 1, 3, i.e. 16 copies at alpha 30.
        If playerBlurAmount > 0.01F Then
            Dim maxOffset As Integer = CInt(6 * playerBlurAmount)
            Dim ghostAlpha As Integer = CInt(60 * playerBlurAmount)
            Using ghostBrush As New SolidBrush(Color.FromArgb(ghostAlpha, Color.CornflowerBlue))
                For dx = -maxOffset To maxOffset Step 2
                    For dy = -maxOffset To maxOffset Step 2
                        g.FillEllipse(ghostBrush, r.X + dx, r.Y + dy, r.Width, r.Height)
                    Next
                Next
            End Using
        End If
        Using bodyBrush As New SolidBrush(Color.FromArgb(alpha, bodyColor))
            g.FillEllipse(bodyBrush, r)
        End Using
        Using outline As New Pen(Color.FromArgb(alpha, Color.Black))
            g.DrawEllipse(outline, r)
        End Using
        Dim eyeW As Single = r.Width * 0.12F
        Dim eyeH As Single = r.Height * 0.18F
        Using eyeBrush As New SolidBrush(Color.FromArgb(alpha, Color.White))
            g.FillEllipse(eyeBrush, r.X + r.Width * 0.22F, r.Y + r.Height * 0.3F, eyeW, eyeH)
            g.FillEllipse(eyeBrush, r.X + r.Width * 0.62F, r.Y + r.Height * 0.3F, eyeW, eyeH)
        End Using
        If ghost Then
            ' The aura grows from 10 to 20 px larger than the body and its alpha from 40 to 80 as
            ' pulse rises.
            Dim auraSize As Single = 10.0F + pulse * 10.0F
            Using auraBrush As New SolidBrush(Color.FromArgb(CInt(40.0F + pulse * 40.0F), 180, 200, 255))
                g.FillEllipse(auraBrush, r.X - auraSize / 2.0F, r.Y - auraSize / 2.0F, r.Width + auraSize, r.Height + auraSize)
            End Using
        End If
    End Sub
    Private Sub DrawMoonFragment(g As Graphics, f As RectangleF)
        g.FillEllipse(Brushes.LightYellow, f)
        g.DrawEllipse(Pens.Goldenrod, f)
    End Sub
    Private Sub DrawShadowTrap(g As Graphics, t As ShadowTrap)
        Dim brush As Brush = Nothing
        ' The color tells the trap type apart; every defined TrapBehavior value sets a brush.
        Select Case t.Behavior
            Case TrapBehavior.SlowOnly : brush = Brushes.DarkSlateGray
            Case TrapBehavior.SlowAndDrain : brush = Brushes.IndianRed
            Case TrapBehavior.Pulsing : brush = Brushes.MediumPurple
            Case TrapBehavior.Teleporting : brush = Brushes.Black
        End Select
        g.FillEllipse(brush, t.Bounds)
        g.DrawEllipse(Pens.Black, t.Bounds)
    End Sub
    Private Sub DrawWerewolf(g As Graphics, w As WerewolfNPC)
        g.FillRectangle(Brushes.SaddleBrown, w.Bounds)
        g.DrawRectangle(Pens.Black, Rectangle.Round(w.Bounds))
        ' Integer division: a 40 px werewolf gives 40 \ 5 = 8, capped to 6 px eyes.
        Dim eyeSize = Math.Min(6, w.Bounds.Width \ 5)
        g.FillEllipse(Brushes.Yellow, w.Bounds.X + 6, w.Bounds.Y + 6, eyeSize, eyeSize)
        g.FillEllipse(Brushes.Yellow, w.Bounds.X + w.Bounds.Width - 12, w.Bounds.Y + 6, eyeSize, eyeSize)
    End Sub
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs)
        ' Space, R and Q are handled here and never enter keysDown; every other key is recorded as
        ' held until its KeyUp.
        Select Case e.KeyCode
            Case Keys.Space
                ' With the dialog open, Space only closes it and resumes; it cannot toggle the
                ' pause on in that state.
                If showDialogue Then
                    showDialogue = False
                    ResumeGame()
                Else
                    paused = Not paused
                End If
                e.Handled = True
            Case Keys.R
                RestartGame()
                e.Handled = True
            Case Keys.Q
                QuitGame()
                e.Handled = True
            Case Else
                keysDown.Add(e.KeyCode)
        End Select
    End Sub
    Private Sub Form1_KeyUp(sender As Object, e As KeyEventArgs)
        ' KeyPreview is set in the constructor, so keys reach these handlers before any child
        ' control.
        If keysDown.Contains(e.KeyCode) Then keysDown.Remove(e.KeyCode)
    End Sub
    Private Sub DrawDialogueScreen(g As Graphics)
        Dim dialogueWidth As Integer = 500
        Dim dialogueHeight As Integer = 240
        ' Centers the 500×240 box: (900 − 500) \ 2 = 200 and (640 − 240) \ 2 = 200.
        Dim dialogueX As Integer = (ClientSize.Width - dialogueWidth) \ 2
        Dim dialogueY As Integer = (ClientSize.Height - dialogueHeight) \ 2
        Dim dialogueRect As New Rectangle(dialogueX, dialogueY, dialogueWidth, dialogueHeight)
        Using bgBrush As New SolidBrush(Color.FromArgb(220, 20, 20, 40))
            g.FillRectangle(bgBrush, dialogueRect)
        End Using
        g.DrawRectangle(Pens.LightGray, dialogueRect)
        ' The level has already been increased at level-up, so level − 1 is the level just
        ' finished.
        g.DrawString("Level " & CStr(level - 1) & " Complete!", titleFont, Brushes.LightBlue, dialogueX + 12, dialogueY + 10)
        g.DrawString("A new challenge awaits you as you continue your journey.", uiFont, Brushes.WhiteSmoke, dialogueX + 12, dialogueY + 60)
        g.DrawString("Press Space to continue.", uiFont, Brushes.Gold, dialogueX + 12, dialogueY + 170)
    End Sub
    Private Sub SpawnSpeedBoost(count As Integer)
        For i = 1 To count
            speedBoosts.Add(RandomRect(boostSize, boostSize))
        Next
    End Sub
    Private Sub DrawSpeedBoost(g As Graphics, b As RectangleF)
        g.FillEllipse(Brushes.LimeGreen, b)
        g.DrawEllipse(Pens.White, b)
        g.DrawString("⚡", speedboostFont, Brushes.Black, b.X, b.Y + 1)
    End Sub
    Private Sub SpawnTimeFreeze(count As Integer)
        For i = 1 To count
            timeFreezes.Add(RandomRect(freezeSize, freezeSize))
        Next
    End Sub
    Private Sub DrawTimeFreeze(g As Graphics, r As RectangleF)
        g.FillEllipse(Brushes.LightCyan, r)
        g.DrawEllipse(Pens.DeepSkyBlue, r)
        g.DrawString("❄", timefreezeFont, Brushes.DarkBlue, r.X, r.Y + 1)
    End Sub
    Private Sub ApplyMagnetAura(delta As Single)
        ' Does nothing unless the magnet is active; it pulls fragments toward the player center.
        If DateTime.Now >= magnetUntil Then Exit Sub
        Dim playerCenter = New PointF(player.X + player.Width / 2.0F, player.Y + player.Height / 2.0F)
        For i = 0 To moonFragments.Count - 1
            Dim f = moonFragments(i)
            Dim fc = New PointF(f.X + f.Width / 2.0F, f.Y + f.Height / 2.0F)
            Dim tx = playerCenter.X - fc.X
            Dim ty = playerCenter.Y - fc.Y
            Dim dist = Math.Sqrt(tx * tx + ty * ty)
            ' The distance check skips a fragment whose center is exactly on the player center to
            ' avoid dividing by zero, and ignores fragments beyond the 70 px radius.
            If dist > 0 AndAlso dist <= magnetRadius Then
                Dim nx = tx / CSng(dist)
                Dim ny = ty / CSng(dist)
                ' Pull falls off linearly with distance: at 35 px, strength is 1 − 35/70 = 0.5, so
                ' the fragment moves at 150 × 0.5 = 75 px/s toward the player.
                Dim strength = 1.0F - CSng(dist / magnetRadius)
                Dim pull = magnetStrength * strength
                f.X += nx * pull * delta
                f.Y += ny * pull * delta
                ' RectangleF is a structure, so f is a copy; writing it back is what actually
                ' moves the fragment.
                moonFragments(i) = f
            End If
        Next
    End Sub
    Private Sub SpawnMagnetAura(count As Integer)
        For i = 1 To count
            magnetPickups.Add(RandomRect(magnetSize, magnetSize))
        Next
    End Sub
    Private Sub DrawMagnetAura(g As Graphics, r As RectangleF)
        g.FillEllipse(Brushes.MediumPurple, r)
        g.DrawEllipse(Pens.White, r)
        g.DrawString("🧲", speedboostFont, Brushes.Black, r.X, r.Y + 2)
    End Sub
    Private Sub DrawGhostWalk(g As Graphics, r As RectangleF)
        g.FillEllipse(Brushes.LightSlateGray, r)
        g.DrawEllipse(Pens.White, r)
        g.DrawString("👻", speedboostFont, Brushes.White, r.X + 1, r.Y + 2)
    End Sub
    Private Sub SpawnMovingPlatforms(count As Integer)
        For i = 1 To count
            Dim pb = RandomRect(100, 18)
            ' The end point lies within −200..199 px across and −120..119 px down of the start,
            ' clamped so the whole platform stays inside the window.
            Dim pe = New PointF(Math.Max(0, Math.Min(ClientSize.Width - pb.Width, pb.X + rand.Next(-200, 200))), Math.Max(0, Math.Min(ClientSize.Height - pb.Height, pb.Y + rand.Next(-120, 120))))
            movingPlatforms.Add(New MovingPlatform With {.Bounds = pb, .StartPoint = New PointF(pb.X, pb.Y), .EndPoint = pe, .Speed = rand.Next(50, 120)})
        Next
    End Sub
    Private Sub UpdateMovingPlatforms(delta As Single)
        For Each p In movingPlatforms
            ' Update returns the platform's own movement this tick, used to carry a player
            ' standing on it.
            Dim platformDelta = p.Update(delta)
            If player.IntersectsWith(p.Bounds) Then
                Dim playerBottom = player.Bottom
                Dim platformTop = p.Bounds.Top
                Dim isOverlappingHorizontally = player.Right > p.Bounds.Left AndAlso player.Left < p.Bounds.Right
                ' Standing counts when the player's bottom is within 6 px of the platform top; the
                ' player is then moved with the platform and snapped onto its top edge.
                Dim isLandingOnTop = isOverlappingHorizontally AndAlso playerBottom <= platformTop + 6 AndAlso playerBottom >= platformTop - 6
                If isLandingOnTop Then
                    player.X += platformDelta.X
                    player.Y += platformDelta.Y
                    player.Y = p.Bounds.Top - player.Height
                Else
                    ' Any other overlap is treated as a side or underside hit and pushed out along
                    ' the shallower axis.
                    ResolvePlayerPlatformCollision(p.Bounds)
                End If
            End If
        Next
    End Sub
    Private Sub DrawMovingPlatform(g As Graphics, p As MovingPlatform)
        g.FillRectangle(Brushes.DarkSlateBlue, p.Bounds)
        g.DrawRectangle(Pens.Black, Rectangle.Round(p.Bounds))
    End Sub
    Private Sub SpawnWindZones(count As Integer)
        For i = 1 To count
            ' Each zone gets a random starting angle, a rotation speed in −0.6..0.6 and a strength
            ' of 30–64.
            windZones.Add(New WindZone With {.Bounds = RandomRect(160, 120), .Angle = CSng(rand.NextDouble() * Math.PI * 2), .RotationSpeed = CSng(rand.NextDouble() * 1.2 - 0.6), .Strength = rand.Next(30, 65)})
        Next
    End Sub
    Private Sub ApplyWindZones(delta As Single)
        For Each w In windZones
            If player.IntersectsWith(w.Bounds) Then
                ' Wind pushes the player by Direction × Strength px/s while the hitbox overlaps
                ' the zone; this push is not clamped until the next tick's UpdatePlayer.
                player.X += w.Direction.X * w.Strength * delta
                player.Y += w.Direction.Y * w.Strength * delta
            End If
        Next
    End Sub
    Private Sub DrawWindZone(g As Graphics, w As WindZone)
        Using windBrush As New SolidBrush(Color.FromArgb(40, Color.LightSkyBlue))
            g.FillRectangle(windBrush, w.Bounds)
        End Using
        g.DrawRectangle(Pens.SkyBlue, Rectangle.Round(w.Bounds))
        Dim center = New PointF(w.Bounds.X + w.Bounds.Width / 2.0F, w.Bounds.Y + w.Bounds.Height / 2.0F)
        Dim arrowLength As Single = 30
        Dim dir = w.Direction
        ' The arrow is 30 px from the zone center along Direction; its two head strokes go 8 px
        ' back and 5 px to each side using the perpendicular n.
        Dim tip = New PointF(center.X + dir.X * arrowLength, center.Y + dir.Y * arrowLength)
        Using arrowPen As New Pen(Color.AliceBlue, 2)
            g.DrawLine(arrowPen, center, tip)
            Dim n = New PointF(-dir.Y, dir.X)
            g.DrawLine(arrowPen, tip, New PointF(tip.X - dir.X * 8 + n.X * 5, tip.Y - dir.Y * 8 + n.Y * 5))
            g.DrawLine(arrowPen, tip, New PointF(tip.X - dir.X * 8 - n.X * 5, tip.Y - dir.Y * 8 - n.Y * 5))
        End Using
    End Sub
    Private Sub SpawnFogZones(count As Integer)
        For i = 1 To count
            ' Intensity falls in 0.3..0.9 and about half the zones pulsate.
            fogZones.Add(New FogZone With {.Bounds = RandomRect(220, 160), .Intensity = CSng(rand.NextDouble() * 0.6 + 0.3), .Pulsate = rand.NextDouble() < 0.5})
        Next
    End Sub
    Private Sub UpdateFogZones(delta As Single)
        Dim targetFogAlpha As Integer = 0
        ' One shared pulse clock, so all pulsating zones brighten and dim together.
        fogPulseTime += delta
        For Each z In fogZones
            If player.IntersectsWith(z.Bounds) Then
                Dim pulse As Single = 1.0F
                ' Pulsation scales the fog between 0.2 and 1.0 of full strength at 2 radians per
                ' second.
                If z.Pulsate Then pulse = 0.6F + 0.4F * CSng(Math.Sin(fogPulseTime * 2.0F))
                ' Target alpha is 180 × intensity × pulse, e.g. 180 × 0.5 × 1 = 90; overlapping
                ' zones use the strongest, not the sum.
                targetFogAlpha = Math.Max(targetFogAlpha, CInt(180.0F * z.Intensity * pulse))
            End If
        Next
        ' Eases fogAlpha toward the target at 6 per second: at delta 0.016, going from 0 toward 90
        ' moves 90 × 6 × 0.016 ≈ 8.6, rounded to 9, per tick.
        fogAlpha += CInt((targetFogAlpha - fogAlpha) * 6 * delta)
        fogAlpha = Math.Max(0, Math.Min(200, fogAlpha))
        Dim targetBlur As Single = 0.0F
        For Each z In fogZones
            If player.IntersectsWith(z.Bounds) Then targetBlur = Math.Max(targetBlur, z.Intensity)
        Next
        ' Blur follows the strongest intensity of the fog zones touched, easing at 5 per second
        ' and kept within 0–1 for DrawPlayer.
        playerBlurAmount += (targetBlur - playerBlurAmount) * 5.0F * delta
        playerBlurAmount = Math.Max(0.0F, Math.Min(1.0F, playerBlurAmount))

    End Sub
    Private Sub DrawFogZone(g As Graphics, f As FogZone)
        Using zoneBrush As New SolidBrush(Color.FromArgb(50, Color.LightGray))
            g.FillEllipse(zoneBrush, f.Bounds)
        End Using
        g.DrawEllipse(Pens.Gray, Rectangle.Round(f.Bounds))
    End Sub
    Private Sub SpawnMoonlightBeams(count As Integer)
        For i = 1 To count
            ' Each beam starts on or off at random and first toggles 1–3 s after spawning, so
            ' beams do not flip in step.
            moonlightBeams.Add(New MoonlightBeam With {.Bounds = RandomRect(120, 200), .Active = rand.NextDouble() < 0.5, .NextToggle = DateTime.Now.AddSeconds(rand.NextDouble() * 2 + 1)})
        Next
    End Sub
    Private Sub UpdateMoonlightBeams()
        Dim now = DateTime.Now
        For Each b In moonlightBeams
            If now >= b.NextToggle Then
                b.Active = Not b.Active
                ' After each toggle the next change is scheduled from the beam's on or off
                ' duration, depending on the new state.
                b.NextToggle = now.AddSeconds(If(b.Active, b.OnDuration, b.OffDuration))
            End If
        Next
    End Sub
    Private Sub DrawMoonlightBeam(g As Graphics, b As MoonlightBeam)
        ' Inactive beams are not drawn and do not slow the player, so what the player sees matches
        ' the slowdown.
        If Not b.Active Then Exit Sub
        Using beamBrush As New SolidBrush(Color.FromArgb(60, Color.LightGoldenrodYellow))
            g.FillRectangle(beamBrush, b.Bounds)
        End Using
        Dim bands As Integer = 6
        Dim bandW = b.Bounds.Width / bands
        ' Six bands, each 80% of a sixth of the width, sway up to 6 px sideways; their alpha
        ' swings 80 ± 40 and is clamped to 40–140.
        For band = 0 To bands - 1
            Dim phase = moonlightShimmerTime + band * 0.7F
            Dim offset = CSng(Math.Sin(phase)) * 6.0F
            Dim alpha = 80 + CInt(40 * Math.Sin(phase * 1.3F))
            Dim x = b.Bounds.X + band * bandW + offset
            Dim bandRect = New RectangleF(x, b.Bounds.Y, bandW * 0.8F, b.Bounds.Height)
            Using bandBrush As New SolidBrush(Color.FromArgb(Math.Max(40, Math.Min(140, alpha)), Color.Gold))
                g.FillRectangle(bandBrush, bandRect)
            End Using
        Next
        ' Four specks follow sine and cosine paths over the beam, offset 2 radians apart in phase.
        For dot = 0 To 3
            Dim t = moonlightShimmerTime * 1.8F + dot * 2
            Dim fx = b.Bounds.X + b.Bounds.Width * (0.2F + 0.6F * CSng(Math.Sin(t)))
            Dim fy = b.Bounds.Y + b.Bounds.Height * (0.1F + 0.8F * CSng(Math.Cos(t)))
            Using flakeBrush As New SolidBrush(Color.FromArgb(120, Color.White))
                g.FillEllipse(flakeBrush, fx, fy, 4, 4)
            End Using
        Next
        Using borderPen As New Pen(Color.FromArgb(120, Color.Gold), 2)
            g.DrawRectangle(borderPen, Rectangle.Round(b.Bounds))
        End Using
    End Sub
    Private Sub SpawnForestSpirits(count As Integer)
        For i = 1 To count
            Dim s As New ForestSpiritNPC
            s.Bounds = RandomRect(26, 26)
            s.Speed = rand.Next(20, 45)
            forestSpirits.Add(s)
        Next
    End Sub
    Private Sub UpdateForestSpirits(delta As Single)
        If DateTime.Now < freezeUntil Then Exit Sub
        For Each s In forestSpirits
            s.Update(delta, ClientSize)
        Next
    End Sub
    Private Sub DrawForestSpirit(g As Graphics, s As ForestSpiritNPC)
        Dim baseAlpha As Integer = 160
        ' Spirits fade as fog thickens: fogAlpha 100 gives fade 0.5 and alpha 80; the 0.15 floor
        ' keeps them slightly visible at full fog.
        Dim fade As Single = 1.0F - (fogAlpha / 200.0F)
        fade = Math.Max(0.15F, fade)
        Dim alpha As Integer = CInt(baseAlpha * fade)
        Using body As New SolidBrush(Color.FromArgb(alpha, 120, 200, 140))
            g.FillEllipse(body, s.Bounds)
        End Using
        Using glow As New Pen(Color.FromArgb(alpha, Color.LightGreen), 1)
            g.DrawEllipse(glow, s.Bounds)
        End Using
        ' Above fog alpha 40 a faint halo 4 px larger on each side is drawn.
        If fogAlpha > 40 Then
            Using sheen As New SolidBrush(Color.FromArgb(alpha \ 2, Color.WhiteSmoke))
                g.FillEllipse(sheen, RectangleF.Inflate(s.Bounds, 4, 4))
            End Using
        End If
    End Sub
    Private Sub SpawnMoonlightWisps(count As Integer)
        For i = 1 To count
            ' Orbit centers stay 80 px from the edges; radii are 30–69 across and 20–59 down, and
            ' phases are random so wisps do not move in step.
            Dim center = New PointF(rand.Next(80, ClientSize.Width - 80), rand.Next(80, ClientSize.Height - 80))
            moonlightWisps.Add(New MoonlightWisp With {.Center = center, .RadiusX = rand.Next(30, 70), .RadiusY = rand.Next(20, 60), .Speed = CSng(rand.NextDouble() * 0.8 + 0.4), .Phase = CSng(rand.NextDouble() * Math.PI * 2)})
        Next
    End Sub
    Private Sub UpdateMoonlightWisps(delta As Single)
        For Each wisp In moonlightWisps
            ' Wisps keep moving during a time freeze and always attract fragments, even without a
            ' magnet pickup.
            wisp.Update(delta)
            Dim wispPos = wisp.Position
            For i = 0 To moonFragments.Count - 1
                Dim f = moonFragments(i)
                Dim fc = New PointF(f.X + f.Width / 2.0F, f.Y + f.Height / 2.0F)
                Dim tx = wispPos.X - fc.X
                Dim ty = wispPos.Y - fc.Y
                Dim dist = Math.Sqrt(tx * tx + ty * ty)
                If dist > 0 AndAlso dist <= wispAttractRadius Then
                    Dim nx = CSng(tx / dist)
                    Dim ny = CSng(ty / dist)
                    ' Same linear falloff as the magnet but weaker: at 27.5 px, pull is 35 × 0.5 =
                    ' 17.5 px/s toward the wisp.
                    Dim strength = 1.0F - CSng(dist / wispAttractRadius)
                    Dim pull = wispAttractStrength * strength
                    f.X += nx * pull * delta
                    f.Y += ny * pull * delta
                    ' Stored back because the local f is a copy of the RectangleF in the list.
                    moonFragments(i) = f
                End If
            Next
        Next
    End Sub
    Private Sub DrawMoonlightWisp(g As Graphics, w As MoonlightWisp)
        Dim pos = w.Position
        Dim outerR As Single = 12
        Using outerBrush As New SolidBrush(Color.FromArgb(120, 200, 220, 255))
            g.FillEllipse(outerBrush, pos.X - outerR, pos.Y - outerR, outerR * 2, outerR * 2)
        End Using
        Using coreBrush As New SolidBrush(Color.FromArgb(200, Color.White))
            g.FillEllipse(coreBrush, pos.X - 4, pos.Y - 4, 8, 8)
        End Using
        Using radiusPen As New Pen(Color.FromArgb(40, Color.LightBlue), 1)
            g.DrawEllipse(radiusPen, pos.X - wispAttractRadius, pos.Y - wispAttractRadius, wispAttractRadius * 2, wispAttractRadius * 2)
        End Using
    End Sub
    Private Sub SpawnGolemGuardians(count As Integer)
        For i = 1 To count
            golemGuardians.Add(New GolemGuardian With {.Bounds = RandomRect(48, 48), .RotationSpeed = CSng(rand.NextDouble() * 1.5 + 0.6)})
        Next
    End Sub
    Private Sub UpdateGolemGuardians(delta As Single)
        For Each g In golemGuardians
            g.Update(delta)
        Next
    End Sub
    Private Sub DrawGolemGuardian(g As Graphics, golem As GolemGuardian)
        Dim center = New PointF(golem.Bounds.X + golem.Bounds.Width / 2.0F, golem.Bounds.Y + golem.Bounds.Height / 2.0F)
        ' Moves the origin to the golem center and rotates there, converting the angle from
        ' radians to degrees, so the body turns in place.
        g.TranslateTransform(center.X, center.Y)
        g.RotateTransform(golem.Angle * 180.0F / CSng(Math.PI))
        Dim rect = New RectangleF(-golem.Bounds.Width / 2.0F, -golem.Bounds.Height / 2.0F, golem.Bounds.Width, golem.Bounds.Height)
        g.FillRectangle(Brushes.DarkSlateGray, rect)
        g.DrawRectangle(Pens.Black, Rectangle.Round(rect))
        g.FillEllipse(Brushes.Crimson, -6, -6, 12, 12)
        ' Resets the transform so later drawing in this paint is not rotated or shifted.
        g.ResetTransform()
    End Sub
    Private Sub UpdateMagnetParticles(delta As Single)
        ' Particles exist only while the magnet is active; they are all dropped the moment it
        ' expires.
        If DateTime.Now >= magnetUntil Then
            magnetParticles.Clear()
            Exit Sub
        End If
        ' At most 80 particles, each tick has a 60% chance to add one on a ring 0.7–1.0 × 70 px
        ' from the player center, i.e. 49–70 px out.
        If magnetParticles.Count < maxMagnetParticles AndAlso rand.NextDouble() < 0.6 Then
            Dim ang = rand.NextDouble() * Math.PI * 2
            Dim r = magnetRadius * (0.7 + rand.NextDouble() * 0.3)
            Dim px = player.X + player.Width / 2.0F + CSng(Math.Cos(ang) * r)
            Dim py = player.Y + player.Height / 2.0F + CSng(Math.Sin(ang) * r)
            magnetParticles.Add(New MagnetParticle With {.Position = New PointF(px, py), .Velocity = New PointF(0, 0), .Life = 1.0F, .Size = rand.Next(3, 6)})
        End If
        Dim playerCenter = New PointF(player.X + player.Width / 2.0F, player.Y + player.Height / 2.0F)
        For i = magnetParticles.Count - 1 To 0 Step -1
            Dim p = magnetParticles(i)
            Dim tx = playerCenter.X - p.Position.X
            Dim ty = playerCenter.Y - p.Position.Y
            Dim dist = Math.Sqrt(tx * tx + ty * ty)
            If dist > 0 Then
                Dim nx = tx / CSng(dist)
                Dim ny = ty / CSng(dist)
                ' Particles accelerate toward the player at 420 px/s², so they curve in faster as
                ' they go.
                p.Velocity.X += nx * 420 * delta
                p.Velocity.Y += ny * 420 * delta
            End If
            p.Position.X += p.Velocity.X * delta
            p.Position.Y += p.Velocity.Y * delta
            ' Life drains 1.2 per second, so a particle lasts about 0.83 s unless it gets within
            ' 10 px of the player center, measured before this tick's move.
            p.Life -= delta * 1.2F
            If p.Life <= 0.0F OrElse dist < 10.0 Then
                magnetParticles.RemoveAt(i)
            Else
                magnetParticles(i) = p
            End If
        Next
    End Sub
    Private Sub DrawMagnetParticles(g As Graphics)
        For Each p In magnetParticles
            ' Particles fade with remaining life, from alpha 120 down to 0.
            Dim alpha As Integer = CInt(120 * Math.Max(0.0F, Math.Min(1.0F, p.Life)))
            Using pb As New SolidBrush(Color.FromArgb(alpha, 180, 120, 255))
                g.FillEllipse(pb, p.Position.X - p.Size / 2.0F, p.Position.Y - p.Size / 2.0F, p.Size, p.Size)
            End Using
        Next
    End Sub
    Private Sub UpdateThemeForLevel()
        ' Cycles by level: level 1 gives case 1, level 2 gives case 2, and level 3 goes to the
        ' default branch with a darker background, then level 4 starts again at case 1.
        Select Case level Mod 3
            Case 1 ' Blue Forest
                currentTheme = LevelTheme.BlueForest
                backgroundColor = Color.FromArgb(20, 30, 55)
                ambientTint = Color.FromArgb(180, 210, 255)
            Case 2 ' Red Caverns
                currentTheme = LevelTheme.RedCaverns
                backgroundColor = Color.FromArgb(55, 20, 20)
                ambientTint = Color.FromArgb(255, 180, 160)
            Case Else ' Blue Forest
                currentTheme = LevelTheme.BlueForest
                backgroundColor = Color.FromArgb(25, 25, 40)
                ambientTint = Color.FromArgb(180, 210, 255)

        End Select
    End Sub
    Private Sub UpdateShadowTraps()
        Dim now = DateTime.Now
        For Each t In shadowTraps
            Select Case t.Behavior
                Case TrapBehavior.Pulsing
                    ' Pulsing traps flip between visible and hidden every 1.2 s; hidden ones are
                    ' skipped by both drawing and collisions.
                    If now >= t.NextPulse Then
                        t.Visible = Not t.Visible
                        t.NextPulse = now.AddSeconds(1.2)
                    End If
                Case TrapBehavior.Teleporting
                    ' Teleporting traps jump to a new random spot every 2.5 s, possibly onto the
                    ' player.
                    If now >= t.NextPulse Then
                        t.Bounds = RandomRect(trapSize, trapSize)
                        t.NextPulse = now.AddSeconds(2.5)
                    End If
            End Select
        Next
    End Sub
    Private Sub ResolvePlayerPlatformCollision(platform As RectangleF)
        Dim dx = Math.Min(player.Right, platform.Right) - Math.Max(player.Left, platform.Left)
        Dim dy = Math.Min(player.Bottom, platform.Bottom) - Math.Max(player.Top, platform.Top)
        ' Returns when the rectangles only touch or do not overlap; otherwise the player is pushed
        ' out along the shallower axis, away from the platform's left or top edge.
        If dx <= 0 OrElse dy <= 0 Then Exit Sub
        If dx < dy Then
            If player.X < platform.X Then
                player.X -= dx
            Else
                player.X += dx
            End If
        Else
            If player.Y < platform.Y Then
                player.Y -= dy
            Else
                player.Y += dy
            End If
        End If
    End Sub
    Private Sub UpdateWindZones(delta As Single)
        For Each w In windZones
            w.Update(delta)
        Next
    End Sub
    Private Sub SetupStageGimmicks()
        slidingFloors.Clear()
        stickyMudZones.Clear()
        ' Uses the same level cycle as the theme: level 2 adds a mud zone, level 3 adds no zone
        ' and level 4 adds a sliding floor. Level 1 never reaches this method, so it starts with
        ' neither zone.
        Select Case level Mod 3
            Case 1
                currentStageGimmick = StageGimmick.SlidingFloor
                slidingFloors.Add(New SlidingFloorZone With {.Bounds = RandomRect(260, 140)})
            Case 2
                currentStageGimmick = StageGimmick.StickyMud
                stickyMudZones.Add(New StickyMudZone With {.Bounds = RandomRect(240, 160)})
            Case Else
                currentStageGimmick = StageGimmick.HeavyFog
        End Select
    End Sub
    Private Sub DrawSlidingFloor(g As Graphics, z As SlidingFloorZone)
        Using floorBrush As New SolidBrush(Color.FromArgb(60, Color.LightCyan))
            g.FillRectangle(floorBrush, z.Bounds)
        End Using
        g.DrawRectangle(Pens.AliceBlue, Rectangle.Round(z.Bounds))
    End Sub
    Private Sub DrawStickyMud(g As Graphics, z As StickyMudZone)
        Using mudBrush As New SolidBrush(Color.FromArgb(80, 90, 60, 30))
            g.FillEllipse(mudBrush, z.Bounds)
        End Using
        g.DrawEllipse(Pens.SaddleBrown, Rectangle.Round(z.Bounds))
    End Sub

    Private Sub ResumeGame()
        paused = False
    End Sub
    Private Sub RestartGame()
        ' Restart works from any state, including paused or during the dialog, and also closes the
        ' dialog.
        paused = False
        showDialogue = False
        level = 1
        score = 0
        targetScore = 10
        totalFragmentsCollected = 0
        levelsWithoutSlow = 0
        slowedThisLevel = False
        slowUntil = DateTime.MinValue
        boostUntil = DateTime.MinValue
        freezeUntil = DateTime.MinValue
        magnetUntil = DateTime.MinValue
        ghostUntil = DateTime.MinValue
        ' Returns the player to the same centered start as the constructor and drops any sliding
        ' momentum.
        player = New RectangleF((ClientSize.Width - 32) / 2.0F, (ClientSize.Height - 32) / 2.0F, 32, 32)
        slideVelocity = PointF.Empty
        touchingWerewolf = False
        touchingTraps = False
        moonFragments.Clear()
        shadowTraps.Clear()
        werewolves.Clear()
        forestSpirits.Clear()
        golemGuardians.Clear()
        movingPlatforms.Clear()
        moonlightBeams.Clear()
        slidingFloors.Clear()
        stickyMudZones.Clear()
        windZones.Clear()
        fogZones.Clear()
        moonlightWisps.Clear()
        speedBoosts.Clear()
        timeFreezes.Clear()
        magnetPickups.Clear()
        ghostPickups.Clear()
        magnetParticles.Clear()
        ' With level back at 1 this restores the level-1 colors before respawning the starting set
        ' of objects, which matches Form1_Load.
        UpdateThemeForLevel()
        SpawnFragments(6)
        SpawnTraps(3)
        CreateWerewolves(1)
        SpawnSpeedBoost(1)
        SpawnMovingPlatforms(1)
        SpawnWindZones(1)
        SpawnFogZones(1)
        SpawnMoonlightBeams(1)
        SpawnForestSpirits(2)
        SpawnMoonlightWisps(3)
        SpawnGolemGuardians(1)
        ' Resetting lastTick keeps the time before the restart out of the next delta.
        lastTick = DateTime.Now
    End Sub
    Private Sub QuitGame()
        ' The timers are not stopped here, so the game keeps ticking while the confirm box is
        ' open.
        Dim res = MessageBox.Show("Quit the game?", "Confirm Exit", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If res = DialogResult.Yes Then Application.Exit()
    End Sub
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        uiFont.Dispose()
        bigFont.Dispose()
        smallFont.Dispose()
        titleFont.Dispose()
        speedboostFont.Dispose()
        timefreezeFont.Dispose()
    End Sub
    ''' <summary>
    ''' The order matches the level bands in SpawnTraps, from mildest to harshest.
    ''' </summary>
    Public Enum TrapBehavior
        SlowOnly
        SlowAndDrain
        Pulsing
        Teleporting
    End Enum
    Public Enum LevelTheme
        BlueForest
        RedCaverns
        FrostValley
    End Enum
    Public Enum StageGimmick
        None
        SlidingFloor
        StickyMud
        HeavyFog
    End Enum
    Public Class ShadowTrap
        Public Property Bounds As RectangleF
        Public Property Behavior As TrapBehavior
        ''' <summary>
        ''' NextPulse defaults to the creation time, so a pulsing or teleporting trap acts on the
        ''' first UpdateShadowTraps after it spawns.
        ''' </summary>
        Public Property NextPulse As DateTime = DateTime.Now
        Public Property Visible As Boolean = True
    End Class
End Class
