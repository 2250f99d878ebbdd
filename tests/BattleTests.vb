''' <summary>
''' Drives the game through its battle flow by placing the hero beside the map-4 monster, stepping
''' into it, then pressing keys and ticking the clock while reading and setting internal fields by
''' name through the game's indexer. Each test calls EnterBattle first, which leaves the game on the
''' battle screen; Battlers then yields the fighter array for the test to adjust before Fight runs
''' the battle. Fight loops until a chosen display mode appears, sends keys only when a source slot
''' of 4 or lower is ready to act, and throws if that mode never comes. The hero sits in slot 1 and
''' the two enemies in slots 5 and 6.
''' </summary>
Public Class BattleTests
    ' Walks into the monster of map 4 and waits out the segue.
    Friend Shared Sub EnterBattle(ByVal G As Game)
        G.StartPlaying()
        G.Place(4, 2, 1)
        G.StepHero(Keys.Left)
        Assert.Equal(Dispmode.SegToBattle, G.Mode)
        ' Twenty ticks are enough to finish the segue, so the mode must be the battle screen
        ' afterwards.
        G.Tick(20)
        Assert.Equal(Dispmode.BattleScreen, G.Mode)
    End Sub

    Friend Shared Function Battlers(ByVal G As Game) As FighterArray
        Return G("Battlers")
    End Function

    ' Runs the battle: on the hero's turn Keys are pressed, otherwise the clock runs.
    Friend Shared Sub Fight(ByVal G As Game, ByVal Until As Dispmode, ByVal ParamArray Keys() As Keys)
        ' The 20000-tick cap makes a stalled battle fail with the exception below rather than hang
        ' the test run.
        For I As Integer = 1 To 20000
            ' A disposed form also ends the loop, because a defeat closes the game window and
            ' further ticks would act on a closed game.
            If G.Form.IsDisposed OrElse G.Mode = Until Then Return
            ' Keys go in only between animations, outside a run attempt and before the turn order
            ' has looped, so each key sequence is entered once at the start of a hero turn.
            If G.Mode = Dispmode.BattleScreen AndAlso G("CurSource") <= 4 AndAlso G("AnimCycle") = 0 AndAlso G("RunningState") = 0 AndAlso Not G("BattlersHaveLoopd") Then
                For Each K As Keys In Keys
                    G.Press(K, 0)
                Next
            End If
            G.Tick()
        Next
        Throw New Exception("The battle did not reach " & Until.ToString)
    End Sub

    <Fact>
    Public Sub ABattleWonFromTheMapPaysOutAndRemovesTheMonster()
        Using G As New Game
            EnterBattle(G)
            Dim Arr As FighterArray = Battlers(G)
            Dim Hero As Fighter = Arr.PickFighter(1)
            Assert.Equal(15, Arr.PickFighter(5).IDNumber)
            Assert.Equal(15, Arr.PickFighter(6).IDNumber)
            Dim Monster As MapCursor = G("FightingWith")
            Fight(G, Dispmode.WinBattle, Keys.Enter)
            ' The two ID-15 enemies together give 16 experience and 30 gold.
            Assert.Equal(16, G("AccumExp"))
            Assert.Equal(30, G("AccumGold"))
            Assert.Equal(530, Hero.Auxiliary)
            Assert.Equal(2, Hero.Level)
            Assert.True(Arr.HasJustLeveled(1))
            ' Without keys, Fight just ticks through the win screen until the map shows again.
            Fight(G, Dispmode.MapScreen)
            Assert.Equal(4, G("MapID"))
            Assert.False(CType(G("Occupants"), MapCursorSet).Contains(Monster))
            Assert.Null(Arr.PickFighter(5))
        End Using
    End Sub

    <Fact>
    Public Sub ALaterBattleOpensOnTheCommandMenu()
        Using G As New Game
            EnterBattle(G)
            Fight(G, Dispmode.WinBattle, Keys.Enter)
            Fight(G, Dispmode.MapScreen)
            ' The same placement and step are used a second time, and this battle must open with
            ' AttackSelMenu at -1.
            G.Place(4, 2, 1)
            G.StepHero(Keys.Left)
            G.Tick(20)
            Assert.Equal(Dispmode.BattleScreen, G.Mode)
            Assert.Equal(-1, G("AttackSelMenu"))
            ' Three Downs then Enter pick the entry that starts a run attempt, so RunningState
            ' leaves 0.
            G.Press(Keys.Down) : G.Press(Keys.Down) : G.Press(Keys.Down)
            G.Press(Keys.Enter, 0)
            Assert.NotEqual(0, G("RunningState"))
        End Using
    End Sub

    <Fact>
    Public Sub ADefeatShowsGameOverThenClosesTheGame()
        Using G As New Game
            EnterBattle(G)
            ' One HP, enemies that always hit for 50 and a hero who never hits make the defeat
            ' certain.
            Battlers(G).PickFighter(1).MaxHP = 1
            Battlers(G).PickFighter(1).HP = 1
            Battlers(G).PickFighter(5).Attack = New Derivector(50, 0, 0)
            Battlers(G).PickFighter(5).HitRatio = 65535
            Battlers(G).PickFighter(6).Attack = New Derivector(50, 0, 0)
            Battlers(G).PickFighter(6).HitRatio = 65535
            Battlers(G).PickFighter(1).HitRatio = 0
            Fight(G, Dispmode.LoseBattle, Keys.Enter, Keys.Enter)
            ' The form is still open 400 ticks after LoseBattle and the defeat counter is running;
            ' 110 more ticks close it.
            G.Tick(400)
            Assert.False(G.Form.IsDisposed)
            Assert.NotEqual(0, G("DefeatFramesPassed"))
            G.Tick(110)
            Assert.True(G.Form.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub RunningAwayEndsTheBattleUnlessABossStands()
        Using G As New Game
            EnterBattle(G)
            ' With a boss standing, the run attempt sets RunningState to 3, falls back to 0 within
            ' 40 ticks and the battle goes on.
            Battlers(G).PickFighter(5).Status = StatusEffects.Boss
            G.Press(Keys.Down) : G.Press(Keys.Down) : G.Press(Keys.Down)
            G.Press(Keys.Enter, 0)
            Assert.Equal(3, G("RunningState"))
            G.Tick(40)
            Assert.Equal(0, G("RunningState"))
            Assert.Equal(Dispmode.BattleScreen, G.Mode)
            Battlers(G).PickFighter(5).Status = 0
            ' Once Boss status is cleared, this sequence ends in a successful escape: the game
            ' still reaches WinBattle, but with no experience earned.
            Fight(G, Dispmode.WinBattle, Keys.Up, Keys.Up, Keys.Up, Keys.Down, Keys.Down, Keys.Down, Keys.Enter)
            Assert.Equal(0, G("AccumExp"))
            Fight(G, Dispmode.MapScreen)
        End Using
    End Sub

    <Fact>
    Public Sub ASkillNeedsItsMaterialAndSpendsItOnConfirm()
        Using G As New Game
            EnterBattle(G)
            Dim Stuff As Inventory = G("Mystuff")
            G.Press(Keys.Down)
            G.Press(Keys.Enter)
            ' Down then Enter opens the skill menu, which AttackSelMenu reports as 1.
            Assert.Equal(1, G("AttackSelMenu"))
            G.Press(Keys.Down)
            ' Without a Bazooka shell in the inventory, the skill cannot be selected and
            ' SkillToUse stays Nothing.
            G.Press(Keys.Enter)
            Assert.Equal(Skills.Nothing, G("SkillToUse"))
            Stuff.Add(New InvItemSlot(InvItemTypes.Bazooka_Shell, 1))
            G.Press(Keys.Enter)
            Assert.Equal(Skills.Bazooka, G("SkillToUse"))
            Dim Target As Fighter = Battlers(G).PickFighter(G("CurTarget"))
            ' Confirming spends the shell right away, and the damage appears within the next 40
            ' ticks.
            G.Press(Keys.Enter, 0)
            Assert.Equal(0, Stuff.Count(InvItemTypes.Bazooka_Shell))
            G.Tick(40)
            Assert.True(Target.HP < Target.MaxHP)
        End Using
    End Sub

    <Fact>
    Public Sub SkillsPlayOnTheirOwnSideAndFromIt()
        Using G As New Game
            EnterBattle(G)
            CType(G("Mystuff"), Inventory).Add(New InvItemSlot(InvItemTypes.Bazooka_Shell, 1))
            G.Press(Keys.Down) : G.Press(Keys.Enter) : G.Press(Keys.Down) : G.Press(Keys.Enter)
            ' Up moves the target to slot 1, the hero's own side, and the animation line from the
            ' source must still come out as a number.
            G.Press(Keys.Up)
            Assert.Equal(1, G("CurTarget"))
            G.Press(Keys.Enter, 5)
            Assert.False(Double.IsNaN(CType(G("SlopeIntercept"), Double())(0)))
        End Using
        Using G As New Game
            EnterBattle(G)
            Dim Hero As Fighter = Battlers(G).PickFighter(1), Target As Fighter = Battlers(G).PickFighter(5)
            ' Filling all eight skill slots with Drain means whatever entry is highlighted is
            ' Drain.
            For I As Integer = 0 To 7
                Hero.SkillList(I) = Skills.Drain
            Next
            G.Press(Keys.Down) : G.Press(Keys.Enter) : G.Press(Keys.Enter)
            G.Press(Keys.Enter, 110)
            Assert.True(Target.HP < Target.MaxHP)
        End Using
    End Sub

    <Fact>
    Public Sub AfterACounterTheHeroKeepsHisTarget()
        Using G As New Game
            EnterBattle(G)
            Dim Hero As Fighter = Battlers(G).PickFighter(1), Monster As Fighter = Battlers(G).PickFighter(5)
            ' Counterattack makes the monster strike back, and its 5000 HP keep it alive through
            ' the exchange. The loop waits for the hero's next ready turn.
            Monster.Status = StatusEffects.Counterattack
            Monster.MaxHP = 5000 : Monster.HP = 5000
            Hero.HitRatio = 65535 : Monster.HitRatio = 65535
            G.Press(Keys.Enter) : G.Press(Keys.Enter, 2)
            For I As Integer = 1 To 500
                If G("CurSource") = 1 AndAlso G("AnimCycle") = 0 AndAlso Not G("BattlersHaveLoopd") Then Exit For
                G.Tick()
            Next
            Assert.True(Hero.HP < Hero.MaxHP)
            ' After the counter, the hero's target is still the monster in slot 5.
            Assert.Equal(5, G("CurTarget"))
        End Using
    End Sub

    <Fact>
    Public Sub ABattleGoesOnWhenNobodyCanMove()
        Using G As New Game
            EnterBattle(G)
            ' With every fighter asleep, the battle must still reach WinBattle, since Fight would
            ' otherwise throw after its tick cap.
            For Each Slot As Integer In {1, 5, 6}
                Battlers(G).PickFighter(Slot).Status = StatusEffects.Asleep
            Next
            Fight(G, Dispmode.WinBattle, Keys.Enter, Keys.Enter)
        End Using
    End Sub

    <Fact>
    Public Sub AnItemIsUsedOnATargetInBattle()
        Using G As New Game
            EnterBattle(G)
            Dim Hero As Fighter = Battlers(G).PickFighter(1)
            Hero.HP = 10
            G.Press(Keys.Down) : G.Press(Keys.Down)
            G.Press(Keys.Enter)
            G.Press(Keys.Up) : G.Press(Keys.Up)
            G.Press(Keys.Enter)
            Assert.Equal(InvItemTypes.H_Ration, G("ItemToUse"))
            G("CurTarget") = 1
            G.Press(Keys.Enter, 15)
            ' The ration raises HP from 10 to 210 and uses up the only one.
            Assert.Equal(210, Hero.HP)
            Assert.Equal(0, CType(G("Mystuff"), Inventory).Count(InvItemTypes.H_Ration))
        End Using
    End Sub

    <Fact>
    Public Sub TurnsGoFastestFirstAndQuickActsTwice()
        Using G As New Game
            EnterBattle(G)
            Dim Arr As FighterArray = Battlers(G)
            Arr.PickFighter(5).Speed = 30
            Arr.PickFighter(6).Speed = 1
            Arr.PickFighter(1).Status = StatusEffects.Quick
            G.Invoke("ResetSpeedList")
            ' The fighter with speed 30 goes first, Quick gives the hero two turns, and speed 1
            ' puts slot 6 last, which gives {5, 1, 1, 6}.
            Assert.Equal(New Integer() {5, 1, 1, 6}, CType(G("Speedlist"), Integer()))
            Assert.Equal(1, G("GoodTeamSize"))
            Assert.Equal(2, G("EnemyTeamSize"))
        End Using
    End Sub
End Class
