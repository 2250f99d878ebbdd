Imports System.Collections
Imports Microsoft.DirectX.AudioVideoPlayback
Namespace Island
Partial Public Class Isla
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills battle slots 1 to 10 for BattleNumber, orders turns and opens the battle screen. Slots
    ''' 1 to 4 always hold the heroes, and slots 5 and up hold the enemies.
    ''' </summary>
    Private Sub SwitchToBattleMode(ByVal BattleNumber As Integer)
        ' The per-battle totals and menu position start at zero, so nothing carries over from the
        ' previous battle.
        MnSelIndex = 0
        AccumExp = 0
        AccumGold = 0

        'set up the party of 4 main guys
        Battlers.SetPoint(1, 420, 146)
        ' Each hero sits 24 to the right and 50 below the one before, running from (420,146) to
        ' (492,296).
        Battlers.SetPoint(2, 444, 196)
        ' Slot numbers 1 to 4 mean the hero side throughout battle. The enemy turn code treats
        ' CurSource <= 4 as a hero, and it picks hero targets only from slots 1 to 4.
        Battlers.SetPoint(3, 468, 246)
        Battlers.SetPoint(4, 492, 296)
        ' Heroes are set from Figh itself without Clone, unlike the enemies below.
        Battlers.PickFighter(1) = Figh(0)
        ' Figh is zero-based while slots start at 1, so slot n takes Figh(n - 1).
        Battlers.PickFighter(2) = Figh(1)
        Battlers.PickFighter(3) = Figh(2)
        Battlers.PickFighter(4) = Figh(3)
        ' Victory and both team sizes are reset before the new group is placed. That way a
        ' finished battle's outcome and counts do not leak into this one.
        Victory = False
        ' Both counts stay 0 for the rest of this method. The enemy turn draws targets with
        ' Ri.Next(GoodTeamSize) and Ri.Next(EnemyTeamSize), then counts down through living
        ' fighters. So these totals must hold the living counts before any enemy acts.
        GoodTeamSize = 0
        EnemyTeamSize = 0

        ' All six enemy slots are cleared first because most Cases fill only some of them. Without
        ' this, a smaller group would keep the extra enemies from the last battle.
        Battlers.PickFighter(5) = Nothing
        Battlers.PickFighter(6) = Nothing
        Battlers.PickFighter(7) = Nothing
        Battlers.PickFighter(8) = Nothing
        Battlers.PickFighter(9) = Nothing
        ' Slot 10 is the last enemy slot. The enemy-side target scan walks slots 5 to 10 and skips
        ' any slot that is Nothing, so clearing a slot to Nothing takes it out of play.
        Battlers.PickFighter(10) = Nothing
        ' A BattleNumber outside 0 to 57 matches no Case, so slots 5 to 10 all stay Nothing.
        Select Case BattleNumber
            ' The Cases run from 57 down to 0. Each value is a distinct constant, so the order of
            ' the list does not change which Case matches. Every Case fills consecutive slots
            ' starting at 5 with no gaps, so the higher slots it does not use keep the Nothing set
            ' above.
            Case 57
                ' Every slot takes the result of Clone, not the shared Enemies entry, even when
                ' the same template fills several slots.
                Battlers.PickFighter(5) = CType(Enemies(21), Fighter).Clone
                ' SetPoint gives the top-left corner where a fighter is drawn. Battlers(i) returns
                ' this X and Yof(i) this Y, and the enemy's Monstrects size extends from that
                ' corner. Every enemy X in this method lies between 40 and 290, to the left of the
                ' heroes at 420 and beyond.
                Battlers.SetPoint(5, 270, 180)
                Battlers.PickFighter(6) = CType(Enemies(21), Fighter).Clone
                Battlers.SetPoint(6, 270, 220)
                ' Battle 57 stacks two copies of Enemies(21) 40 apart at x 270 and puts one
                ' Enemies(22) far to the left at (70,170).
                Battlers.PickFighter(7) = CType(Enemies(22), Fighter).Clone
                Battlers.SetPoint(7, 70, 170)
            Case 56
                ' Battle 56 forms two columns. Enemies(21) sits at x 80 (y 180 and 250) and
                ' Enemies(16) at x 180 (y 160 and 230), with each pair 70 apart.
                Battlers.PickFighter(5) = CType(Enemies(21), Fighter).Clone
                Battlers.SetPoint(5, 80, 180)
                Battlers.PickFighter(6) = CType(Enemies(16), Fighter).Clone
                Battlers.SetPoint(6, 180, 160)
                Battlers.PickFighter(7) = CType(Enemies(21), Fighter).Clone
                Battlers.SetPoint(7, 80, 250)
                Battlers.PickFighter(8) = CType(Enemies(16), Fighter).Clone
                Battlers.SetPoint(8, 180, 230)
            Case 55
                ' Battle 55 uses the same two templates as battle 56 but only one of each, at
                ' (80,200) and (180,180).
                Battlers.PickFighter(5) = CType(Enemies(21), Fighter).Clone
                Battlers.SetPoint(5, 80, 200)
                Battlers.PickFighter(6) = CType(Enemies(16), Fighter).Clone
                Battlers.SetPoint(6, 180, 180)
            Case 54
                ' Battles 54 and 53 share one layout: slot 5 at (130,160) and a column of three
                ' Enemies(12) at x 60, y 140, 170 and 200. Only slot 5's template differs,
                ' Enemies(13) here and Enemies(20) in battle 53.
                Battlers.PickFighter(5) = CType(Enemies(13), Fighter).Clone
                Battlers.SetPoint(5, 130, 160)
                Battlers.PickFighter(6) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(6, 60, 140)
                Battlers.PickFighter(7) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(7, 60, 170)
                Battlers.PickFighter(8) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(8, 60, 200)
            Case 53
                Battlers.PickFighter(5) = CType(Enemies(20), Fighter).Clone
                Battlers.SetPoint(5, 130, 160)
                Battlers.PickFighter(6) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(6, 60, 140)
                Battlers.PickFighter(7) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(7, 60, 170)
                Battlers.PickFighter(8) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(8, 60, 200)
            Case 52
                ' Battle 52 puts two Enemies(20) 60 apart on y 200. Battle 34 uses the same two
                ' points with Enemies(13).
                Battlers.PickFighter(5) = CType(Enemies(20), Fighter).Clone
                Battlers.SetPoint(5, 130, 200)
                Battlers.PickFighter(6) = CType(Enemies(20), Fighter).Clone
                Battlers.SetPoint(6, 190, 200)
            Case 51
                ' Battle 51 steps 60 right and 40 down per slot: (80,150), (140,190) and
                ' (200,230). Battle 33 repeats these points with Enemies(13).
                Battlers.PickFighter(5) = CType(Enemies(20), Fighter).Clone
                Battlers.SetPoint(5, 80, 150)
                Battlers.PickFighter(6) = CType(Enemies(20), Fighter).Clone
                Battlers.SetPoint(6, 140, 190)
                Battlers.PickFighter(7) = CType(Enemies(20), Fighter).Clone
                Battlers.SetPoint(7, 200, 230)
            Case 50
                ' Battle 50 puts Enemies(19) alone at (200,100), above a row of three Enemies(8)
                ' on y 200. The row fills right to left: slot 6 at x 250, slot 7 at 200 and slot 8
                ' at 150.
                Battlers.PickFighter(5) = CType(Enemies(19), Fighter).Clone
                Battlers.SetPoint(5, 200, 100)
                Battlers.PickFighter(6) = CType(Enemies(8), Fighter).Clone
                Battlers.SetPoint(6, 250, 200)
                Battlers.PickFighter(7) = CType(Enemies(8), Fighter).Clone
                Battlers.SetPoint(7, 200, 200)
                Battlers.PickFighter(8) = CType(Enemies(8), Fighter).Clone
                Battlers.SetPoint(8, 150, 200)
            Case 49
                Battlers.PickFighter(5) = CType(Enemies(19), Fighter).Clone
                Battlers.SetPoint(5, 100, 200)
            Case 48
                Battlers.PickFighter(5) = CType(Enemies(17), Fighter).Clone
                Battlers.SetPoint(5, 190, 190)
                Battlers.PickFighter(6) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(6, 240, 210)
                Battlers.PickFighter(7) = CType(Enemies(16), Fighter).Clone
                Battlers.SetPoint(7, 110, 220)
            Case 47
                ' Battles 47, 45 and 43 each stack two copies of one template in a column. Battle
                ' 47 uses x 150 with a 100 gap, battle 45 uses x 170 with a 100 gap, and battle 43
                ' uses x 170 with an 80 gap.
                Battlers.PickFighter(5) = CType(Enemies(17), Fighter).Clone
                Battlers.SetPoint(5, 150, 170)
                Battlers.PickFighter(6) = CType(Enemies(17), Fighter).Clone
                Battlers.SetPoint(6, 150, 270)
            Case 46
                ' Battle 46 sets Enemies(18) at (170,220) beside a column of three Enemies(12) at
                ' x 240, spaced 40 apart from y 190 to 270.
                Battlers.PickFighter(5) = CType(Enemies(18), Fighter).Clone
                Battlers.SetPoint(5, 170, 220)
                Battlers.PickFighter(6) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(6, 240, 190)
                Battlers.PickFighter(7) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(7, 240, 230)
                Battlers.PickFighter(8) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(8, 240, 270)
            Case 45
                Battlers.PickFighter(5) = CType(Enemies(18), Fighter).Clone
                Battlers.SetPoint(5, 170, 180)
                Battlers.PickFighter(6) = CType(Enemies(18), Fighter).Clone
                Battlers.SetPoint(6, 170, 280)
            Case 44
                ' This is the only layout besides battle 32 that fills all six enemy slots. It
                ' sets two rows of three, 50 apart across at y 236 and y 156.
                Battlers.PickFighter(5) = CType(Enemies(15), Fighter).Clone
                Battlers.SetPoint(5, 140, 236)
                Battlers.PickFighter(6) = CType(Enemies(15), Fighter).Clone
                Battlers.SetPoint(6, 190, 236)
                Battlers.PickFighter(7) = CType(Enemies(15), Fighter).Clone
                Battlers.SetPoint(7, 240, 236)
                Battlers.PickFighter(8) = CType(Enemies(15), Fighter).Clone
                ' The back row reuses the front row's X values 80 pixels higher, so slot 8 sits
                ' straight above slot 5, slot 9 above 6 and slot 10 above 7.
                Battlers.SetPoint(8, 140, 156)
                Battlers.PickFighter(9) = CType(Enemies(15), Fighter).Clone
                Battlers.SetPoint(9, 190, 156)
                Battlers.PickFighter(10) = CType(Enemies(15), Fighter).Clone
                Battlers.SetPoint(10, 240, 156)
            Case 43
                Battlers.PickFighter(5) = CType(Enemies(16), Fighter).Clone
                Battlers.SetPoint(5, 170, 160)
                Battlers.PickFighter(6) = CType(Enemies(16), Fighter).Clone
                Battlers.SetPoint(6, 170, 240)
            Case 42
                ' Battle 42 spaces five Enemies(14) 40 apart from x 60 to 220, with Y rocking
                ' through 128, 132, 128, 124 and 128.
                Battlers.PickFighter(5) = CType(Enemies(14), Fighter).Clone
                Battlers.SetPoint(5, 60, 128)
                Battlers.PickFighter(6) = CType(Enemies(14), Fighter).Clone
                Battlers.SetPoint(6, 100, 132)
                Battlers.PickFighter(7) = CType(Enemies(14), Fighter).Clone
                Battlers.SetPoint(7, 140, 128)
                Battlers.PickFighter(8) = CType(Enemies(14), Fighter).Clone
                Battlers.SetPoint(8, 180, 124)
                Battlers.PickFighter(9) = CType(Enemies(14), Fighter).Clone
                Battlers.SetPoint(9, 220, 128)
            Case 41
                ' Battle 41 is a row at y 200 with x 40, 120 and 200, each 80 apart. Enemies(18)
                ' sits at both ends and Enemies(17) between them.
                Battlers.PickFighter(5) = CType(Enemies(18), Fighter).Clone
                Battlers.SetPoint(5, 40, 200)
                Battlers.PickFighter(6) = CType(Enemies(17), Fighter).Clone
                Battlers.SetPoint(6, 120, 200)
                Battlers.PickFighter(7) = CType(Enemies(18), Fighter).Clone
                Battlers.SetPoint(7, 200, 200)
            Case 40
                ' Battle 40 puts Enemies(15) at (140,160) over a row of three Enemies(9) at y 240,
                ' x 100, 150 and 200.
                Battlers.PickFighter(5) = CType(Enemies(15), Fighter).Clone
                Battlers.SetPoint(5, 140, 160)
                Battlers.PickFighter(6) = CType(Enemies(9), Fighter).Clone
                Battlers.SetPoint(6, 100, 240)
                Battlers.PickFighter(7) = CType(Enemies(9), Fighter).Clone
                Battlers.SetPoint(7, 150, 240)
                Battlers.PickFighter(8) = CType(Enemies(9), Fighter).Clone
                Battlers.SetPoint(8, 200, 240)
            Case 39
                Battlers.PickFighter(5) = CType(Enemies(16), Fighter).Clone
                Battlers.SetPoint(5, 60, 240)
            Case 38
                ' Battle 38 is symmetric about x 140. Enemies(15) sits at (140,256), with two
                ' Enemies(7) on y 178, 60 to either side at x 80 and 200.
                Battlers.PickFighter(5) = CType(Enemies(15), Fighter).Clone
                Battlers.SetPoint(5, 140, 256)
                Battlers.PickFighter(6) = CType(Enemies(7), Fighter).Clone
                Battlers.SetPoint(6, 80, 178)
                Battlers.PickFighter(7) = CType(Enemies(7), Fighter).Clone
                Battlers.SetPoint(7, 200, 178)
            Case 37
                ' Battle 37 is the front row of battle 44 on its own: three Enemies(15) at y 236,
                ' x 140, 190 and 240.
                Battlers.PickFighter(5) = CType(Enemies(15), Fighter).Clone
                Battlers.SetPoint(5, 140, 236)
                Battlers.PickFighter(6) = CType(Enemies(15), Fighter).Clone
                Battlers.SetPoint(6, 190, 236)
                Battlers.PickFighter(7) = CType(Enemies(15), Fighter).Clone
                Battlers.SetPoint(7, 240, 236)
            Case 36
                ' Battle 36 sets four Enemies(0) in a diamond around (140,200): left (80,200), top
                ' (140,170), bottom (140,230) and right (200,200). Enemies(14) sits at (120,128)
                ' above them.
                Battlers.PickFighter(5) = CType(Enemies(14), Fighter).Clone
                Battlers.SetPoint(5, 120, 128)
                Battlers.PickFighter(6) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(6, 80, 200)
                Battlers.PickFighter(7) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(7, 140, 170)
                Battlers.PickFighter(8) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(8, 140, 230)
                Battlers.PickFighter(9) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(9, 200, 200)
            Case 35
                Battlers.PickFighter(5) = CType(Enemies(14), Fighter).Clone
                Battlers.SetPoint(5, 150, 130)
                Battlers.PickFighter(6) = CType(Enemies(4), Fighter).Clone
                Battlers.SetPoint(6, 120, 220)
                Battlers.PickFighter(7) = CType(Enemies(4), Fighter).Clone
                Battlers.SetPoint(7, 200, 230)
            Case 34
                Battlers.PickFighter(5) = CType(Enemies(13), Fighter).Clone
                Battlers.SetPoint(5, 130, 200)
                Battlers.PickFighter(6) = CType(Enemies(13), Fighter).Clone
                Battlers.SetPoint(6, 190, 200)
            Case 33
                Battlers.PickFighter(5) = CType(Enemies(13), Fighter).Clone
                Battlers.SetPoint(5, 80, 150)
                Battlers.PickFighter(6) = CType(Enemies(13), Fighter).Clone
                Battlers.SetPoint(6, 140, 190)
                Battlers.PickFighter(7) = CType(Enemies(13), Fighter).Clone
                Battlers.SetPoint(7, 200, 230)
            Case 32
                ' Six copies of Enemies(12) form a ring around (200,222), using x 176, 200 and 224
                ' and y 180 to 246.
                Battlers.PickFighter(5) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(5, 200, 180)
                Battlers.PickFighter(6) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(6, 176, 198)
                Battlers.PickFighter(7) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(7, 176, 228)
                Battlers.PickFighter(8) = CType(Enemies(12), Fighter).Clone
                ' Slots 5 and 8 lie on the axis x 200. Slots 6 and 7 at x 176 mirror slots 10 and
                ' 9 at x 224, each 24 to one side.
                Battlers.SetPoint(8, 200, 246)
                Battlers.PickFighter(9) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(9, 224, 228)
                Battlers.PickFighter(10) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(10, 224, 198)
            Case 31
                ' Battle 31 is a 2 by 2 grid of Enemies(12), 60 apart both ways, from (140,190) to
                ' (200,250).
                Battlers.PickFighter(5) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(5, 140, 190)
                Battlers.PickFighter(6) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(6, 140, 250)
                Battlers.PickFighter(7) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(7, 200, 190)
                Battlers.PickFighter(8) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(8, 200, 250)
            Case 30
                ' Slot 5 at (180,180) sits straight above the middle of the row below it, slot 7
                ' at (180,216).
                Battlers.PickFighter(5) = CType(Enemies(6), Fighter).Clone
                Battlers.SetPoint(5, 180, 180)
                Battlers.PickFighter(6) = CType(Enemies(1), Fighter).Clone
                ' A row of three at y 216, spaced 50 apart at x 130, 180 and 230. Battle 22 uses
                ' the same row.
                Battlers.SetPoint(6, 130, 216)
                Battlers.PickFighter(7) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(7, 180, 216)
                Battlers.PickFighter(8) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(8, 230, 216)
            Case 29
                ' Battle 29 uses four slots and three templates: two Enemies(11) stacked at x 208,
                ' Enemies(0) at (170,220) and Enemies(9) farther left at (88,240).
                Battlers.PickFighter(5) = CType(Enemies(11), Fighter).Clone
                Battlers.SetPoint(5, 208, 170)
                Battlers.PickFighter(6) = CType(Enemies(11), Fighter).Clone
                Battlers.SetPoint(6, 208, 220)
                Battlers.PickFighter(7) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(7, 170, 220)
                Battlers.PickFighter(8) = CType(Enemies(9), Fighter).Clone
                Battlers.SetPoint(8, 88, 240)
            Case 28
                ' Battle 28 steps 30 right and 30 down per slot, from (150,200) to (210,260), with
                ' a different template in each slot.
                Battlers.PickFighter(5) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(5, 150, 200)
                Battlers.PickFighter(6) = CType(Enemies(4), Fighter).Clone
                Battlers.SetPoint(6, 180, 230)
                Battlers.PickFighter(7) = CType(Enemies(8), Fighter).Clone
                Battlers.SetPoint(7, 210, 260)
            Case 27
                ' Battle 27 uses the same three points as battle 2, (175,220), (200,270) and
                ' (150,270). It puts Enemies(12) in slots 6 and 7 where battle 2 has Enemies(0).
                Battlers.PickFighter(5) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(5, 175, 220)
                Battlers.PickFighter(6) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(6, 200, 270)
                Battlers.PickFighter(7) = CType(Enemies(12), Fighter).Clone
                Battlers.SetPoint(7, 150, 270)
            Case 26
                Battlers.PickFighter(5) = CType(Enemies(11), Fighter).Clone
                Battlers.SetPoint(5, 160, 240)
                Battlers.PickFighter(6) = CType(Enemies(9), Fighter).Clone
                Battlers.SetPoint(6, 200, 240)
                Battlers.PickFighter(7) = CType(Enemies(7), Fighter).Clone
                Battlers.SetPoint(7, 250, 170)
            Case 25
                Battlers.PickFighter(5) = CType(Enemies(10), Fighter).Clone
                Battlers.SetPoint(5, 240, 300)
            Case 24
                Battlers.PickFighter(5) = CType(Enemies(8), Fighter).Clone
                Battlers.SetPoint(5, 140, 230)
                Battlers.PickFighter(6) = CType(Enemies(8), Fighter).Clone
                Battlers.SetPoint(6, 210, 230)
            Case 23
                ' Battle 23 places three Enemies(8) in a triangle: two at x 140 (y 160 and 220)
                ' and one at (200,190), level with the midpoint between them.
                Battlers.PickFighter(5) = CType(Enemies(8), Fighter).Clone
                Battlers.SetPoint(5, 140, 160)
                Battlers.PickFighter(6) = CType(Enemies(8), Fighter).Clone
                Battlers.SetPoint(6, 200, 190)
                Battlers.PickFighter(7) = CType(Enemies(8), Fighter).Clone
                Battlers.SetPoint(7, 140, 220)
            Case 22
                ' Battle 22 matches battle 30 point for point. Only slot 5 differs, Enemies(10)
                ' here and Enemies(6) there.
                Battlers.PickFighter(5) = CType(Enemies(10), Fighter).Clone
                Battlers.SetPoint(5, 180, 180)
                Battlers.PickFighter(6) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(6, 130, 216)
                Battlers.PickFighter(7) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(7, 180, 216)
                Battlers.PickFighter(8) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(8, 230, 216)
            Case 21
                Battlers.PickFighter(5) = CType(Enemies(6), Fighter).Clone
                Battlers.SetPoint(5, 220, 160)
                Battlers.PickFighter(6) = CType(Enemies(6), Fighter).Clone
                Battlers.SetPoint(6, 180, 240)
            Case 20
                Battlers.PickFighter(5) = CType(Enemies(3), Fighter).Clone
                Battlers.SetPoint(5, 100, 160)
                Battlers.PickFighter(6) = CType(Enemies(7), Fighter).Clone
                Battlers.SetPoint(6, 190, 180)
            Case 19
                ' Battle 19 sets three Enemies(0) in a shallow arc at x 190, 195 and 190, running
                ' down y 160 to 220. Enemies(7) sits at (160,190), level with the middle one.
                Battlers.PickFighter(5) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(5, 190, 160)
                Battlers.PickFighter(6) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(6, 195, 190)
                Battlers.PickFighter(7) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(7, 190, 220)
                Battlers.PickFighter(8) = CType(Enemies(7), Fighter).Clone
                Battlers.SetPoint(8, 160, 190)
            Case 18
                Battlers.PickFighter(5) = CType(Enemies(2), Fighter).Clone
                Battlers.SetPoint(5, 120, 180)
                Battlers.PickFighter(6) = CType(Enemies(2), Fighter).Clone
                Battlers.SetPoint(6, 190, 220)
                Battlers.PickFighter(7) = CType(Enemies(2), Fighter).Clone
                Battlers.SetPoint(7, 160, 260)
            Case 17
                ' Battle 17 places two Enemies(10) side by side on y 230, 40 apart.
                Battlers.PickFighter(5) = CType(Enemies(10), Fighter).Clone
                Battlers.SetPoint(5, 80, 230)
                Battlers.PickFighter(6) = CType(Enemies(10), Fighter).Clone
                Battlers.SetPoint(6, 120, 230)
            Case 16
                ' Battle 16 is a chevron of three Enemies(7), with the middle one 20 to the right
                ' at (180,210).
                Battlers.PickFighter(5) = CType(Enemies(7), Fighter).Clone
                Battlers.SetPoint(5, 160, 180)
                Battlers.PickFighter(6) = CType(Enemies(7), Fighter).Clone
                Battlers.SetPoint(6, 180, 210)
                Battlers.PickFighter(7) = CType(Enemies(7), Fighter).Clone
                Battlers.SetPoint(7, 160, 240)
            Case 15
                Battlers.PickFighter(5) = CType(Enemies(6), Fighter).Clone
                Battlers.SetPoint(5, 120, 240)
            Case 14
                Battlers.PickFighter(5) = CType(Enemies(9), Fighter).Clone
                Battlers.SetPoint(5, 150, 225)
                Battlers.PickFighter(6) = CType(Enemies(9), Fighter).Clone
                Battlers.SetPoint(6, 200, 225)
            Case 13
                ' Battle 13 flanks Enemies(5) at (230,180) with two Enemies(4) on y 300. The x of
                ' 290 for slot 7 is the largest enemy X in this method.
                Battlers.PickFighter(5) = CType(Enemies(5), Fighter).Clone
                Battlers.SetPoint(5, 230, 180)
                Battlers.PickFighter(6) = CType(Enemies(4), Fighter).Clone
                Battlers.SetPoint(6, 160, 300)
                Battlers.PickFighter(7) = CType(Enemies(4), Fighter).Clone
                Battlers.SetPoint(7, 290, 300)
            Case 12
                Battlers.PickFighter(5) = CType(Enemies(3), Fighter).Clone
                Battlers.SetPoint(5, 120, 200)
                Battlers.PickFighter(6) = CType(Enemies(3), Fighter).Clone
                Battlers.SetPoint(6, 200, 210)
            Case 11
                ' Battles 11 and 10 both place Enemies(3) at (250,225). Battle 11 adds two
                ' Enemies(1) stacked at x 140, 70 apart.
                Battlers.PickFighter(5) = CType(Enemies(3), Fighter).Clone
                Battlers.SetPoint(5, 250, 225)
                Battlers.PickFighter(6) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(6, 140, 185)
                Battlers.PickFighter(7) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(7, 140, 255)
            Case 10
                Battlers.PickFighter(5) = CType(Enemies(3), Fighter).Clone
                Battlers.SetPoint(5, 250, 225)
            Case 9
                Battlers.PickFighter(5) = CType(Enemies(2), Fighter).Clone
                Battlers.SetPoint(5, 120, 270)
                Battlers.PickFighter(6) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(6, 145, 220)
            Case 8
                ' Battle 8 keeps battle 7's first three points, (100,200), (145,220) and
                ' (175,220). It changes slot 7 to Enemies(0) and adds another Enemies(0) at
                ' (195,220).
                Battlers.PickFighter(5) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(5, 100, 200)
                Battlers.PickFighter(6) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(6, 145, 220)
                Battlers.PickFighter(7) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(7, 175, 220)
                Battlers.PickFighter(8) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(8, 195, 220)
            Case 7
                Battlers.PickFighter(5) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(5, 100, 200)
                Battlers.PickFighter(6) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(6, 145, 220)
                Battlers.PickFighter(7) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(7, 175, 220)
            Case 6
                Battlers.PickFighter(5) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(5, 150, 240)
                Battlers.PickFighter(6) = CType(Enemies(4), Fighter).Clone
                Battlers.SetPoint(6, 140, 270)
            Case 5
                ' Battle 5 places five copies of Enemies(0), more of that template than any other
                ' Case uses.
                Battlers.PickFighter(5) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(5, 90, 270)
                Battlers.PickFighter(6) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(6, 110, 200)
                Battlers.PickFighter(7) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(7, 120, 290)
                Battlers.PickFighter(8) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(8, 150, 170)
                Battlers.PickFighter(9) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(9, 140, 286)
            Case 4
                Battlers.PickFighter(5) = CType(Enemies(2), Fighter).Clone
                Battlers.SetPoint(5, 120, 270)
                Battlers.PickFighter(6) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(6, 170, 240)
                Battlers.PickFighter(7) = CType(Enemies(0), Fighter).Clone
                ' At y 310 this slot sits lower than any other enemy placed in this method.
                Battlers.SetPoint(7, 180, 310)
            Case 3
                Battlers.PickFighter(5) = CType(Enemies(2), Fighter).Clone
                Battlers.SetPoint(5, 150, 270)
            Case 2
                Battlers.PickFighter(5) = CType(Enemies(1), Fighter).Clone
                Battlers.SetPoint(5, 175, 220)
                Battlers.PickFighter(6) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(6, 200, 270)
                Battlers.PickFighter(7) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(7, 150, 270)
            Case 1
                ' Battles 3, 1 and 0 all start with slot 5 at (150,270). Battle 1 adds a second
                ' Enemies(0) at (180,240).
                Battlers.PickFighter(5) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(5, 150, 270)
                Battlers.PickFighter(6) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(6, 180, 240)
            Case 0
                ' Battle 0 is one of the single-enemy groups, with only slot 5 filled.
                Battlers.PickFighter(5) = CType(Enemies(0), Fighter).Clone
                Battlers.SetPoint(5, 150, 270)
        End Select

        ' This runs only after every slot 1 to 10 is set. Speedlist is read on the next line, so
        ' it must stay ahead of the CurSource assignment.
        ResetSpeedList()
        ' The fighter first in Speedlist takes the opening turn, and CurIndex 0 marks that
        ' position in the order.
        CurSource = Speedlist(0)
        ' CurIndex must match the Speedlist position CurSource came from. The turn hand-off
        ' advances with NextSpeedyFighter(CurIndex) and then reads Speedlist(CurIndex) for the
        ' next source.
        CurIndex = 0
        ' The default target is slot 5, the first enemy slot. Every Case from 0 to 57 fills slot
        ' 5.
        CurTarget = 5

        ' The mode is set before GoToBattleScreen runs, so that call already sees SegToBattle.
        MyMode = Dispmode.SegToBattle
        ' This runs after slots, turn order, source and target are all set. When Speedlist(0) is
        ' an enemy, the default target of 5 does not last through that enemy's turn.
        ' ProcessBattlingEnemies assigns CurTarget in every branch before it attacks.
        GoToBattleScreen(True)
    End Sub

    ''' <summary>
    ''' Passes the active event handler its current step, then moves to the next step. An event
    ''' number the handler chain does not know is reported and cleared.
    ''' </summary>
    Private Sub RunEvent()
        ' Because lastevcount is local, only EventCounter carries the step from one call to the
        ' next.
        Dim lastevcount As Integer
        ' The value is captured before the increment below, so the handler receives the step it is
        ' on. For example, with EventCounter at 3 and no caption, the handler gets 3 and
        ' EventCounter becomes 4.
        lastevcount = EventCounter
        ' The step advances only while no Caption is up. With a caption showing, the counter stays
        ' put and the same step is passed again on the next call.
        If Caption Is Nothing Then EventCounter += 1
        ' ActiveEvent selects exactly one handler from 1 to 18. Each handler receives the same
        ' captured step. The naming changes from words to digits at 14, but the dispatch pattern
        ' stays the same.
        If ActiveEvent = 1 Then
            ' The handler runs after EventCounter has already advanced. A handler that reads
            ' EventCounter sees the next step, not lastevcount, and one that assigns EventCounter
            ' replaces the increment made above.
            EventOne(lastevcount)
        ElseIf ActiveEvent = 2 Then
            EventTwo(lastevcount)
        ElseIf ActiveEvent = 3 Then
            EventThree(lastevcount)
        ElseIf ActiveEvent = 4 Then
            EventFour(lastevcount)
        ElseIf ActiveEvent = 5 Then
            EventFive(lastevcount)
        ElseIf ActiveEvent = 6 Then
            EventSix(lastevcount)
        ElseIf ActiveEvent = 7 Then
            EventSeven(lastevcount)
        ElseIf ActiveEvent = 8 Then
            EventEight(lastevcount)
        ElseIf ActiveEvent = 9 Then
            EventNine(lastevcount)
        ElseIf ActiveEvent = 10 Then
            EventTen(lastevcount)
        ElseIf ActiveEvent = 11 Then
            EventEleven(lastevcount)
        ElseIf ActiveEvent = 12 Then
            EventTwelve(lastevcount)
        ElseIf ActiveEvent = 13 Then
            EventThirteen(lastevcount)
        ElseIf ActiveEvent = 14 Then
            Event14(lastevcount)
        ElseIf ActiveEvent = 15 Then
            Event15(lastevcount)
        ElseIf ActiveEvent = 16 Then
            Event16(lastevcount)
        ElseIf ActiveEvent = 17 Then
            Event17(lastevcount)
        ElseIf ActiveEvent = 18 Then
            ' Event 18 is the highest number dispatched. Any larger ActiveEvent falls through to
            ' the Else.
            Event18(lastevcount)
        Else
            ' ActiveEvent 0 also reaches this branch. Calling RunEvent with no event active shows
            ' this message too.
            MessageBox.Show("Event " + ActiveEvent.ToString + " not recognized.")
            ' Both values are reset to 0. This drops the increment made above, so the next event
            ' begins at step 0.
            ActiveEvent = 0
            ' With both values cleared, a later RunEvent call that has no new ActiveEvent set
            ' lands in this branch again.
            EventCounter = 0
        End If
    End Sub
End Class
End Namespace
