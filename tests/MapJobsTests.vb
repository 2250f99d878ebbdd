''' <summary>
''' Exercises map interactions through the Game driver: talking to occupants, opening chests, the
''' item and configuration menus, shops and a restoring tile. Hold, which ShopTests also uses,
''' fetches an occupant from the form's Occupants set and raises its Setting1 before the hero walks
''' up to it. Each test starts play, uses Place or menu keys to reach the feature, then checks
''' Caption, Mode, inventory counts and fighter stats read back from private fields. Press ends with
''' clock ticks, so each keystroke has been handled before the next assertion.
''' </summary>
Public Class TalkTests
    ' Stops the occupant at Index from wandering off while the hero walks up to it.
    Friend Shared Function Hold(ByVal G As Game, ByVal Index As Integer) As MapCursor
        Dim Occupant As MapCursor = CType(G("Occupants"), MapCursorSet)(Index, False)
        Occupant.Setting1 = 10000
        Return Occupant
    End Function

    <Fact>
    Public Sub BumpingAnNpcShowsItsLinesAndEnterPagesThem()
        Using G As New Game
            G.StartPlaying()
            G.Place(1, 4, 11)
            Dim Npc As MapCursor = Hold(G, 1)
            G.StepHero(Keys.Right)
            ' Bumping does not move the hero: it stays on (4, 11) facing right, while the held
            ' occupant turns left to face it.
            Assert.True(G.Hero.At(4, 11))
            Assert.Equal(Direction.Right_Direction, G.Hero.Heading)
            Assert.Equal(Direction.Left_Direction, Npc.Heading)
            Dim Lines As String() = G("Caption")
            Assert.Equal("Good afternoon.", Lines(0))
            ' Each Enter removes one line, so Caption shrinks by one from Lines.Length down to 1,
            ' and the last Enter clears it.
            For I As Integer = Lines.Length - 1 To 1 Step -1
                G.Press(Keys.Enter)
                Assert.Equal(I, CType(G("Caption"), String()).Length)
            Next
            G.Press(Keys.Enter)
            Assert.Null(G("Caption"))
        End Using
    End Sub
End Class

Public Class ChestTests
    <Fact>
    Public Sub AChestGivesItsItemOnce()
        Using G As New Game
            G.StartPlaying()
            G.Place(2, 2, 1)
            G.StepHero(Keys.Left)
            ' The party starts with one ration, so the chest's single ration makes 2. A second
            ' bump gives no caption, no ration and no movement.
            Assert.Equal("Obtained H Ration!", CType(G("Caption"), String())(0))
            Dim Stuff As Inventory = G("Mystuff")
            Assert.Equal(2, Stuff.Count(InvItemTypes.H_Ration))
            G.Press(Keys.Enter)
            G.StepHero(Keys.Left)
            Assert.Null(G("Caption"))
            Assert.True(G.Hero.At(2, 1))
            Assert.Equal(2, Stuff.Count(InvItemTypes.H_Ration))
        End Using
    End Sub
End Class

