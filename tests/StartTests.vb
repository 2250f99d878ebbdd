''' <summary>
''' Drives the form from start-up through walking, map changes and quitting, reading results from
''' private fields. The splash screen holds for 500 ticks, or until a key is pressed, before the map
''' and event 1 begin. StepHero's key down and up followed by five ticks moves one tile, while a
''' KeyDown with no KeyUp keeps the hero walking. Stepping onto an exit puts the form in
''' FadeToNextMap, and within 30 ticks the linked map is loaded with the hero on its arrival tile.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub IntroPlaysThenEventOneWakesTheHero()
        Using G As New Game
            Assert.Equal(New Size(560, 432), G.Form.ClientSize)
            Assert.Equal("Power II: The Island", G.Form.Text)
            Assert.Equal(Dispmode.SplashScreen, G.Mode)
            G.Tick(500)
            Assert.Equal(Dispmode.SplashScreen, G.Mode)
            G.Tick()
            ' The splash holds through 500 ticks, and the 501st brings the map with event 1
            ' active.
            Assert.Equal(Dispmode.MapScreen, G.Mode)
            Assert.Equal(1, G("ActiveEvent"))
            G.RunEvent()
            Assert.Equal(0, G("MapID"))
            Assert.True(G.Hero.At(2, 1))
            ' After event 1, Occupants holds a single cursor.
            Assert.Equal(1, CType(G("Occupants"), MapCursorSet).Count)
        End Using
    End Sub

    <Fact>
    Public Sub AnyKeySkipsTheIntro()
        Using G As New Game
            G.Tick(100)
            G.Press(Keys.A)
            Assert.Equal(Dispmode.MapScreen, G.Mode)
            Assert.Equal(1, G("ActiveEvent"))
        End Using
    End Sub
End Class

Public Class WalkTests
    <Fact>
    Public Sub ArrowsWalkShiftRunsAndWallsStop()
        Using G As New Game
            G.StartPlaying()
            G.StepHero(Keys.Down)
            Assert.True(G.Hero.At(2, 2))
            G.StepHero(Keys.Right)
            G.StepHero(Keys.Up)
            G.StepHero(Keys.Left)
            Assert.True(G.Hero.At(2, 1))
            G.StepHero(Keys.Up)
            Assert.True(G.Hero.At(2, 1))
            G.StepHero(Keys.Down, True)
            Assert.True(G.Hero.At(2, 2))
            ' A step with Shift still moves one tile, and Run is back to 0 afterwards.
            Assert.Equal(0, G("Run"))
        End Using
    End Sub

    <Fact>
    Public Sub HeldArrowKeepsWalking()
        Using G As New Game
            G.StartPlaying()
            G.Invoke("Isla_KeyDown", G.Form, New KeyEventArgs(Keys.Down))
            G.Tick(10)
            ' Ten ticks with the arrow held take the hero three tiles. After KeyUp, eight more
            ' ticks move it no further.
            Assert.True(G.Hero.At(2, 4))
            G.Invoke("Isla_KeyUp", G.Form, New KeyEventArgs(Keys.Down))
            G.Tick(8)
            Assert.True(G.Hero.At(2, 4))
        End Using
    End Sub

    <Fact>
    Public Sub AHeldRunStopsOnATileThatStartsAnEvent()
        Using G As New Game
            G.StartPlaying()
            G.Place(48, 6, 5)
            G.Invoke("Isla_KeyDown", G.Form, New KeyEventArgs(Keys.Left Or Keys.Shift))
            For I As Integer = 1 To 20
                If G("ActiveEvent") <> 0 Then Exit For
                G.Tick()
            Next
            Assert.Equal(4, G("ActiveEvent"))
            ' A held Shift-left from (6, 5) stops on (3, 5) as soon as event 4 starts there.
            Assert.True(G.Hero.At(3, 5))
        End Using
    End Sub

    <Fact>
    Public Sub OtherKeysDoNotMoveTheHero()
        Using G As New Game
            G.StartPlaying()
            ' None of these keys moves the hero or leaves the map, and S does nothing off a save
            ' point.
            For Each K As Keys In {Keys.Enter, Keys.L, Keys.C, Keys.N, Keys.S}
                G.Press(K, 5)
                Assert.True(G.Hero.At(2, 1))
                Assert.Equal(Dispmode.MapScreen, G.Mode)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub OccupantsBlockTheWay()
        Using G As New Game
            G.StartPlaying()
            G.Place(1, 4, 4)
            Dim Occupants As MapCursorSet = G("Occupants")
            Dim Npc As MapCursor = Occupants(1, False)
            G.Place(1, Npc.XLocation - 1, Npc.YLocation)
            G.StepHero(Keys.Right)
            ' The hero starts just left of the occupant, and the step right does not reach its
            ' column.
            Assert.NotEqual(Npc.XLocation, G.Hero.XLocation)
        End Using
    End Sub
