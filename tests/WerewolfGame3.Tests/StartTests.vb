Public Class StartTests
    <Fact>
    Public Sub StartPlacesTheFirstSetShowsInstructionsAndTheGameTimerTicks()
        GameHarness.Run(Sub(h)
                            Assert.True(h.InstructionsSeen)
                            For Each placed In {("moonFragments", 6), ("shadowTraps", 3), ("werewolves", 1), ("speedBoosts", 1),
                                                ("movingPlatforms", 1), ("windZones", 1), ("fogZones", 1), ("moonlightBeams", 1),
                                                ("forestSpirits", 2), ("moonlightWisps", 3), ("golemGuardians", 1)}
                                Assert.Equal(placed.Item2, h.Count(placed.Item1))
                            Next
                            h.Pump(300)
                            Assert.True(h.Field(Of Integer)("frameCount") > 0)
                        End Sub, live:=True)
    End Sub
End Class