Public Class ItemMenuTests
    Private Shared Sub OpenMenu(ByVal G As Game)
        G.Press(Keys.Space)
        ' Twenty ticks after Space are allowed for the menu to reach ItemDisplay.
        G.Tick(20)
        Assert.Equal(Dispmode.ItemDisplay, G.Mode)
    End Sub

    <Fact>
    Public Sub ARationHealsTheChosenHeroAndIsUsedUp()
        Using G As New Game
            G.StartPlaying()
            Dim Hero As Fighter = CType(G("Figh"), Fighter())(0)
            Hero.HP = 30
            CType(G("Mystuff"), Inventory).Add(New InvItemSlot(InvItemTypes.H_Ration, 1))
            OpenMenu(G)
            ' Two Enters reach the ration, which is recorded in ItemToUse, and the third uses it
            ' on the hero. HP goes from 30 to 230, and the stock goes from 2 back to 1.
            G.Press(Keys.Enter)
            G.Press(Keys.Enter)
            Assert.Equal(InvItemTypes.H_Ration, G("ItemToUse"))
            G.Press(Keys.Enter)
            Assert.Equal(230, Hero.HP)
            Assert.Equal(1, CType(G("Mystuff"), Inventory).Count(InvItemTypes.H_Ration))
            G.Press(Keys.Left)
            G.Press(Keys.Left)
            Assert.Equal(Dispmode.MapScreen, G.Mode)
        End Using
    End Sub

    <Fact>
    Public Sub EquipmentGoesOnItsOwnerAndTheOldPieceComesBack()
        Using G As New Game
            G.StartPlaying()
            Dim Hero As Fighter = CType(G("Figh"), Fighter())(0)
            Dim Stuff As Inventory = G("Mystuff")
            Stuff.Add(New InvItemSlot(InvItemTypes.Iron_Salgador, 1))
            Stuff.Add(New InvItemSlot(InvItemTypes.Quartz_Salgador, 1))
            Stuff.Add(New InvItemSlot(InvItemTypes.Tacet_15, 1))
            Stuff.Add(New InvItemSlot(InvItemTypes.IPR_Suit, 1))
            Stuff.Add(New InvItemSlot(InvItemTypes.Accuracy_Strap, 1))
            G.Invoke("UseItem", InvItemTypes.Iron_Salgador, Hero)
            ' Putting on the second weapon returns the first to stock, so Iron_Salgador counts 1
            ' again. The worn weapon adds 11 to Offense.X over Attack.X.
            G.Invoke("UseItem", InvItemTypes.Quartz_Salgador, Hero)
            Assert.Equal(InvItemTypes.Quartz_Salgador, Hero.Weapon)
            Assert.Equal(11, Hero.Offense.X - Hero.Attack.X)
            Assert.Equal(1, Stuff.Count(InvItemTypes.Iron_Salgador))
            ' This hero does not take Tacet_15: the weapon stays and Tacet_15 stays in stock,
            ' while the worn Quartz_Salgador counts 0.
            G.Invoke("UseItem", InvItemTypes.Tacet_15, Hero)
            Assert.Equal(InvItemTypes.Quartz_Salgador, Hero.Weapon)
            Assert.Equal(1, Stuff.Count(InvItemTypes.Tacet_15))
            Assert.Equal(0, Stuff.Count(InvItemTypes.Quartz_Salgador))
            G.Invoke("UseItem", InvItemTypes.IPR_Suit, Hero)
            Assert.Equal(InvItemTypes.IPR_Suit, Hero.Armor)
            G.Invoke("UseItem", InvItemTypes.Accuracy_Strap, Hero)
            Assert.Equal(InvItemTypes.Accuracy_Strap, Hero.Strap)
            Assert.Equal(0, Stuff.Count(InvItemTypes.Accuracy_Strap))
            ' Items with nothing to put on and none in stock leave the inventory as it was, with
            ' the starting ration still at 1.
            G.Invoke("UseItem", InvItemTypes.Poison_Antidote, Hero)
            G.Invoke("UseItem", InvItemTypes.Bazooka_Shell, Hero)
            Assert.Equal(1, Stuff.Count(InvItemTypes.H_Ration))
        End Using
    End Sub

    <Fact>
    Public Sub PanelsShowAndConfigureChangesTheColours()
        Using G As New Game
            G.StartPlaying()
            OpenMenu(G)
            ' Rows 1 to 3 each open their own right panel. Left closes the first two, and the
            ' third stays open for the colour keys.
            For Row As Integer = 1 To 3
                G.Press(Keys.Down)
                G.Press(Keys.Enter)
                Assert.Equal(Row, G("ItemWindowRightPanel"))
                If Row < 3 Then G.Press(Keys.Left)
            Next
            Assert.True(G("RightPanelActive"))
            G.Press(Keys.Up)
            G.Press(Keys.Up)
            G.Press(Keys.Up)
            Dim Before As Color = G("BorderOne")
            ' Each R raises BorderOne's red by 5 and N lowers its blue by 5. SkyBrush's first
            ' gradient colour follows the new border.
            G.Press(Keys.R)
            G.Press(Keys.R)
            G.Press(Keys.N)
            Dim After As Color = G("BorderOne")
            Assert.Equal(Before.R + 10, CInt(After.R))
            Assert.Equal(Before.B - 5, CInt(After.B))
            Assert.Equal(After, CType(G("SkyBrush"), Drawing2D.LinearGradientBrush).LinearColors(0))
            ' Red stops at 255: 253 plus 5 gives 255 instead of overflowing the byte.
            G("BorderOne") = Color.FromArgb(200, 253, 0, 0)
            G.Press(Keys.R)
            Assert.Equal(Color.FromArgb(200, 255, 0, 0), G("BorderOne"))
            G.Press(Keys.Down)
            G.Press(Keys.Down)
            G.Press(Keys.Down)
            G.Press(Keys.Down)
            G.Press(Keys.G)
            ' Four rows down, G sets the selection brush's green to 65.
            Assert.Equal(65, CInt(CType(G("SelBrsh"), SolidBrush).Color.G))
            G.Press(Keys.Left)
            G.Press(Keys.Down)
            Assert.Equal(MnSelStates.Objective, CType(G("MnSelIndex"), MnSelStates))
            G.Press(Keys.Down)
            G.Press(Keys.Enter)
            Assert.Equal(Dispmode.MapScreen, G.Mode)
        End Using
    End Sub
