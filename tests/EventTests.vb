''' <summary>
''' Plays scripted story events through the Game driver and checks what they change by reading the
''' form's private fields by name. Each test first plays the opening event, then sets Progress,
''' party slots or inventory directly so that a trigger's preconditions hold without playing earlier
''' chapters. Moving the hero onto a trigger tile makes ActiveEvent nonzero, and RunEvent ticks the
''' clock until it is back to zero. Repeating the same arrival afterwards shows which events fire
''' only once.
''' </summary>
Public Class EventTests
    <Fact>
    Public Sub TheVillageSceneRunsOnArrivalAndGathersTheParty()
        Using G As New Game
            G.StartPlaying()
            G.Arrive(15, 14, 8, Keys.Right)
            Assert.Equal(16, G("MapID"))
            Assert.Equal(2, G("ActiveEvent"))
            G.RunEvent()
            Assert.Equal(1, G("Progress"))
            Dim Figh As Fighter() = G("Figh")
            Assert.Equal("Ana", Figh(1).IdentificativeLabel.Trim)
            Assert.Equal(InvItemTypes.Tacet_15, Figh(1).Weapon)
            Assert.Equal(1, CType(G("Mystuff"), Inventory).Count(InvItemTypes.Iron_Salgador))
            ' After the scene the hero stands on (8, 8), and taking the same exit again leaves
            ' ActiveEvent at 0, so the scene does not replay once Progress is 1.
            Assert.True(G.Hero.At(8, 8))
            G.Arrive(15, 14, 8, Keys.Right)
            Assert.Equal(0, G("ActiveEvent"))
        End Using
    End Sub

    <Fact>
    Public Sub ThePromptTakesYOrN()
        ' Each answer gets a fresh game. PromptOK records whether Y was pressed, while Progress
        ' reaching 2 and slot 3 emptying happen for either answer.
        For Each Answer As Keys In {Keys.Y, Keys.N}
            Using G As New Game
                G.StartPlaying()
                G("Progress") = 1
                CType(G("Figh"), Fighter())(3) = CType(G("Friends"), ArrayList)(3)
                G.Arrive(83, 1, 21, Keys.Left)
                Assert.Equal(8, G("ActiveEvent"))
                G.RunEvent(Answer)
                Assert.Equal(Answer = Keys.Y, G("PromptOK"))
                Assert.Equal(2, G("Progress"))
                Assert.Null(CType(G("Figh"), Fighter())(3))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub TheDamDoorOpensOnlyWithTheKey()
        Using G As New Game
            G.StartPlaying()
            G.Place(133, 25, 17)
            G.StepHero(Keys.Up)
            Assert.Equal(18, G("ActiveEvent"))
            G.RunEvent()
            ' Without the key the event runs, but a further step up leaves the hero on (25, 16),
            ' so the way on stays shut.
            G.StepHero(Keys.Up)
            Assert.True(G.Hero.At(25, 16))
            CType(G("Mystuff"), Inventory).Add(New InvItemSlot(InvItemTypes.Gaselier_Dam_Key, 1))
            ' Stepping down and back up re-enters the trigger tile, so event 18 runs again with
            ' the key now in Mystuff. The 29 ticks after it cover the fade to map 134.
            G.StepHero(Keys.Down)
            G.StepHero(Keys.Up)
            G.RunEvent()
            G.StepHero(Keys.Up)
            G.Tick(29)
            Assert.Equal(134, G("MapID"))
            Assert.True(G.Hero.At(10, 11))
        End Using
    End Sub

    <Fact>
    Public Sub AStoryBattleStartsOnceAtItsPlace()
        Using G As New Game
            G.StartPlaying()
            G("Progress") = 3
            G.Place(96, 6, 1)
            G.StepHero(Keys.Right)
            Assert.Equal(11, G("ActiveEvent"))
            G.RunEvent()
            Assert.Equal(Dispmode.SegToBattle, G.Mode)
            ' Bit 4 of EventFlags is set as the battle starts. After the fight, leaving and
            ' re-entering the tile runs no battle, and the mode stays MapScreen.
            Assert.True(CType(G("EventFlags"), BitArray)(4))
            BattleTests.Fight(G, Dispmode.MapScreen, Keys.Enter, Keys.W)
            G.StepHero(Keys.Left)
            G.StepHero(Keys.Right)
            G.RunEvent()
            Assert.Equal(Dispmode.MapScreen, G.Mode)
        End Using
    End Sub

    <Fact>
    Public Sub TriggersHoldBackUntilTheirProgressAndFlags()
        Using G As New Game
            G.StartPlaying()
            G.Place(26, 11, 5)
            G.StepHero(Keys.Right)
            Assert.Equal(6, G("ActiveEvent"))
            G.RunEvent()
            Assert.True(G.Hero.At(11, 5))
            ' At Progress 0, event 6 keeps the hero on (11, 5). With Progress 1 the same step
            ' reaches (12, 5) and no event starts.
            G("Progress") = 1
            G.StepHero(Keys.Right)
            Assert.Equal(0, G("ActiveEvent"))
            Assert.True(G.Hero.At(12, 5))

            G.Place(48, 2, 5)
            G.StepHero(Keys.Right)
            Assert.Equal(4, G("ActiveEvent"))
            G.RunEvent()
            Assert.True(G("IsNight"))
            Assert.True(G.Hero.At(6, 5))
            ' From the same start the event runs a second time, but now it ends with the hero on
            ' (3, 5) instead of (6, 5).
            G.Place(48, 2, 5)
            G.StepHero(Keys.Right)
            G.RunEvent()
            Assert.True(G.Hero.At(3, 5))

            ' Progress 3 alone starts nothing here. In TheBriefingWithTheMetalBoxSendsThePartyOn,
            ' the same arrival with the box and a second party member starts event 12.
            G("Progress") = 3
            G.Arrive(97, 14, 2, Keys.Right)
            Assert.Equal(98, G("MapID"))
            Assert.Equal(0, G("ActiveEvent"))
        End Using
    End Sub

    <Fact>
    Public Sub TheJunctionBriefingIsGivenOnce()
        Using G As New Game
            G.StartPlaying()
            G("Progress") = 1
            G.Arrive(60, 30, 10, Keys.Right)
            Assert.Equal(10, G("ActiveEvent"))
            G.RunEvent()
            G.Arrive(60, 30, 10, Keys.Right)
            Assert.Equal(10, G("ActiveEvent"))
            ' The second arrival still raises event 10, but it clears within ten ticks without any
            ' caption, so the briefing is not shown again.
            G.Tick(10)
            Assert.Equal(0, G("ActiveEvent"))
            Assert.Null(G("Caption"))
        End Using
    End Sub

    <Fact>
    Public Sub TheBriefingWithTheMetalBoxSendsThePartyOn()
        Using G As New Game
            G.StartPlaying()
            G("Progress") = 3
            Dim Figh As Fighter() = G("Figh")
            Figh(1) = CType(G("Friends"), ArrayList)(1)
            CType(G("Mystuff"), Inventory).Add(New InvItemSlot(InvItemTypes.Metal_Box, 1))
            G.Arrive(97, 14, 2, Keys.Right)
            Assert.Equal(12, G("ActiveEvent"))
            G.RunEvent()
            G.Tick(30)
            Assert.Equal(4, G("Progress"))
            Assert.Equal(100, G("MapID"))
            Assert.Equal("Rei", Figh(1).IdentificativeLabel.Trim)
        End Using
    End Sub
End Class
