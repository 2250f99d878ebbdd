' Draws the shop list and the battle, one frame per call, all onto the shared GFX surface.
' ShopMenu shows the merchandise rows and an Exit row, chosen through MnSelIndex. GoToBattleScreen
' is a frame-counted transition: it must be called once with Reset True and then once per frame.
' It zooms the map in on the player, paints the battle backdrop and switches MyMode to the battle
' screen. BattleScreen then runs every frame, drawing party slots 1 to 4 and monster slots 5 to 10
' from Battlers, and either shows the command menus or moves on enemy processing and animations.
' DrawBattleMenu reveals its commands one per call and shows the run outcome panel driven by
' RunningState and RSCounter.
Option Strict On
Option Explicit On
Imports System.Math
Imports Microsoft.DirectX.AudioVideoPlayback
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing
Imports Eng = Island.TileBasisFormat.MapGrid

Namespace Island
Partial Public Class Isla
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Rows are laid out 30 pixels apart starting at y 132 under a header box: row i spans 132+30*i
    ''' to 162+30*i, and its text sits 10 pixels lower. MnSelIndex chooses the row, and a value
    ''' equal to the list length means the Exit row.
    ''' </summary>
    Private Sub ShopMenu()
        DrawStylizedBox(0, 0, FULLWIDTH, 132)

        GFX.DrawString("UI: ", Font, DfltBrsh, 15, 10)
        ' Figh(0).Auxiliary is the amount shown in the header, and each row's cost is compared
        ' against it to decide whether the row is drawn as unavailable.
        GFX.DrawString(Figh(0).Auxiliary.ToString, Font, DfltBrsh, 440, 10)
        GFX.DrawString("Item Name", Font, DfltBrsh, 15, 115)
        GFX.DrawString("# Owned", Font, DfltBrsh, 220, 115)
        GFX.DrawString("UI Cost", Font, DfltBrsh, 440, 115)
        GFX.FillRectangle(SkyBrush, Rectangle.FromLTRB(0, 132, FULLWIDTH, FULLHEIGHT))
        ' The highlighted item's description is drawn only when a merchandise row is selected, so
        ' the Exit row, whose index equals the list length, shows none instead of indexing past
        ' the array.
        If MnSelIndex < MerchandiseList.Length Then
            GFX.DrawString(GetItemDescription(MerchandiseList(MnSelIndex)), Font, DfltBrsh, 15, 100)
        End If
        Dim i As Integer
        Dim J As Integer
        Dim K As Integer
        For i = 0 To MerchandiseList.GetUpperBound(0)
            ' j is the cost and k the owned count of row i; together they pick the brush set for
            ' the row.
            j = GetItemUnivCost(MerchandiseList(i))
            k = Mystuff.Count(MerchandiseList(i))
            DrawStylizedBox(0, 132 + 30 * i, FULLWIDTH, 162 + 30 * i)
            If MnSelIndex = i Then
                ' A row is unavailable when its cost exceeds Figh(0).Auxiliary or 100 or more are
                ' already owned. The highlighted row then uses NASelBrsh instead of SelBrsh, and
                ' other rows use NABrsh instead of DfltBrsh.
                If j > Figh(0).Auxiliary OrElse k >= 100 Then
                    GFX.DrawString(ItemNames(CType(MerchandiseList(i), Integer)), Font, NASelBrsh, 15, 142 + 30 * i)
                    GFX.DrawString(k.ToString, Font, NASelBrsh, 220, 142 + 30 * i)
                    GFX.DrawString(j.ToString, Font, NASelBrsh, 440, 142 + 30 * i)
                Else
                    GFX.DrawString(ItemNames(CType(MerchandiseList(i), Integer)), Font, SelBrsh, 15, 142 + 30 * i)
                    GFX.DrawString(k.ToString, Font, SelBrsh, 220, 142 + 30 * i)
                    GFX.DrawString(j.ToString, Font, SelBrsh, 440, 142 + 30 * i)
                End If
            Else
                If j > Figh(0).Auxiliary OrElse k >= 100 Then
                    GFX.DrawString(ItemNames(CType(MerchandiseList(i), Integer)), Font, NABrsh, 15, 142 + 30 * i)
                    GFX.DrawString(k.ToString, Font, NABrsh, 220, 142 + 30 * i)
                    GFX.DrawString(j.ToString, Font, NABrsh, 440, 142 + 30 * i)
                Else
                    GFX.DrawString(ItemNames(CType(MerchandiseList(i), Integer)), Font, DfltBrsh, 15, 142 + 30 * i)
                    GFX.DrawString(k.ToString, Font, DfltBrsh, 220, 142 + 30 * i)
                    GFX.DrawString(j.ToString, Font, DfltBrsh, 440, 142 + 30 * i)
                End If
            End If
        Next

        ' When the loop ends, i holds the upper bound plus one, which is the list length, so Exit
        ' lands right below the last item. With three items i is 3 and Exit spans y 222 to 252.
        ' With an empty list the loop is skipped and Exit takes row 0.
        If MnSelIndex = i Then
            DrawStylizedBox("Exit", SelBrsh, 0, 132 + 30 * i, FULLWIDTH, 162 + 30 * i)
        Else
            DrawStylizedBox("Exit", DfltBrsh, 0, 132 + 30 * i, FULLWIDTH, 162 + 30 * i)
        End If

    End Sub

    ''' <summary>
    ''' Advances the transition by one frame per call and keeps its progress in static locals. A
    ''' call with Reset True sets the counter to -1, so the shared increment at the end leaves it at
    ''' 0 for the first real frame.
    ''' </summary>
    Private Sub GoToBattleScreen(ByVal Reset As Boolean)
        Static Map_Counter As Integer
        Static Point As Point
        Static TileZoom As Double

        If (Reset) Then
            Map_Counter = -1
        Else
            Select Case Map_Counter
                ' Frame 0 draws the map unzoomed with the player sprite and stores the midpoint of
                ' the player's tile for the zoom frames.
                Case 0
                    PresentMap()
                    ' The first rectangle is the on-screen destination, at 16 pixels per tile and
                    ' raised 8 pixels so the 24-pixel-tall sprite stands on its 16-pixel tile. The
                    ' second rectangle picks the sheet cell by Self.Data column and Self.Heading
                    ' row.
                    Dim sn As New Rectangle(Self.XLocation << 4, (Self.YLocation << 4) - 8, 16, 24)
                    Dim dr As New Rectangle(CInt(Self.Data << 4), 24 * CInt(Self.Heading), 16, 24)
                    GFX.DrawImage(Sprites, sn, dr, GraphicsUnit.Pixel)
                    Point = Map.GetTLMidPoint(Self.Tilelocation)
                ' Frames 1 to 20 redraw the map at scale 1+c/4, translated by -c/4 times the
                ' stored midpoint P. Because the scale is prepended, P maps to (1+c/4)P-(c/4)P =
                ' P, so the zoom stays centred on the player's tile apart from rounding. At c=20
                ' the scale is 6 and the offset is -5P.
                Case 1 To 20
                    GFX.ResetTransform()
                    ' The shift binds looser than the multiplication, so the whole product is
                    ' divided by 4, with the arithmetic shift rounding toward negative infinity.
                    GFX.TranslateTransform(CSng(-Map_Counter * Point.X >> 2), CSng(-Map_Counter * Point.Y >> 2))
                    GFX.ScaleTransform(1 + (0.25F * Map_Counter), 1 + (0.25F * Map_Counter))
                    PresentMap()
                    Dim sn As New Rectangle(Self.XLocation << 4, (Self.YLocation << 4) - 8, 16, 24)
                    Dim dr As New Rectangle(CInt(Self.Data << 4), 24 * CInt(Self.Heading), 16, 24)
                    GFX.DrawImage(Sprites, sn, dr, GraphicsUnit.Pixel)
                ' Frame 21 clears the zoom so later drawing is unscaled, and makes the darkening
                ' brush half-transparent black (alpha 128 of 255).
                Case 21
                    GFX.ResetTransform()
                    Darkener.Color = Color.FromArgb(128, Color.Black)
                ' Frame 22 paints the backdrop, sky above y 138 and land below, and dims it with
                ' the darkener. It then clears the just-leveled flags and hands control to the
                ' battle screen mode.
                Case 22
                    GFX.DrawImage(Skypic, Rectangle.FromLTRB(0, 0, FULLWIDTH, 138))
                    GFX.DrawImage(Landpic, Rectangle.FromLTRB(0, 138, FULLWIDTH, FULLHEIGHT))
                    GFX.FillRectangle(Darkener, ClientRectangle)
                    Battlers.ClearJustLeveled()
                    MyMode = Dispmode.BattleScreen
            End Select
        End If

        ' This runs on every call, including the reset call. Past frame 22 no case matches, so
        ' further calls only keep counting until the next reset.
        Map_Counter += 1
    End Sub

    ''' <summary>
    ''' Draws the scene first, then one branch decides what happens this frame, and damage numbers
    ''' come last so they sit on top. BattleMenuCycle keeps the menu reveal progress across frames,
    ''' and CountDownToSwitchPlayerTurn paces the pause between rounds.
    ''' </summary>
    Private Sub BattleScreen()
        Static BattleMenuCycle As Integer
        Static CountDownToSwitchPlayerTurn As Integer

        DrawBattleScreenBoxes()
        DrawBattleCharacters()
        DrawMonsters()

        ' Input menus appear only when no animation is running and the round has not wrapped.
        ' CurSource 1 to 4 is a party member; larger values are monsters, which go to
        ' ProcessBattlingEnemies.
        If AnimCycle = 0 AndAlso Not BattlersHaveLoopd Then
            If CurSource <= 4 Then
                ' A party member with Headache or Confused gets no menu and is handled by
                ' ProcessBattlingEnemies, the same as a monster.
                If Not Battlers.PickFighter(CurSource)(StatusEffects.Headache) AndAlso Not Battlers.PickFighter(CurSource)(StatusEffects.Confused) Then
                    GFX.DrawRectangle(HighlightPen, New Rectangle(Battlers.Xof(CurSource), Battlers.Yof(CurSource), 16, 24))
                    ' AttackSelMenu -1 is the main command menu. Values 1 and 2 show the skill or
                    ' item list only until a choice is stored in SkillToUse or ItemToUse.
                    If AttackSelMenu = -1 Then
                        BattleMenuCycle = DrawBattleMenu(BattleMenuCycle)
                    ElseIf AttackSelMenu = 1 AndAlso SkillToUse = Skills.Nothing Then
                        DrawSkillMenu()
                    ElseIf AttackSelMenu = 2 AndAlso ItemToUse = InvItemTypes.NoItem Then
                        DrawBattleItemMenu()
                    End If
                Else
                    ProcessBattlingEnemies()
                End If
            Else
                ProcessBattlingEnemies()
            End If
        ElseIf BattlersHaveLoopd Then
            ' Once every battler has acted, the screen waits 10 frames before NewTurnAll starts
            ' the next round and the flag is cleared.
            CountDownToSwitchPlayerTurn += 1
            If CountDownToSwitchPlayerTurn = 10 Then
                Battlers.NewTurnAll()
                CountDownToSwitchPlayerTurn = 0
                BattlersHaveLoopd = False
            End If
        ElseIf SkillToUse <> Skills.Nothing Then
            NonBaseAnimation()
        ElseIf ItemToUse <> InvItemTypes.NoItem Then
            ItemAnimation()
        Else
            BaseAnimation()
        End If

        DrawDamage()
    End Sub

    ''' <summary>
    ''' Draws party slots 1 to 4. Empty or knocked-out slots are skipped entirely and get neither a
    ''' sprite nor a list line. Names go in a column at x 295 and HP at x 400, one line per slot at
    ''' y 352+15*i, so slot 2 is at y 382.
    ''' </summary>
    Private Sub DrawBattleCharacters()
        Dim i As Integer

        For i = 1 To 4
            If Battlers.PickFighter(i) IsNot Nothing AndAlso Not Battlers.PickFighter(i).KnockedOut Then

                If CurTarget = i Then
                    ' The target arrow is drawn 16 pixels up and to the left of the sprite origin.
                    GFX.DrawImage(Arrow, Battlers.Xof(i) - 16, Battlers.Yof(i) - 16)
                    GFX.DrawString(Battlers.PickFighter(i).IdentificativeLabel, Font, SelBrsh, 295, 352 + 15 * i)
                Else
                    GFX.DrawString(Battlers.PickFighter(i).IdentificativeLabel, Font, DfltBrsh, 295, 352 + 15 * i)
                End If
                GFX.DrawString(Battlers.PickFighter(i).HP.ToString + "/" + Battlers.PickFighter(i).MaxHP.ToString, Font, DfltBrsh, 400, 352 + 15 * i)



                ' Only one gamma value applies to the shared ImageAttributes Ia, and Frozen's
                ' value wins over Slowed's.
                If (Battlers.PickFighter(i).Status And StatusEffects.Frozen) = StatusEffects.Frozen Then
                    Ia.SetGamma(0.4F)
                ElseIf (Battlers.PickFighter(i).Status And StatusEffects.Slowed) = StatusEffects.Slowed Then
                    Ia.SetGamma(4.2F)
                End If


                ' Only one color matrix applies, checked in the order Weakpoint, AutoDefense,
                ' AutoBlock, Quick. A fighter with several of these shows the first one found.
                If (Battlers.PickFighter(i).Status And StatusEffects.Weakpoint) = StatusEffects.Weakpoint Then
                    Ia.SetColorMatrix(Wkptmatrix)
                ElseIf (Battlers.PickFighter(i).Status And StatusEffects.AutoDefense) = StatusEffects.AutoDefense Then
                    Ia.SetColorMatrix(Defmatrix)
                ElseIf (Battlers.PickFighter(i).Status And StatusEffects.AutoBlock) = StatusEffects.AutoBlock Then
                    Ia.SetColorMatrix(Blockmatrix)
                ElseIf (Battlers.PickFighter(i).Status And StatusEffects.Quick) = StatusEffects.Quick Then
                    Ia.SetColorMatrix(Quickmatrix)
                End If

                If (Battlers.PickFighter(i).Status And StatusEffects.Confused) = StatusEffects.Confused Then
                    ' The negative width and height flip a Confused fighter's sprite on both axes,
                    ' drawing it into the 16 by 24 area above and to the left of its position. The
                    ' source column steps 128 pixels per ID, so ID 3 reads from x 256.
                    GFX.DrawImage(Sprites, New Rectangle(Battlers.Xof(i), Battlers.Yof(i), -16, -24), (Battlers.PickFighter(i).IDNumber - 1) << 7, 0, 16, 24, GraphicsUnit.Pixel, Ia)
                Else
                    GFX.DrawImage(Sprites, New Rectangle(Battlers.Xof(i), Battlers.Yof(i), 16, 24), (Battlers.PickFighter(i).IDNumber - 1) << 7, 0, 16, 24, GraphicsUnit.Pixel, Ia)
                End If

                ' Ia is shared by every sprite drawn here, so its gamma and matrix are cleared
                ' after each draw to stop them carrying over to the next fighter.
                Ia.ClearGamma()
                Ia.ClearColorMatrix()

                ' Status icons are 8 by 8 cells of Stati placed at fixed offsets around the sprite
                ' origin. Each active flag draws its own icon, so several can show at once.
                If (Battlers.PickFighter(i).Status And StatusEffects.Poisoned) = StatusEffects.Poisoned Then GFX.DrawImage(Stati, Battlers.Xof(i), Battlers.Yof(i), New Rectangle(0, 0, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.Asleep) = StatusEffects.Asleep Then GFX.DrawImage(Stati, Battlers.Xof(i) - 8, Battlers.Yof(i), New Rectangle(16, 0, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.Stopped) = StatusEffects.Stopped Then GFX.DrawImage(Stati, Battlers.Xof(i) - 8, Battlers.Yof(i) - 8, New Rectangle(0, 16, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.Paralyzed) = StatusEffects.Paralyzed Then GFX.DrawImage(Stati, Battlers.Xof(i) + 8, Battlers.Yof(i) + 8, New Rectangle(24, 0, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.Irregular) = StatusEffects.Irregular Then GFX.DrawImage(Stati, Battlers.Xof(i) + 8, Battlers.Yof(i) - 8, New Rectangle(8, 8, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.Dizziness) = StatusEffects.Dizziness Then GFX.DrawImage(Stati, Battlers.Xof(i), Battlers.Yof(i) + 8, New Rectangle(24, 8, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.Headache) = StatusEffects.Headache Then GFX.DrawImage(Stati, Battlers.Xof(i), Battlers.Yof(i) - 8, New Rectangle(0, 8, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.HeavyPoison) = StatusEffects.HeavyPoison Then GFX.DrawImage(Stati, Battlers.Xof(i) - 4, Battlers.Yof(i) - 4, New Rectangle(8, 16, 8, 8), GraphicsUnit.Pixel)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws monster slots 5 to 10 the same way as the party, adding a two-frame idle animation and
    ''' splitting the labels into two columns.
    ''' </summary>
    Private Sub DrawMonsters()
        Dim i As Integer
        Dim OffRect As Rectangle

        For i = 5 To 10
            If Battlers.PickFighter(i) IsNot Nothing AndAlso Not Battlers.PickFighter(i).KnockedOut Then
                ' Ri.Next(1, 3) yields 1 or 2 because the upper bound is exclusive, so each
                ' monster's animation counter advances at a slightly random rate.
                Battlers.IncreaseAnim(i, Ri.Next(1, 3))

                ' Monstrects is indexed by the ID relative to FIRSTENEMYIDNUM. At a count of 8 or
                ' more, the frame one sprite width to the right in the sheet is used instead.
                If Battlers.Anims(i) >= 8 Then
                    OffRect = Monstrects(Battlers.PickFighter(i).IDNumber - FIRSTENEMYIDNUM)
                    OffRect.Offset(OffRect.Width, 0)
                Else
                    OffRect = Monstrects(Battlers.PickFighter(i).IDNumber - FIRSTENEMYIDNUM)
                End If

                ' Slots 8 to 10 are listed in a second column at x 135 and slots 5 to 7 at x 15,
                ' both starting at y 372. Slot 9, for example, is listed at x 135, y 387.
                If (i >= 8) Then
                    If CurTarget = i Then
                        GFX.DrawImage(Arrow, Battlers.Xof(i) - 16, Battlers.Yof(i) - 16)
                        GFX.DrawString(Battlers.PickFighter(i).IdentificativeLabel, Font, SelBrsh, 135, 372 + 15 * (i - 8))
                    Else
                        GFX.DrawString(Battlers.PickFighter(i).IdentificativeLabel, Font, DfltBrsh, 135, 372 + 15 * (i - 8))
                    End If
                Else
                    If CurTarget = i Then
                        GFX.DrawImage(Arrow, Battlers.Xof(i) - 16, Battlers.Yof(i) - 16)
                        GFX.DrawString(Battlers.PickFighter(i).IdentificativeLabel, Font, SelBrsh, 15, 372 + 15 * (i - 5))
                    Else
                        GFX.DrawString(Battlers.PickFighter(i).IdentificativeLabel, Font, DfltBrsh, 15, 372 + 15 * (i - 5))
                    End If
                End If

                If (Battlers.PickFighter(i).Status And StatusEffects.Frozen) = StatusEffects.Frozen Then
                    Ia.SetGamma(0.4F)
                ElseIf (Battlers.PickFighter(i).Status And StatusEffects.Slowed) = StatusEffects.Slowed Then
                    Ia.SetGamma(4.2F)
                End If

                If (Battlers.PickFighter(i).Status And StatusEffects.Weakpoint) = StatusEffects.Weakpoint Then
                    Ia.SetColorMatrix(Wkptmatrix)
                ElseIf (Battlers.PickFighter(i).Status And StatusEffects.AutoDefense) = StatusEffects.AutoDefense Then
                    Ia.SetColorMatrix(Defmatrix)
                ElseIf (Battlers.PickFighter(i).Status And StatusEffects.AutoBlock) = StatusEffects.AutoBlock Then
                    Ia.SetColorMatrix(Blockmatrix)
                ElseIf (Battlers.PickFighter(i).Status And StatusEffects.Quick) = StatusEffects.Quick Then
                    Ia.SetColorMatrix(Quickmatrix)
                End If

                ' Confused monsters are flipped on both axes by the negative destination size, as
                ' for the party.
                If (Battlers.PickFighter(i).Status And StatusEffects.Confused) = StatusEffects.Confused Then
                    GFX.DrawImage(FightMonsters, New Rectangle(Battlers.Xof(i), Battlers.Yof(i), -OffRect.Width, -OffRect.Height), OffRect.Left, OffRect.Top, OffRect.Width, OffRect.Height, GraphicsUnit.Pixel, Ia)
                Else
                    GFX.DrawImage(FightMonsters, New Rectangle(Battlers.Xof(i), Battlers.Yof(i), OffRect.Width, OffRect.Height), OffRect.Left, OffRect.Top, OffRect.Width, OffRect.Height, GraphicsUnit.Pixel, Ia)
                End If

                ' The reset is needed for the same reason as for the party: Ia is shared by every
                ' sprite drawn here.
                Ia.ClearColorMatrix()
                Ia.ClearGamma()

                If (Battlers.PickFighter(i).Status And StatusEffects.Poisoned) = StatusEffects.Poisoned Then GFX.DrawImage(Stati, Battlers.Xof(i), Battlers.Yof(i), New Rectangle(0, 0, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.Asleep) = StatusEffects.Asleep Then GFX.DrawImage(Stati, Battlers.Xof(i) - 8, Battlers.Yof(i), New Rectangle(16, 0, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.Stopped) = StatusEffects.Stopped Then GFX.DrawImage(Stati, Battlers.Xof(i) - 8, Battlers.Yof(i) - 8, New Rectangle(0, 16, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.Paralyzed) = StatusEffects.Paralyzed Then GFX.DrawImage(Stati, Battlers.Xof(i) + 8, Battlers.Yof(i) + 8, New Rectangle(24, 0, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.Irregular) = StatusEffects.Irregular Then GFX.DrawImage(Stati, Battlers.Xof(i) + 8, Battlers.Yof(i) - 8, New Rectangle(8, 8, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.Dizziness) = StatusEffects.Dizziness Then GFX.DrawImage(Stati, Battlers.Xof(i), Battlers.Yof(i) + 8, New Rectangle(24, 8, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.Headache) = StatusEffects.Headache Then GFX.DrawImage(Stati, Battlers.Xof(i), Battlers.Yof(i) - 8, New Rectangle(0, 8, 8, 8), GraphicsUnit.Pixel)
                If (Battlers.PickFighter(i).Status And StatusEffects.HeavyPoison) = StatusEffects.HeavyPoison Then GFX.DrawImage(Stati, Battlers.Xof(i) - 4, Battlers.Yof(i) - 4, New Rectangle(8, 16, 8, 8), GraphicsUnit.Pixel)


            End If
        Next

    End Sub

    ''' <summary>
    ''' Each call reveals one more command while Cyc counts from 0 to 3, and returns the new value
    ''' for the caller to keep. At 3 it stops rising and all four commands stay visible, so the
    ''' fourth call after a zero start shows Attack, Skill, Item and Run.
    ''' </summary>
    Private Function DrawBattleMenu(ByVal Cyc As Integer) As Integer

        DrawStylizedBox(0, 0, 90, 120)

        Select Case Cyc
            Case 0
                If MnSelIndex = 0 Then GFX.DrawString("Attack", Font, SelBrsh, 15, 10) Else GFX.DrawString("Attack", Font, DfltBrsh, 15, 10)

                Cyc += 1
            Case 1
                If MnSelIndex = 0 Then GFX.DrawString("Attack", Font, SelBrsh, 15, 10) Else GFX.DrawString("Attack", Font, DfltBrsh, 15, 10)
                If MnSelIndex = 1 Then GFX.DrawString("Skill", Font, SelBrsh, 15, 25) Else GFX.DrawString("Skill", Font, DfltBrsh, 15, 25)

                Cyc += 1
            Case 2
                If MnSelIndex = 0 Then GFX.DrawString("Attack", Font, SelBrsh, 15, 10) Else GFX.DrawString("Attack", Font, DfltBrsh, 15, 10)
                If MnSelIndex = 1 Then GFX.DrawString("Skill", Font, SelBrsh, 15, 25) Else GFX.DrawString("Skill", Font, DfltBrsh, 15, 25)
                If MnSelIndex = 2 Then GFX.DrawString("Item", Font, SelBrsh, 15, 40) Else GFX.DrawString("Item", Font, DfltBrsh, 15, 40)

                Cyc += 1
            Case 3
                If MnSelIndex = 0 Then GFX.DrawString("Attack", Font, SelBrsh, 15, 10) Else GFX.DrawString("Attack", Font, DfltBrsh, 15, 10)
                If MnSelIndex = 1 Then GFX.DrawString("Skill", Font, SelBrsh, 15, 25) Else GFX.DrawString("Skill", Font, DfltBrsh, 15, 25)
                If MnSelIndex = 2 Then GFX.DrawString("Item", Font, SelBrsh, 15, 40) Else GFX.DrawString("Item", Font, DfltBrsh, 15, 40)
                If MnSelIndex = 3 Then GFX.DrawString("Run", Font, SelBrsh, 15, 55) Else GFX.DrawString("Run", Font, DfltBrsh, 15, 55)

        End Select

        ' RunningState picks an outcome panel drawn under the menu: 1 for success, 2 for failure
        ' and 3 when running is not allowed. Each panel stays up for as many frames as RSCounter
        ' holds, counting down to exactly zero.
        If RunningState = 1 Then
            GFX.FillRectangle(SkyBrush, Rectangle.FromLTRB(0, 120, 90, 200))
            GFX.FillRectangle(MetallicBrush, Rectangle.FromLTRB(6, 126, 84, 194))
            GFX.DrawString("Run ", Font, DfltBrsh, 15, 130)
            GFX.DrawString("successful!", Font, DfltBrsh, 15, 145)

            RSCounter -= 1
            If RSCounter = 0 Then
                ' A successful run ends the battle by switching to the WinBattle mode.
                MyMode = Dispmode.WinBattle
                RunningState = 0
            End If
        ElseIf RunningState = 2 Then
            GFX.FillRectangle(SkyBrush, Rectangle.FromLTRB(0, 120, 90, 200))
            GFX.FillRectangle(MetallicBrush, Rectangle.FromLTRB(6, 126, 84, 194))
            GFX.DrawString("Run ", Font, DfltBrsh, 15, 130)
            GFX.DrawString("failed...", Font, DfltBrsh, 15, 145)

            RSCounter -= 1
            If RSCounter = 0 Then
                ' When the failure panel expires, Attack is called with Skills.AbsolutelyNothing
                ' before the state returns to 0.
                Attack(Skills.AbsolutelyNothing)
                RunningState = 0
            End If
            Return (Cyc)
        ElseIf RunningState = 3 Then
            GFX.FillRectangle(SkyBrush, Rectangle.FromLTRB(0, 120, 90, 200))
            GFX.FillRectangle(MetallicBrush, Rectangle.FromLTRB(6, 126, 84, 194))
            GFX.DrawString("Cannot run ", Font, DfltBrsh, 15, 130)
            GFX.DrawString("from enemy!", Font, DfltBrsh, 15, 145)

            RSCounter -= 1
            If RSCounter = 0 Then
                ' A refused run only closes the panel, and the command menu stays on screen for
                ' another choice.
                RunningState = 0
            End If
            Return (Cyc)
        End If

        Return (Cyc)

    End Function


End Class
End Namespace
