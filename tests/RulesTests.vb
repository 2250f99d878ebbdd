<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MapRulesTests
    <Fact>
    Public Sub MapFileRoundTripKeepsEveryTileRowMajor()
        ' Tiles are stored row-major at index Y * Width + X. With width 3, (2, 1) is index 5,
        ' holding 6, and (0, 1) is index 3, holding 4.
        Dim Grid As New MapGrid(3, 2, 16, 16)
        Grid.FillMap(New Short() {1, 2, 3, 4, 5, 6})
        Assert.Equal(6S, Grid(2, 1))
        Assert.Equal(4S, Grid.At(0, 1))
        Dim Path As String = IO.Path.GetTempFileName()
        Grid.MapToFile(Path)
        Dim Back As New MapGrid(3, 2, 16, 16)
        Back.FillMap(Path)
        Assert.Equal(New Short() {1, 2, 3, 4, 5, 6}, {Back(0, 0), Back(1, 0), Back(2, 0), Back(0, 1), Back(1, 1), Back(2, 1)})
        ' Two values cannot fill a grid of six tiles, so FillMap throws
        ' ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() Back.FillMap(New Short() {1, 2}))
    End Sub

    <Fact>
    Public Sub CursorStopsAtBlockedTilesAndBounds()
        Dim Grid As New MapGrid(3, 3, 16, 16)
        Grid.FillMap(New Short() {0, 0, 0, 0, 0, 9, 0, 0, 0})
        Dim C As New MapCursor(1, 1, New Rectangle(0, 0, 3, 3))
        ' Tile 9 sits at index 5, which is (2, 1), and 9 is in the blocked list. Moving right from
        ' (1, 1) therefore returns 0 and leaves the cursor where it is.
        Assert.Equal(0, C.Move(Direction.Right_Direction, Grid, New Short() {2, 9}))
        Assert.True(C.At(1, 1))
        Assert.Equal(1, C.Move(Direction.Up_Direction, Grid, New Short() {2, 9}))
        Assert.Equal(0, C.Move(Direction.Up_Direction, Grid, New Short() {2, 9}))
        Assert.True(C.At(1, 0))
        Assert.Equal(Direction.Up_Direction, C.Heading)
        Dim Walker As New MapCursor(0, 1, New Rectangle(0, 0, 3, 3))
        ' Asked for two steps right from (0, 1), the walker takes one and stops before the blocked
        ' (2, 1), so the return value counts the steps taken.
        Assert.Equal(1, Walker.Move(Direction.Right_Direction, 2, Grid, New Short() {2, 9}, True))
        Assert.True(Walker.At(1, 1))
        Assert.Equal(1, Walker.Move(Direction.Down_Direction, 1, Grid, New Short() {2, 9}, True))
        Dim Others As New MapCursorSet
        Others.Add(C)
        Assert.Equal(-1, Others.CursorAtLocation(New TileLocation(2, 2)))
    End Sub

    <Fact>
    Public Sub RedrawRectanglesReachTheMapEdgeAndTheTileLeft()
        Dim Grid As New MapGrid(3, 3, 16, 16)
        ' Tile (2, 2) covers pixels 32 to 48 each way. Its redraw box starts one tile to the left
        ' at 16, runs from the top at 0, and ends at the map edge at 48.
        Assert.Equal(Rectangle.FromLTRB(16, 0, 48, 48), Grid.GetCloseRectangle(New TileLocation(2, 2)))
        Assert.Equal(Rectangle.FromLTRB(0, 0, 32, 32), Grid.GetCloseRectangle(New TileLocation(0, 1), Direction.Left_Direction))
        Dim Row As New MapGrid(5, 1, 16, 16)
        Dim Crossed As BackgroundTile() = Row.GetTilesOfLine(8, 8, 72, 8, True)
        ' Pixel x 8 lies in tile 0 and x 72 in tile 4. With True, only tiles 1 to 3, those
        ' strictly between, are returned.
        Assert.Equal(New Integer() {1, 2, 3}, Array.ConvertAll(Crossed, Function(T) T.XLocation))
    End Sub
End Class