End Class

Public Class ShopTests
    <Fact>
    Public Sub BuyingTakesUIAndStopsWhenTooDearOrFull()
        Using G As New Game
            G.StartPlaying()
            G.Place(16, 12, 14)
            TalkTests.Hold(G, 1)
            G.StepHero(Keys.Right)
            ' Walking into the held occupant on map 16 opens the shop instead of a caption.
            Assert.Equal(Dispmode.ShoppingMenu, G.Mode)
            Dim Hero As Fighter = CType(G("Figh"), Fighter())(0)
            Dim Stuff As Inventory = G("Mystuff")
            Assert.Equal(500, Hero.Auxiliary)
            G.Press(Keys.Enter)
            G.Press(Keys.Enter)
            G.Press(Keys.Enter)
            ' 500 UI at 250 each buys two rations, taking the count from 1 to 3. The third Enter
            ' is refused for lack of money.
            Assert.Equal(0, Hero.Auxiliary)
            Assert.Equal(3, Stuff.Count(InvItemTypes.H_Ration))
            Hero.Auxiliary = 100000
            Stuff.Add(New InvItemSlot(InvItemTypes.H_Ration, 97))
            G.Press(Keys.Enter)
            ' With money to spare, a stack already at 100 takes no more, and no money is charged.
            Assert.Equal(100, Stuff.Count(InvItemTypes.H_Ration))
            Assert.Equal(100000, Hero.Auxiliary)
            G.Press(Keys.Down)
            G.Press(Keys.Enter)
            Assert.Equal(1, Stuff.Count(InvItemTypes.Bazooka_Shell))
            G.Press(Keys.Down)
            G.Press(Keys.Down)
            G.Press(Keys.Down)
            G.Press(Keys.Enter)
            Assert.Equal(Dispmode.MapScreen, G.Mode)
        End Using
    End Sub

    <Fact>
    Public Sub TheHarbourShopOpensFromItsKeeper()
        Using G As New Game
            G.StartPlaying()
            G.Place(129, 3, 3)
            G.StepHero(Keys.Left)
            Assert.Equal(Dispmode.ShoppingMenu, G.Mode)
            ' The keeper's list has six items, and Left leaves the shop at once.
            Assert.Equal(6, CType(G("MerchandiseList"), InvItemTypes()).Length)
            G.Press(Keys.Left)
            Assert.Equal(Dispmode.MapScreen, G.Mode)
        End Using
    End Sub
End Class

Public Class RestorationTests
    <Fact>
    Public Sub TileFortySevenRestoresTheParty()
        Using G As New Game
            G.StartPlaying()
            Dim Hero As Fighter = CType(G("Figh"), Fighter())(0)
            Hero.HP = 20
            G.Place(0, 2, 5)
            G.StepHero(Keys.Down)
            Assert.Equal(Dispmode.Restoring, G.Mode)
            ' Stepping down onto the tile switches to Restoring, and after 17 ticks the map
            ' returns with the hero's HP back at MaxHP.
            G.Tick(17)
            Assert.Equal(Dispmode.MapScreen, G.Mode)
            Assert.Equal(Hero.MaxHP, Hero.HP)
        End Using
    End Sub
End Class