End Class

Public Class MapChangeTests
    <Fact>
    Public Sub ExitsLeadToTheLinkedMapsAndBack()
        Using G As New Game
            G.StartPlaying()
            For Each D As Keys In {Keys.Down, Keys.Down, Keys.Down, Keys.Right, Keys.Right, Keys.Right, Keys.Right, Keys.Right, Keys.Right}
                G.StepHero(D)
            Next
            Assert.Equal(Dispmode.FadeToNextMap, G.Mode)
            G.Tick(30)
            Assert.Equal(Dispmode.MapScreen, G.Mode)
            Assert.Equal(1, G("MapID"))
            Assert.True(G.Hero.At(1, 4))
            Assert.Equal(9, CType(G("Map"), MapGrid).Width)
            ' Three steps down and six right from (2, 1) reach map 0's exit. Map 1 is 9 tiles wide
            ' and 17 high, and the hero arrives on (1, 4).
            Assert.Equal(17, CType(G("Map"), MapGrid).Height)
            G.StepHero(Keys.Left)
            G.Tick(30)
            Assert.Equal(0, G("MapID"))
            Assert.True(G.Hero.At(7, 4))
            G.Arrive(81, 3, 1, Keys.Up)
            Assert.Equal(79, G("MapID"))
            Assert.True(G.Hero.At(11, 6))
        End Using
    End Sub

    <Fact>
    Public Sub OverworldEdgesChainMapsWithTheirOccupants()
        Using G As New Game
            G.StartPlaying()
            G.Arrive(5, 10, 20, Keys.Up)
            Assert.Equal(4, G("MapID"))
            Assert.True(G.Hero.At(4, 7))
            G.Arrive(8, 33, 10, Keys.Right)
            Assert.Equal(24, G("MapID"))
            Assert.True(G.Hero.At(1, 10))
            G.StepHero(Keys.Left)
            G.StepHero(Keys.Left)
            G.Tick(30)
            Assert.Equal(8, G("MapID"))
            Assert.True(G.Hero.At(33, 10))
            ' Two steps left from (1, 10) lead back to map 8 on (33, 10), and the hero is again
            ' among its Occupants.
            Assert.True(CType(G("Occupants"), MapCursorSet).Contains(G.Hero))
            G("IsNight") = True
            G.Arrive(26, 33, 5, Keys.Right)
            Assert.Equal(43, G("MapID"))
            Assert.EndsWith("Sumrain.mid", CStr(G("Mapmusic")))
            ' With IsNight set before the arrival, map 43 picks Sumrain.mid, and the picture at
            ' (80, 80) is not that plain colour.
            Assert.NotEqual(Color.FromArgb(112, 160, 96), CType(G("MapPic"), Bitmap).GetPixel(80, 80))
        End Using
    End Sub
End Class

Public Class QuitTests
    <Fact>
    Public Sub QClosesTheWindowAndSilencesTheMusic()
        Using G As New Game
            G.StartPlaying()
            Dim Box As Sonic2 = G("Boombox")
            ' The player inside Boombox is read from Sonic2's private _Bbx field, so its playing
            ' state can be checked.
            Dim Player As Microsoft.DirectX.AudioVideoPlayback.Audio = GetType(Sonic2).GetField("_Bbx", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Box)
            Assert.True(Player.Playing)
            ' Press returns right after KeyDown once the form is disposed, so Q with no ticks
            ' leaves a closed window and a stopped player.
            G.Press(Keys.Q, 0)
            Assert.True(G.Form.IsDisposed)
            Assert.True(Player.Stopped)
        End Using
    End Sub
End Class
