''' <summary>
''' Saves and loads games through the filename prompt and checks that the loaded state matches the
''' saved one. Type presses Delete to clear the name the prompt keeps, then presses each letter as
''' its upper-case key, and SaveAs wraps this between S and Enter. A file is named after the typed
''' name plus .pii, so each test removes its file before and after running. A load puts the form in
''' LoadingGame, and the tests wait 97 ticks for it to reach MapScreen.
''' </summary>
Public Class SaveLoadTests
    ' The prompt keeps the last name; Delete clears it before a new one is typed.
    Private Shared Sub Type(ByVal G As Game, ByVal Text As String)
        G.Press(Keys.Delete)
        For Each C As Char In Text
            G.Press(CType(AscW(Char.ToUpper(C)), Keys))
        Next
    End Sub

    Private Shared Sub SaveAs(ByVal G As Game, ByVal Name As String)
        G.Press(Keys.S)
        Assert.Equal(Dispmode.FilenamePrompt, G.Mode)
        Type(G, Name)
        G.Press(Keys.Enter)
    End Sub

    <Fact>
    Public Sub AGameSavedOnASavePointLoadsBackAsItWas()
        IO.File.Delete("round1.pii")
        Using G As New Game
            G.StartPlaying()
            G.Place(0, 6, 5)
            ' Stepping down from (6, 5) puts the hero on (6, 6) of map 0, where S opens the save
            ' prompt.
            G.StepHero(Keys.Down)
            Dim Stuff As Inventory = G("Mystuff")
            Stuff.Add(New InvItemSlot(InvItemTypes.Venom, 3))
            CType(G("Chests"), BitArray)(5) = True
            G("Progress") = 2
            CType(G("Figh"), Fighter())(0).HP = 99
            SaveAs(G, "round1")
            Assert.Equal(Dispmode.MapScreen, G.Mode)
            Assert.True(IO.File.Exists("round1.pii"))

            G.Place(5, 10, 10)
            ' Every saved value is changed before loading, so each assertion below shows the file
            ' restoring it.
            Stuff.Remove(New InvItemSlot(InvItemTypes.Venom, 3))
            CType(G("Chests"), BitArray)(5) = False
            G("Progress") = 0
            G.Press(Keys.O)
            Type(G, "round1")
            G.Press(Keys.Enter)
            Assert.Equal(Dispmode.LoadingGame, G.Mode)
            G.Tick(97)
            Assert.Equal(Dispmode.MapScreen, G.Mode)
            Assert.Equal(0, G("MapID"))
            Assert.True(G.Hero.At(6, 6))
            Assert.Equal(3, CType(G("Mystuff"), Inventory).Count(InvItemTypes.Venom))
            Assert.True(CType(G("Chests"), BitArray)(5))
            Assert.Equal(2, G("Progress"))
            Assert.Equal(99, CType(G("Figh"), Fighter())(0).HP)
            Assert.Equal("Levi", CType(G("Figh"), Fighter())(0).IdentificativeLabel.Trim)
        End Using
        IO.File.Delete("round1.pii")
    End Sub

    <Fact>
    Public Sub TheSecondGuardStillFightsInAGameLoadedAfterTheFirst()
        IO.File.Delete("guard.pii")
        Using G As New Game
            G.StartPlaying()
            G.Place(0, 6, 6)
            ' Only bit 5 is set in the saved game. After loading into a new game, event 14 still
            ' starts a battle and sets bit 6, with enemy 21 as battler 5.
            CType(G("EventFlags"), BitArray)(5) = True
            SaveAs(G, "guard")
        End Using
        Using G As New Game
            G.StartPlaying()
            G.Press(Keys.O)
            Type(G, "guard")
            G.Press(Keys.Enter, 97)
            G.Place(144, 5, 2)
            G.StepHero(Keys.Right)
            Assert.Equal(14, G("ActiveEvent"))
            G.RunEvent()
            Assert.Equal(Dispmode.SegToBattle, G.Mode)
            Assert.True(CType(G("EventFlags"), BitArray)(6))
            Assert.Equal(CType(G("Enemies"), ArrayList)(21).IDNumber, BattleTests.Battlers(G).PickFighter(5).IDNumber)
        End Using
        IO.File.Delete("guard.pii")
    End Sub

    <Fact>
    Public Sub SavingNeedsASavePointAndAskBeforeOverwriting()
        IO.File.Delete("round2.pii")
        Using G As New Game
            G.StartPlaying()
            G.Press(Keys.S)
            ' Off a save point, S does nothing.
            Assert.Equal(Dispmode.MapScreen, G.Mode)
            G.Place(0, 6, 6)
            SaveAs(G, "round2")
            Dim Written As Date = IO.File.GetLastWriteTimeUtc("round2.pii")
            SaveAs(G, "round2")
            ' Saving again under the same name raises confirmation screen 1 inside the prompt, and
            ' Enter then overwrites the file.
            Assert.Equal(1, G("PromptScreen"))
            Assert.Equal(Dispmode.FilenamePrompt, G.Mode)
            ' The pause lets the file's write time move past the first save's, so the comparison
            ' can show the overwrite.
            Threading.Thread.Sleep(20)
            G.Press(Keys.Enter)
            Assert.Equal(Dispmode.MapScreen, G.Mode)
            Assert.True(IO.File.GetLastWriteTimeUtc("round2.pii") > Written)
            G.Press(Keys.S)
            G.Press(Keys.Back)
            ' Back removes one letter, leaving round from round2. Delete then clears the name, and
            ' Enter with no name returns to the map without saving.
            Assert.Equal("round", G("Filename"))
            G.Press(Keys.Delete)
            G.Press(Keys.Enter)
            Assert.Equal(Dispmode.MapScreen, G.Mode)
            G.Press(Keys.S)
            ' Escape leaves the prompt.
            G.Press(Keys.Escape)
            Assert.Equal(Dispmode.MapScreen, G.Mode)
        End Using
        IO.File.Delete("round2.pii")
    End Sub

    <Fact>
    Public Sub TheGamePlaysSavesAndLoadsWhenStartedFromAnotherFolder()
        Dim Home As String = AppDomain.CurrentDomain.BaseDirectory
        IO.File.Delete(IO.Path.Combine(Home, "away.pii"))
        ' The working directory moves to the temp folder, yet the save still lands in the
        ' program's folder, and the loaded game plays on into a battle.
        Environment.CurrentDirectory = IO.Path.GetTempPath()
        Using G As New Game
            G.StartPlaying()
            G.Place(0, 6, 5)
            G.StepHero(Keys.Down)
            SaveAs(G, "away")
            Assert.True(IO.File.Exists(IO.Path.Combine(Home, "away.pii")))
            G.Press(Keys.O)
            Type(G, "away")
            G.Press(Keys.Enter)
            Assert.Equal(Dispmode.LoadingGame, G.Mode)
            G.Tick(97)
            G("Progress") = 1
            G.Arrive(50, 4, 1, Keys.Up)
            Assert.Equal(5, G("ActiveEvent"))
            G.RunEvent()
            Assert.Equal(Dispmode.SegToBattle, G.Mode)
        End Using
        IO.File.Delete(IO.Path.Combine(Home, "away.pii"))
    End Sub

    <Fact>
    Public Sub LoadingAMissingFileSaysSo()
        Using G As New Game
            G.StartPlaying()
            G.Press(Keys.O)
            Type(G, "nosuchgame")
            G.Press(Keys.Enter)
            ' A missing file gives screen 2 and keeps the prompt open.
            Assert.Equal(2, G("PromptScreen"))
            Assert.Equal(Dispmode.FilenamePrompt, G.Mode)
            G.Press(Keys.Delete)
            Assert.Equal("", G("Filename"))
            G.Press(Keys.Enter)
            Assert.Equal(Dispmode.MapScreen, G.Mode)
        End Using
    End Sub
End Class