Public Class InventoryTests
    <Fact>
    Public Sub AddStacksRemoveFloorsAndPacks()
        Dim Stuff As New Inventory
        Stuff.Add(New InvItemSlot(InvItemTypes.H_Ration, 2))
        Stuff.Add(New InvItemSlot(InvItemTypes.Venom, 1))
        Stuff.Add(New InvItemSlot(InvItemTypes.H_Ration, 3))
        ' Adding a kind already held stacks onto it, so 2 plus 3 gives 5 rations.
        Assert.Equal(5, Stuff.Count(InvItemTypes.H_Ration))
        Assert.True(Stuff.Has(New InvItemSlot(InvItemTypes.H_Ration, 5), False))
        Assert.False(Stuff.Has(New InvItemSlot(InvItemTypes.H_Ration, 6), False))
        Stuff.Remove(New InvItemSlot(InvItemTypes.H_Ration, 9))
        ' Removing 9 of 5 stops at 0, and the emptied slot is packed away: Venom moves to slot 0
        ' and slot 1 holds 0.
        Assert.Equal(0, Stuff.Count(InvItemTypes.H_Ration))
        Assert.Equal(InvItemTypes.Venom, Stuff(0).Item)
        Assert.Equal(0, Stuff(1).Quantity)
        ' With True, Has also takes the quantity, so Venom drops from 1 to 0.
        Assert.True(Stuff.Has(New InvItemSlot(InvItemTypes.Venom, 1), True))
        Assert.Equal(0, Stuff.Count(InvItemTypes.Venom))
        Assert.False(Stuff.Has(New InvItemSlot(InvItemTypes.NoItem, 0), False))
        Stuff(0) = New InvItemSlot(InvItemTypes.Venom, 5)
        Stuff(1) = New InvItemSlot(InvItemTypes.Venom, 5)
        Assert.True(Stuff.Has(New InvItemSlot(InvItemTypes.Venom, 2), True))
        ' With two stacks of 5, taking 2 comes out of slot 1 and leaves 3 there.
        Assert.Equal(3, Stuff(1).Quantity)
    End Sub

    <Fact>
    Public Sub QuantityIsHeldInOneByte()
        Dim Stuff As New Inventory
        Stuff.Add(New InvItemSlot(InvItemTypes.H_Ration, 200))
        Stuff.Add(New InvItemSlot(InvItemTypes.H_Ration, 200))
        ' 200 plus 200 stops at 255, the largest value a byte holds.
        Assert.Equal(255, Stuff.Count(InvItemTypes.H_Ration))
    End Sub

    <Fact>
    Public Sub AFullInventoryTakesNoNewKind()
        Dim Stuff As New Inventory
        For I As Integer = 0 To Inventory.SLOTCOUNTEX
            Stuff(I) = New InvItemSlot(InvItemTypes.Venom, 1)
        Next
        Stuff.Add(New InvItemSlot(InvItemTypes.H_Ration, 1))
        Assert.Equal(0, Stuff.Count(InvItemTypes.H_Ration))
        Stuff.Add(New InvItemSlot(InvItemTypes.Venom, 1))
        ' When every slot is filled, a new kind is refused, but a kind already held still stacks.
        ' Count then reads 2, not a sum over every Venom slot.
        Assert.Equal(2, Stuff.Count(InvItemTypes.Venom))
    End Sub
End Class

Public Class FighterTests
    ''' <summary>
    ''' Builds a test fighter from the given HP, Attack.X and hit value. Every other argument is
    ''' fixed, so tests differ only in these.
    ''' </summary>
    Friend Shared Function NewFighter(ByVal HP As Integer, ByVal Atk As Integer, Optional ByVal Hit As Integer = 65535) As Fighter
        Return New Fighter(1, HP, New Derivector(Atk, 0, 0), New DerivectorF(1, 0, 0), New Derivector(0, 0, 0), New DerivectorF(0, 0, 0), _
            Hit, 0, 0, 0, 4, 0, 0, 0, New Derivector(10, 5, 0), "Test".ToCharArray, 1, True, 0, 5, New Integer(7) {}, 0, New Byte(5) {}, New Byte(31) {})
    End Function

    <Fact>
    Public Sub HitsLandAndDamageStaysInItsRange()
        Dim R As New Random(7)
        Dim A As Fighter = NewFighter(100, 5), T As Fighter = NewFighter(1000, 1)
        For I As Integer = 1 To 50
            Assert.False(A.NextHitAttemptFails(T, R))
            Dim Before As Integer = T.HP
            A.AttackFighter(T, R, 1, 1)
            ' With hit 65535, every one of the 50 attempts lands, and each blow takes 1 to 36 HP.
            Assert.InRange(Before - T.HP, 1, 36)
        Next
        Dim Blind As Fighter = NewFighter(100, 5, 0)
        Dim Dodged As Integer
        AddHandler T.DodgedAttack, Sub() Dodged += 1
        Assert.True(Blind.NextHitAttemptFails(T, R))
        ' With hit 0 the attempt fails and the target raises DodgedAttack once. Dizziness does not
        ' make the attempt land.
        Assert.Equal(1, Dodged)
        Blind.Status = StatusEffects.Dizziness
        Assert.True(Blind.NextHitAttemptFails(T, R))
    End Sub

    <Fact>
    Public Sub AnElementHitsAtTheTargetsOwnDefence()
        Dim T As Fighter = NewFighter(1000, 1)
        T.ElemDef = New Byte() {128, 128, 128, 128, 128, 128}
        NewFighter(100, 5).AtkNonPhysical(T, New Random(1), 1, 1, ElementAttack.Fire)
        Assert.InRange(T.HP, 1, 999)
    End Sub

    <Fact>
    Public Sub KnockOutAndLowHPRaiseTheirEventsOnce()
        Dim F As Fighter = NewFighter(100, 5)
        Dim Low, KO As Integer
        AddHandler F.HPLow, Sub() Low += 1
        AddHandler F.KOd, Sub() KO += 1
        F.HP = 15 : F.HP = 10
        Assert.Equal(1, Low)
        F.HP = -5 : F.HP = -9
        Assert.Equal(1, KO)
        Assert.True(F.KnockedOut)
        F.HP = 50
        ' Two drops below zero raise KOd only once. Once the fighter is knocked out, setting HP to
        ' 50 still reads 0.
        Assert.Equal(0, F.HP)
    End Sub

    <Fact>
    Public Sub ExperienceLevelsUpAndCarriesTheRest()
        Dim F As Fighter = NewFighter(100, 5)
        Dim Ups As Integer
        AddHandler F.LevelUp, Sub() Ups += 1
        Assert.Equal(4, F.AddExperience(6))
        Assert.Equal(0, Ups)
        F.HP = 20
        ' Adding 6 points returns 4 with no level gained. Adding 8 more raises one level and
        ' returns 11, and that level lifts Attack.X from 5 to 6 and MaxHP from 100 to 110.
        Assert.Equal(11, F.AddExperience(8))
        Assert.Equal(1, Ups)
        Assert.Equal(2, F.Level)
        Assert.Equal(6, F.Attack.X)
        Assert.Equal(110, F.MaxHP)
    End Sub
End Class

Public Class FighterArrayTests
    <Fact>
    Public Sub EventsReportTheOneBasedSlotAndStopWhenDetached()
        Dim Arr As New FighterArray(3)
        Dim F As Fighter = FighterTests.NewFighter(100, 5)
        Dim Seen As New List(Of Integer)
        AddHandler Arr.KOd, Sub(s, e) Seen.Add(e.Index)
        AddHandler Arr.HPChanged, Sub(s, e) Seen.Add(-e.Index)
        AddHandler Arr.DodgedAttack, Sub(s, e) Seen.Add(10 * e.Index)
        Arr.PickFighter(2) = F
        Arr.PickFighter(2) = F
        F.HP = 0
        F.MissMe()
        ' Assigning the same fighter twice hooks it only once. Each event carries slot 2: KOd as
        ' 2, HPChanged as -2 and DodgedAttack as 20.
        Assert.Equal(New Integer() {2, -2, 20}, Seen.ToArray)
        Arr.PickFighter(2) = Nothing
        F.MissMe()
        Arr.PickFighter(2) = F
        Arr.PickFighter(2) = FighterTests.NewFighter(100, 5)
        F.MissMe()
        ' Clearing the slot, or putting another fighter in it, unhooks the old fighter, so its
        ' later misses add nothing.
        Assert.Equal(3, Seen.Count)
    End Sub
End Class

Public Class PriceTests
    <Fact>
    Public Sub ListedItemsCostTheirPriceAndOthersNothing()
        Using G As New Game
            Assert.Equal(250, G.Invoke("GetItemUnivCost", InvItemTypes.H_Ration))
            Assert.Equal(0, G.Invoke("GetItemUnivCost", InvItemTypes.Gaselier_Dam_Key))
            ' Prices come from the form without starting play: a ration costs 250, while a key or
            ' NoItem costs 0.
            Assert.Equal(0, G.Invoke("GetItemUnivCost", InvItemTypes.NoItem))
        End Using
    End Sub
End Class

Public Class CriticalTests
    <Fact>
    Public Sub AboutOneHitInEightIsCriticalAndHitsHarder()
        Dim R As New Random(3)
        Dim A As Fighter = FighterTests.NewFighter(100, 5)
        Dim Crits As Integer
        For I As Integer = 1 To 800
            Dim T As Fighter = FighterTests.NewFighter(1000, 1)
            Dim WasCritical As Boolean = False
            AddHandler T.CriticalHit, Sub() WasCritical = True
            A.AttackFighter(T, R, 1, 1)
            If WasCritical Then
                Crits += 1
                ' A fresh target each round lets its own CriticalHit mark the blow. Critical blows
                ' take 2 to 34 HP and others take 1 to 19.
                Assert.InRange(1000 - T.HP, 2, 34)
            Else
                Assert.InRange(1000 - T.HP, 1, 19)
            End If
        Next
        ' 800 rounds give 60 to 150 criticals, around the 100 that one in eight would give.
        Assert.InRange(Crits, 60, 150)
    End Sub
End Class
