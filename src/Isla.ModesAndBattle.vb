' Runs the battle side of the game form and the moves between battle and map, one call per frame
' where a counter drives the screen. A map collision picks the battle backdrop, records
' FightingWith and switches to battle mode. In battle, Attack resolves a skill, and FinalizeAttack
' either turns it into a counter or moves the turn on through Speedlist, which ResetSpeedList
' builds in speed order. The Battlers event handlers keep the team sizes and rewards up to date
' and switch MyMode to WinBattle or LoseBattle. WinBattleScreen then hands over to ReturnToMap,
' which fades back to the map and restores the map music saved when the battle began.
Imports System.IO
Imports System.IO.Ports
Imports System.Media
Imports Microsoft.DirectX.AudioVideoPlayback
Namespace Island
Partial Public Class Isla
    Inherits System.Windows.Forms.Form
    '******************************Constants Section*********************************
    'Nonlocation constants
    Private Const ATKNEXTOFFSET As Integer = 128 'Turned monstects into a list of rectangles a long 
    Private Const NOMININTERVAL As Integer = 64
    Private Const ANIMATEDTILETAKEDOWNS As Integer = 12
    Private Const BACKGROUNDMUSICSPEED As Integer = 7168

    'Control flexibility constants
    Private Const FASTPLAYERDELAY As Integer = 13
    Private Const SLOWPLAYERDELAY As Integer = 17

    'Menu Option constants
    Private Const MENUVERTSPACEOFFSET As Integer = 26 'x16 16px for width, 10px for vert pad
    Private Const HEROMENUOPTIONS As Integer = 5  'Formerly tiles-2
    Private Const MAPMENUOPTIONS As Integer = 3  'A total of four options

    'Yet to be used...
    Private Sound As String
#Region "Transitional, regulative methods/subs."
    ''' <summary>
    ''' Clears the per-action selection state. Nothing is selected as a skill, the menu cursor goes
    ''' back to the first entry, and -1 in AttackSelMenu means no attack menu is open, the same
    ''' value ReturnToMap uses.
    ''' </summary>
    Private Sub ResetNonBase()
        'Supposed to correspond to tempeverything (everthing but baseeverything) from vb6 code.
        SkillToUse = Skills.Nothing
        MnSelIndex = 0
        AttackSelMenu = -1
        'LocIndex stays
    End Sub
#End Region
#Region "Battle mode: win screen and lose screen."
    ''' <summary>
    ''' Each call draws one frame of the victory screen: the backdrop, the reward box, and each
    ''' hero's sprite and HP. After 40 calls it clears the enemy slots and hands over to
    ''' ReturnToMap. AccumExp and AccumGold were filled by Battlers_KOd.
    ''' </summary>
    Private Sub WinBattleScreen()
        DrawBattleScreenBoxes()
        DrawStylizedBox("You have received " & AccumExp.ToString & _
         " Exp. points and " & AccumGold.ToString & " UI.", DfltBrsh, _
         100, 200, 460, 280)

        'What was formerly Mystats path without herodamage matrix.
        Dim J As Integer
        ' Slots 1 to 4 hold the heroes. Each hero's sprite column is 128 px wide, so IDNumber 2
        ' starts at source x 128. Stat rows sit 15 px apart, from y 367 for slot 1 to y 412 for
        ' slot 4.
        For J = 1 To 4
            If Battlers.PickFighter(J) IsNot Nothing Then
                GFX.DrawImage(Sprites, Battlers.Xof(J), Battlers.Yof(J), _
                 New Rectangle((Battlers.PickFighter(J).IDNumber - 1) << 7, 0, _
                               16, 24), GraphicsUnit.Pixel)
                GFX.DrawString(Battlers.PickFighter(J).IdentificativeLabel, Me.Font, DfltBrsh, HALFWIDTH + 19, 352 + 15 * J)
                GFX.DrawString(Battlers.PickFighter(J).HP.ToString & "/" & _
                 Battlers.PickFighter(J).MaxHP.ToString, Me.Font, DfltBrsh, HALFWIDTH + 124, 352 + 15 * J)
                ' The badge is a 66x24 sky box with a 54x12 metallic box inset by 6 px: -16+6 =
                ' -10 and -24+6 = -18. The level text sits in the inner box.
                If Battlers.HasJustLeveled(J) Then
                    'A square around (Battlers.Xof(J), Battlers.Yof(J)), 66px wide, 24 tall.
                    GFX.FillRectangle(SkyBrush, Battlers.Xof(J) - 16, Battlers.Yof(J) - 24, 66, 24)
                    GFX.FillRectangle(MetallicBrush, Battlers.Xof(J) - 10, Battlers.Yof(J) - 18, 54, 12)
                    GFX.DrawString("Level " & Battlers.PickFighter(J).Level.ToString, Me.Font, _
                     ImptBrsh, Battlers.Xof(J) - 10, Battlers.Yof(J) - 18)
                End If
            End If
        Next J
        DrawDamage()
        VictoryFramesPassed += 1
        ' The counter rises before the test, so the screen lasts exactly 40 calls. Emptying slots
        ' 5 to 10 keeps this battle's enemies out of the next one. BattlersHaveLoopd is cleared so
        ' the next battle starts with no finished round.
        If VictoryFramesPassed = 40 Then
            'Cleanup steps (killing off defeated monsters)
            'and then permanently set
            Battlers.PickFighter(5) = Nothing
            Battlers.PickFighter(6) = Nothing
            Battlers.PickFighter(7) = Nothing
            Battlers.PickFighter(8) = Nothing
            Battlers.PickFighter(9) = Nothing
            Battlers.PickFighter(10) = Nothing
            BattlersHaveLoopd = False
            VictoryFramesPassed = 0
            MyMode = Dispmode.ReturnToMap
        End If
    End Sub
    ''' <summary>
    ''' One frame of the defeat screen. It labels the enemy group by the fighter in slot 5, then
    ''' darkens the screen step by step until the form closes.
    ''' </summary>
    Private Sub LoseBattleScreen()
        DrawBattleScreenBoxes()

        DrawStylizedBox("Died against the group of " & Battlers.PickFighter(5).IdentificativeLabel.Trim & ".  Game Over.", Brushes.White, 0, 0, FULLWIDTH, 80)
        DrawMonsters()
        DrawDamage()

        'Code for the fading effect
        If DefeatFramesPassed = 80 Then
            Darkener.Color = Color.FromArgb(128, Color.Black)
        ElseIf DefeatFramesPassed = 60 Then
            Darkener.Color = Color.FromArgb(96, Color.Black)
        ElseIf DefeatFramesPassed = 40 Then
            Darkener.Color = Color.FromArgb(64, Color.Black)
        ElseIf DefeatFramesPassed = 20 Then
            Darkener.Color = Color.FromArgb(32, Color.Black)
        ElseIf DefeatFramesPassed = 1 Then
            Darkener.Color = Color.Transparent
        End If
        ' At frame 504 the counter is reset and the form is closed without drawing the overlay,
        ' which ends the program's main window.
        If DefeatFramesPassed = 504 Then
            DefeatFramesPassed = 0
            Close()
        Else
            GFX.FillRectangle(Darkener, ClientRectangle)
            DefeatFramesPassed += 1
        End If
    End Sub
#End Region
#Region "Sub modes of main game: map mode, mainmenu mode"
    ''' <summary>
    ''' A frame-counted transition driven by ReturnFramesPassed, which rises by one after every
    ''' call. Odd frames before 7, and frames 8, 9, 11, 13, 15 and 17, match no case, so nothing is
    ''' drawn and the previous image stays on screen.
    ''' </summary>
    Private Sub ReturnToMap()
        'This sub should be called by inner battle-ending mode 
        ' or post-saving and reloading to/of... map mode
        Dim Selector As Integer
        Select Case ReturnFramesPassed
            Case 0, 2, 4, 6
                ' A white overlay with alpha equal to the frame shifted left by 5: frames 0, 2, 4
                ' and 6 give 0, 64, 128 and 192, fading the victory screen toward white.
                Darkener.Color = Color.FromArgb(ReturnFramesPassed << 5, Color.White)
                DrawBattleScreenBoxes()
                DrawStylizedBox("You have received " & AccumExp.ToString & _
                 " Exp. points and " & AccumGold.ToString & " Ui.", DfltBrsh, _
                 100, 200, 460, 280)

                'What was formerly Mystats path without herodamage matrix.
                For Selector = 1 To 4
                    If Battlers.PickFighter(Selector) IsNot Nothing Then
                        GFX.DrawImage(Sprites, Battlers.Xof(Selector), _
                         Battlers.Yof(Selector), _
                         New Rectangle((Battlers.PickFighter(Selector).IDNumber - 1) << 7, _
                                       0, 16, 24), GraphicsUnit.Pixel)
                        GFX.DrawString(Battlers.PickFighter(Selector).IdentificativeLabel, _
                         Me.Font, DfltBrsh, HALFWIDTH + 19, 352 + 15 * Selector)
                        GFX.DrawString(Battlers.PickFighter(Selector).HP.ToString & "/" & _
                         Battlers.PickFighter(Selector).MaxHP.ToString, Me.Font, _
                         DfltBrsh, HALFWIDTH + 124, 352 + 15 * Selector)
                        If Battlers.HasJustLeveled(Selector) Then
                            'A square around (Battlers.Xof(Selector), Battlers.Yof(Selector)),
                            '66px wide, 24 tall.
                            GFX.FillRectangle(SkyBrush, Battlers.Xof(Selector) - 16, _
                             Battlers.Yof(Selector) - 24, 66, 24)
                            GFX.FillRectangle(MetallicBrush, Battlers.Xof(Selector) - 10, _
                             Battlers.Yof(Selector) - 18, 54, 12)
                            GFX.DrawString("Level " & Battlers.PickFighter(Selector).Level.ToString, _
                             Me.Font, ImptBrsh, Battlers.Xof(Selector) - 10, _
                             Battlers.Yof(Selector) - 18)
                        End If
                    End If
                Next Selector
                GFX.FillRectangle(Darkener, ClientRectangle)
            ' Frame 7 paints the screen pure white and stops the battle music, so the map can fade
            ' in from white.
            Case 7
                'Clear destructively
                GFX.FillRectangle(Brushes.White, ClientRectangle)
                Boombox.Silence()

            Case 10, 12, 14, 16
                'Draw map and fade back
                Darkener.Color = Color.FromArgb(255 - ((ReturnFramesPassed - 10) << 5), Color.White)
                PresentMap()
                ' Tile coordinates become pixels by shifting left by 4 (times 16). The y is raised
                ' 8 px so a 24 px tall sprite stands on its 16 px tile: tile (3,5) draws at
                ' (48,72). The source column is Data*16, and the row is 24 px per Heading value.
                Dim DestRect As Rectangle = New Rectangle(Self.XLocation << 4, _
                 (Self.YLocation << 4) - 8, 16, 24)
                Dim SourRect As Rectangle = New Rectangle(CShort(Self.Data) << 4, _
                 24 * Convert.ToInt32(Self.Heading), 16, 24)
                GFX.DrawImage(Sprites, DestRect, SourRect, GraphicsUnit.Pixel)
                GFX.FillRectangle(Darkener, ClientRectangle)

            ' The last frame. On an exit tile or a map edge it passes control to FadeToNextMap.
            ' Otherwise it returns to normal map mode.
            Case 18
                'and, if there is a map exit,we reload.
                If OnMapExiter() Then
                    MyMode = Dispmode.FadeToNextMap
                    FadeMap(True)
                Else
                    'Time to put the new dispmode here.
                    Darkener.Color = Color.Black
                    'Provide current surface to darken/fade from.
                    GFX.FillRectangle(Darkener, ClientRectangle)
                    'For this case, where I will fade off of the scereen after fading on.
                    PresentMap()
                    ' The cursor met in battle is removed only when its index differs from the
                    ' player's own. This keeps Self in the list, including the case where neither
                    ' is found and both give -1.
                    If Occupants.IndexOf(Self) <> Occupants.IndexOf(FightingWith) Then
                        Occupants.Remove(FightingWith)
                    End If
                    MyMode = Dispmode.MapScreen
                End If
                Dim DestRect As Rectangle = New Rectangle(Self.XLocation << 4, _
                 (Self.YLocation << 4) - 8, 16, 24)
                Dim SourRect As Rectangle = New Rectangle(CShort(Self.Data) << 4, _
                 24 * Convert.ToInt32(Self.Heading), 16, 24)
                GFX.DrawImage(Sprites, DestRect, SourRect, GraphicsUnit.Pixel)
                ' Walk and Run are zeroed so movement held before the battle does not carry on.
                ' Map music resumes from the Musicpos saved when the battle music started.
                Walk = 0
                Run = 0
                ReturnFramesPassed = 0
                'Next line is patch for not clearing skilllists back with advantage...
                MnSelIndex = 0 'Stuck here until I get adv picture boxes no stuff.
                AttackSelMenu = -1 'Setting back danger of crash with highlighting (integer 7)
                Boombox.PlayMusic(Mapmusic, Musicpos)
        End Select
        ReturnFramesPassed += 1
    End Sub
    ''' <summary>
    ''' Switches to the shop screen and stores the item list it will offer.
    ''' </summary>
    Private Sub LetsGoShopping(ByVal M() As InvItemTypes)
        'Unnecessarily small subroutine to follow >:(
        MyMode = Dispmode.ShoppingMenu
        MerchandiseList = M
    End Sub
#End Region
#Region "TileMap: main game mode"
    ''' <summary>
    ''' Gives the screen x of a fighter's center, which DrawAttack uses. For enemies (slots 5 to 10)
    ''' it adds half of the width stored in Monstrects, indexed by IDNumber minus FIRSTENEMYIDNUM: x
    ''' 300 with width 64 gives 332. Heroes are 16 px wide, so +8 is their center.
    ''' </summary>
    Private Function MidpointX(ByVal Cur As Integer) As Integer
        'Helper function for DrawAttack
        If Cur > 4 Then
            Return (Battlers.Xof(Cur) + (Monstrects(Battlers.PickFighter(Cur).IDNumber - _
             FIRSTENEMYIDNUM).Width >> 1))
        Else
            Return (Battlers.Xof(Cur) + 8)
        End If
    End Function
    ''' <summary>
    ''' Same as MidpointX for the vertical center. Heroes are 24 px tall, so +12 is their center.
    ''' </summary>
    Private Function MidpointY(ByVal Cur As Integer) As Integer
        'Helper function for DrawAttack
        If Cur > 4 Then
            Return (Battlers.Yof(Cur) + (Monstrects(Battlers.PickFighter(Cur).IDNumber - _
             FIRSTENEMYIDNUM).Height >> 1))
        Else
            Return (Battlers.Yof(Cur) + 12)
        End If
    End Function
    Private Sub Occupants_Collision(ByVal sender As Object, ByVal e As Island.TileBasisFormat.CursorCollisionEventArgs) _
     Handles Occupants.Collision
        'Found this awkward logic in KeyIn() as well...
        'Possibly this can be factored out, calling from both places
        Dim Collidee As TileBasisFormat.MapCursor = Occupants(e.CollideeIndex, False)
        Dim Collider As TileBasisFormat.MapCursor = Occupants(e.ColliderIndex, False)
        ' Cursor Data ranges decide what a meeting is: 64 to 255 is talk, 32 to 37 is
        ' a chest, and above 255 is a battle. Data below 4 marks the player's cursor. Since 64 to
        ' 255 is tested first, the last branch only ever sees values above 255.
        If Collidee.Data >= 64 And Collidee.Data <= 255 Then
            ' Only the player starts a talk. The player steps back one tile and turns about, the
            ' other cursor takes the player's old heading, and the Walk and Run counters stop
            ' movement.
            If Collider.Data < 4 Then
                Caption = GetDialogue(MapID, Collidee.Data)
                Collider.Move(TileBasisFormat.TileLocation.AboutFace(Collider.Heading))
                Collidee.Heading = Collider.Heading
                Collider.Heading = TileBasisFormat.TileLocation.AboutFace(Collider.Heading)
                Walk = 0
                Run = 0
            End If
        ElseIf Collidee.Data >= 32 AndAlso Collidee.Data <= 37 AndAlso Collider.Data < 4 Then
            Collider.Move(TileBasisFormat.TileLocation.AboutFace(Collider.Heading))
            Collider.Heading = TileBasisFormat.TileLocation.AboutFace(Collider.Heading)
            Walk = 0
            Run = 0
            If Collider.Data < 4 AndAlso Not Chests(Collidee.Setting1) Then
                Caption = New String(0) {"Obtained " & [Enum].GetNames(GetType(InvItemTypes))(Collidee.Setting2).Replace("_"c, " "c) & "!"}
                Mystuff.Add(New InvItemSlot(Collidee.Setting2, 1))
                Chests(Collidee.Setting1) = True
            End If
        ElseIf Collidee.Data >= 256 AndAlso Collider.Data < 4 Then
            ' The value PlayMusic returns is kept in Musicpos and passed back with Mapmusic in
            ' ReturnToMap when the map music resumes.
            Musicpos = Boombox.PlayMusic(MusicPath & "\Aerodynamic.mid")
            ' The backdrop depends on the tile value under the enemy cursor. Tiles not listed use
            ' a night or a day pair. The last battle's pair is released first.
            If Skypic IsNot Nothing Then Skypic.Dispose() : Landpic.Dispose()
            Select Case Map(Collidee)
                Case 29, 71, 73
                    Skypic = New Bitmap("sky0.bmp")
                    Landpic = New Bitmap("grd0.bmp")
                Case 9, 107 To 120
                    Skypic = New Bitmap("sky1.bmp")
                    Landpic = New Bitmap("grd3.bmp")
                Case 40, 41
                    Skypic = New Bitmap("sky1.bmp")
                    Landpic = New Bitmap("grd2.bmp")
                Case 176 To 179
                    Skypic = New Bitmap("sky2.bmp")
                    Landpic = New Bitmap("grd4.bmp")
                Case 23
                    Skypic = New Bitmap("sky1.bmp")
                    Landpic = New Bitmap("grd5.bmp")
                Case 0, 5, 6, 44, 130, 131, 136, 137
                    Skypic = New Bitmap("sky4.bmp")
                    Landpic = New Bitmap("grd7.bmp")
                Case 224 To 233
                    Skypic = New Bitmap("sky4.bmp")
                    Landpic = New Bitmap("grd8.bmp")
                Case Else
                    If IsNight Then
                        Skypic = New Bitmap("sky3.bmp")
                        Landpic = New Bitmap("grd6.bmp")
                    Else
                        Skypic = New Bitmap("sky1.bmp")
                        Landpic = New Bitmap("grd1.bmp")
                    End If
            End Select
            ' FightingWith is remembered so ReturnToMap can remove this cursor afterwards. The
            ' Setting2 value is passed on to SwitchToBattleMode.
            FightingWith = Collidee
            SwitchToBattleMode(Collidee.Setting2)
        ElseIf Collider.Data >= 64 AndAlso Collider.Data <= 255 Then
            ' A talking cursor that walks into something steps back and turns about. The player's
            ' Walk and Run counters are left alone.
            Collider.Move(TileBasisFormat.TileLocation.AboutFace(Collider.Heading))
            Collider.Heading = TileBasisFormat.TileLocation.AboutFace(Collider.Heading)
        End If
    End Sub
#End Region
#Region "Battle mode: All situations"
    ''' <summary>
    ''' Walks slots 1 to 10 in a circle, starting after Number and skipping empty or knocked-out
    ''' slots. 10 wraps to 1, and NextListFighter(4) gives the first living enemy from slot 5 on. It
    ''' returns -1 when 11 steps find nobody.
    ''' </summary>
    Private Function NextListFighter(ByVal Number As Integer) As Integer
        Dim Retries As Integer
        Do
            Number = (Number Mod 10) + 1
            Retries += 1
        Loop While Retries < 11 AndAlso (Battlers.PickFighter(Number) Is Nothing OrElse Battlers.PickFighter(Number).KnockedOut)
        If Retries = 11 Then
            Return -1
        Else
            Return Number
        End If
    End Function
    ''' <summary>
    ''' The downward twin of NextListFighter: 1 wraps to 10, and it returns -1 after 11 fruitless
    ''' steps.
    ''' </summary>
    Private Function PreviousListFighter(ByVal Number As Integer) As Integer
        Dim Retries As Integer
        'It is a bit erratic for enemy targeting, but it's otherwise unnoticeable.
        Do
            Number -= 1
            If Number <= 0 Then Number = 10
            Retries += 1
        Loop While Retries < 11 AndAlso (Battlers.PickFighter(Number) Is Nothing OrElse Battlers.PickFighter(Number).KnockedOut)
        If Retries = 11 Then
            Return -1
        Else
            Return Number
        End If
    End Function
    ''' <summary>
    ''' Moves the turn index through Speedlist, with modulo by its length. Reaching index 0 marks a
    ''' finished round: BattlersHaveLoopd is set and the list is rebuilt, which may change its
    ''' length. It skips empty slots and fighters that cannot move. A Slowed fighter is skipped when
    ''' Ri.Next(2) gives 0.
    ''' </summary>
    Private Function NextSpeedyFighter(ByVal Number As Integer) As Integer
        Dim Retries As Integer
        Do
            Number = (Number + 1) Mod (Speedlist.GetUpperBound(0) + 1)
            Retries += 1
            If Number = 0 Then
                BattlersHaveLoopd = True
                ResetSpeedList()
            End If
        Loop While Retries < 11 AndAlso (Battlers.PickFighter(Speedlist(Number)) Is Nothing OrElse _
         Battlers.PickFighter(Speedlist(Number)).CantMove OrElse _
         (Battlers.PickFighter(Speedlist(Number)).Status And _
                       StatusEffects.Slowed) = StatusEffects.Slowed AndAlso Ri.Next(2) = 0)

        ' After 11 tries nobody can move. The turn goes to the head of the list, rebuilt at the
        ' wrap, once the round's pause has let NewTurnAll wear the statuses down.
        If Retries = 11 Then
            Return 0
        Else
            Return Number
        End If
    End Function
    ''' <summary>
    ''' Rebuilds the turn order from the living fighters and recounts both team sizes. A Quick
    ''' fighter gets a second turn, keyed at half its Speed. The speeds are sorted ascending while
    ''' temp's slot numbers move with them, and temp is then reversed for descending order. For hero
    ''' 1 at speed 12, enemy 5 at 20 and enemy 6 at 8, the result is 5, 1, 6. Array.Sort does not
    ''' keep equal keys in order, so ties may come either way. With nobody alive the final list is
    ''' empty.
    ''' </summary>
    Private Sub ResetSpeedList()
        Dim temp(18) As Integer
        Dim Living As Integer
        Dim Inc As Integer
        EnemyTeamSize = 0
        GoodTeamSize = 0
        Dim Extra As Integer
        ' Speedlist first serves as the sort-key buffer. Afterwards it is replaced by slot
        ' numbers, which is what NextSpeedyFighter and TryToRun read.
        ReDim Speedlist(19)
        For Inc = 1 To 10
            If Battlers.PickFighter(Inc) IsNot Nothing AndAlso Not _
             Battlers.PickFighter(Inc).KnockedOut Then
                temp(Living + Extra) = Inc
                Speedlist(Living + Extra) = Battlers.PickFighter(Inc).Speed
                If Inc < 5 Then
                    GoodTeamSize += 1
                Else
                    EnemyTeamSize += 1
                End If
                Living += 1
                If Battlers.PickFighter(Inc)(StatusEffects.Quick) Then
                    temp(Living + Extra) = Inc
                    Speedlist(Living + Extra) = Battlers.PickFighter(Inc).Speed \ 2
                    Extra += 1
                End If
            End If
        Next Inc
        Array.Sort(Speedlist, temp, 0, Living + Extra)
        Array.Reverse(temp, 0, Living + Extra)
        ReDim Speedlist(Living + Extra - 1)
        Array.Copy(temp, Speedlist, Living + Extra)
    End Sub
    ''' <summary>
    ''' Resolves the current skill from CurSource against CurTarget by calling the fighter's
    ''' methods. Only the plainly physical branches set RevealDamage, which lets FinalizeAttack
    ''' start a counter. HitTarget is assigned here only by the DrainHP and AtkNonPhysical branches
    ''' and by AbsolutelyNothing.
    ''' </summary>
    Private Sub Attack(ByVal Skill As Skills)
        'Here a large section of subroutine Part 2: Fight() was put
        Dim RevealDamage As Boolean = False
        Select Case Skill
            Case Skills.Nothing
                Battlers.PickFighter(CurSource).AttackFighter(Battlers.PickFighter(CurTarget), Ri, 4, 1)
                RevealDamage = True 'Setting to True enables chance for counter
            Case Skills.Bite, Skills.Bazooka
                Battlers.PickFighter(CurSource).AttackFighter(Battlers.PickFighter(CurTarget), Ri, 10, 1)
                RevealDamage = True
            Case Skills.Hit, Skills.Scissors
                Battlers.PickFighter(CurSource).AttackFighter(Battlers.PickFighter(CurTarget), Ri, 4, 3)
                RevealDamage = True
            Case Skills.Drain
                HitTarget = Battlers.PickFighter(CurSource).DrainHP(Battlers.PickFighter(CurTarget), Ri, 3)
            Case Skills.Water
                HitTarget = Battlers.PickFighter(CurSource).AtkNonPhysical( _
                    Battlers.PickFighter(CurTarget), Ri, 3, 1, ElementAttack.Water)
            Case Skills.Earth
                HitTarget = Battlers.PickFighter(CurSource).AtkNonPhysical( _
                    Battlers.PickFighter(CurTarget), Ri, 3, 1, ElementAttack.Earth)
            Case Skills.Fire
                HitTarget = Battlers.PickFighter(CurSource).AtkNonPhysical( _
                    Battlers.PickFighter(CurTarget), Ri, 3, 1, ElementAttack.Fire)
            Case Skills.Ice
                HitTarget = Battlers.PickFighter(CurSource).AtkNonPhysical( _
                    Battlers.PickFighter(CurTarget), Ri, 3, 1, ElementAttack.Ice)
            Case Skills.Volt
                HitTarget = Battlers.PickFighter(CurSource).AtkNonPhysical( _
                    Battlers.PickFighter(CurTarget), Ri, 3, 1, ElementAttack.Thunder)
            Case Skills.Wind
                HitTarget = Battlers.PickFighter(CurSource).AtkNonPhysical( _
                    Battlers.PickFighter(CurTarget), Ri, 3, 1, ElementAttack.Wind)
            Case Skills.Transmit
                Battlers.PickFighter(CurSource).AttackFighter(Battlers.PickFighter(CurTarget), Ri, 3, 1, StatusEffects.Poisoned, 0.5!)
            Case Skills.Sleep
                Battlers.PickFighter(CurSource).AttackFighter(Battlers.PickFighter(CurTarget), Ri, 0, 1, StatusEffects.Asleep, 0.9!)
            Case Skills.Impedance
                'very low accuracy  w/ baseacc of 10
                Battlers.PickFighter(CurSource).AttackFighter(Battlers.PickFighter(CurTarget), Ri, 0, 1, StatusEffects.Slowed, 0.99!)
            Case Skills.AbsolutelyNothing
                HitTarget = False
            ' AirBlast hits every occupied slot on the target's side: 1 to 4 or 5 to 10. It tests
            ' only for Nothing, so knocked-out occupants are passed too. HitTarget ends up holding
            ' the result for the last slot.
            Case Skills.AirBlast
                If CurTarget <= 4 Then
                    Dim Slot As Integer
                    For Slot = 1 To 4
                        If Battlers.PickFighter(Slot) IsNot Nothing Then
                            HitTarget = Battlers.PickFighter(CurSource).AtkNonPhysical( _
                             Battlers.PickFighter(Slot), Ri, 5, 1, ElementAttack.Wind)
                        End If
                    Next Slot
                Else
                    Dim Slot As Integer
                    For Slot = 5 To 10
                        If Battlers.PickFighter(Slot) IsNot Nothing Then
                            HitTarget = Battlers.PickFighter(CurSource).AtkNonPhysical( _
                             Battlers.PickFighter(Slot), Ri, 5, 1, ElementAttack.Wind)
                        End If
                    Next Slot

                End If

        End Select
        FinalizeAttack(RevealDamage)

    End Sub
    Private ShuffleFighter As Integer
    ''' <summary>
    ''' Holds the fighter whose turn it was while a counter swaps the roles.
    ''' </summary>
    Private TempSource As Integer 'These are new to port sub into spawned part.
    ''' <summary>
    ''' True while a counter is under way. It keeps a counter from being countered in turn.
    ''' </summary>
    Private CounterStatus As Boolean
    ''' <summary>
    ''' Either starts a counter or ends the action and moves the turn on. A counter needs a landed,
    ''' counterable hit on a target that has Counterattack and can move. It swaps source and target
    ''' and leaves CurIndex alone, so the same turn continues with the roles reversed. Example: hero
    ''' 2 hits enemy 6, which counters as source 6 with target 2. Afterwards the roles swap back,
    ''' LastTarget becomes 6 and the turn advances.
    ''' </summary>
    Private Sub FinalizeAttack(ByVal Counterable As Boolean)
        If HitTarget = True AndAlso Counterable AndAlso _
         Battlers.PickFighter(CurTarget)(StatusEffects.Counterattack) AndAlso _
         Not Battlers.PickFighter(CurTarget).CantMove AndAlso Not CounterStatus Then
            TempSource = CurSource
            CurSource = CurTarget
            CurTarget = TempSource
            CounterStatus = True
            Battlers.PickFighter(CurSource).CounteringTarget = CurTarget
        Else
            If CounterStatus Then
                CounterStatus = False
                Battlers.PickFighter(CurSource).CounteringTarget = -1
                ' The fighter whose turn it was becomes the source again, and the counterer its
                ' target, before the turn index advances.
                CurTarget = CurSource
                CurSource = TempSource
            End If
            ' The target a hero last chose is remembered and offered to the next acting hero.
            ' LastTarget 0 means no earlier choice. If that target is gone, the first living enemy
            ' after slot 4 is taken.
            If CurSource <= 4 Then
                LastTarget = CurTarget
            End If
            CurIndex = NextSpeedyFighter(CurIndex)
            CurSource = Speedlist(CurIndex)
            If CurSource <= 4 Then
                CurTarget = LastTarget
                If LastTarget = 0 Then
                    LastTarget = NextListFighter(4)
                    CurTarget = LastTarget
                ElseIf Battlers.PickFighter(CurTarget) Is Nothing OrElse Battlers.PickFighter(CurTarget).KnockedOut Then
                    CurTarget = NextListFighter(4)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Decides an escape attempt and sets RunningState: 1 means the runner escapes, 2 means it
    ''' fails, and 3 means a boss is present and escape is impossible. Each side scores its fastest
    ''' Speed plus a fifth of its summed Speed. A Quick fighter appears twice in Speedlist, so its
    ''' Speed is counted twice. The running side's score is divided by the square root of its team
    ''' size. The higher roll wins, and a tie is a failure for the runner.
    ''' </summary>
    Private Sub TryToRun(ByVal GoodRunning As Boolean)
        ' Evasion Star power-based 
        'Put the lowest-level one on radi or some other level up/level off flow plan...
        'High evasion streaks are never long at all.  maintenance is difficult.
        Dim FastestGood As Integer
        Dim FastestMon As Integer
        Dim SummedEnemflees As Integer
        Dim SummedHeroflees As Integer
        Dim BossDetect As Boolean
        Dim Slot As Integer
        Dim inc As Integer
        For inc = 0 To Speedlist.GetUpperBound(0)
            'Note: Speedlist--even when sorted in Attack() part 2=FightsFunc()--yields 
            'more accurate data than checking for the fastest individually in the lists
            Slot = Speedlist(inc)   'the former ResetSpeedList.
            If Slot < 5 Then
                SummedHeroflees += Battlers.PickFighter(Slot).Speed
                If FastestGood < Battlers.PickFighter(Slot).Speed Then
                    FastestGood = Battlers.PickFighter(Slot).Speed
                End If
            Else
                SummedEnemflees += Battlers.PickFighter(Slot).Speed
                If FastestMon < Battlers.PickFighter(Slot).Speed Then
                    FastestMon = Battlers.PickFighter(Slot).Speed
                End If
                If Battlers.PickFighter(Slot)(StatusEffects.Boss) Then
                    BossDetect = True
                End If
            End If
        Next inc
        If BossDetect Then
            RSCounter = RUNPROMPTSPEED
            RunningState = 3
        Else
            RSCounter = RUNPROMPTSPEED
            ' Example: heroes at speeds 10 and 6 score 10 + 16\5 = 13, and 13/√2 rounds to 9. A
            ' lone monster at speed 12 scores 12 + 12\5 = 14, so the heroes roll against 9 and the
            ' monster against 14.
            Dim HeroEscape As Integer = FastestGood + SummedHeroflees \ 5
            Dim MonEscape As Integer = FastestMon + SummedEnemflees \ 5
            Dim MonRoll As Integer
            Dim HeroRoll As Integer
            If GoodRunning Then
                HeroEscape = Convert.ToInt32(HeroEscape / Math.Sqrt(GoodTeamSize))
                HeroRoll = Ri.Next(HeroEscape)
                MonRoll = Ri.Next(MonEscape)
                If HeroRoll > MonRoll Then
                    RunningState = 1
                Else
                    RunningState = 2
                End If
                Debug.WriteLine(HeroRoll.ToString & "/" & HeroEscape & " versus " & _
                 MonRoll.ToString & "/" & MonEscape)
            Else
                MonEscape = Convert.ToInt32(MonEscape / Math.Sqrt(EnemyTeamSize))
                HeroRoll = Ri.Next(HeroEscape)
                MonRoll = Ri.Next(MonEscape)
                If MonRoll > HeroRoll Then
                    RunningState = 1
                Else
                    RunningState = 2
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts the text in the first of the 10 Damages entries whose counter has run out. Setting N to
    ''' 10 ends the loop. When all 10 are busy the text is dropped.
    ''' </summary>
    Private Sub SetNextSplashText(ByVal Text As String, _
                                  ByVal Counter As Integer, ByVal locx As Integer, _
                                  ByVal locy As Integer)
        Dim N As Integer
        For N = 0 To 9
            If Damages(N).Counter <= 0 Then
                Damages(N) = New SplashText(Text, Counter, New Point(locx, locy))
                N = 10
            End If
        Next N
    End Sub
#End Region
#Region "Sub-procedural parts"
    ''' <summary>
    ''' Fills the outer box with SkyBrush and an inner box 6 px smaller on each side with
    ''' MetallicBrush, leaving a 6 px frame.
    ''' </summary>
    Private Sub DrawStylizedBox(ByVal L As Integer, ByVal T As Integer, ByVal R As Integer, ByVal B As Integer)
        GFX.FillRectangle(SkyBrush, Rectangle.FromLTRB(L, T, R, B))
        GFX.FillRectangle(MetallicBrush, Rectangle.FromLTRB(L + 6, T + 6, R - 6, B - 6))
    End Sub
    ''' <summary>
    ''' Same box with text wrapped inside, inset 15 px across and 10 px down. The box
    ''' (100,200,460,280) puts text in 115 to 445 across and 210 to 270 down.
    ''' </summary>
    Private Sub DrawStylizedBox(ByVal Text As String, ByVal Brsh As Brush, ByVal L As Integer, ByVal T As Integer, ByVal R As Integer, ByVal B As Integer)
        GFX.FillRectangle(SkyBrush, Rectangle.FromLTRB(L, T, R, B))
        GFX.FillRectangle(MetallicBrush, Rectangle.FromLTRB(L + 6, T + 6, R - 6, B - 6))
        GFX.DrawString(Text, Me.Font, Brsh, RectangleF.FromLTRB(L + 15, T + 10, R - 15, B - 10))
    End Sub
    ''' <summary>
    ''' Both gradients span the whole ClientRectangle when they are made, so a box's shading depends
    ''' on where it sits on the form, not on its own size.
    ''' </summary>
    Private Sub ResetGradientBrushes()
        'Joined FillBorder with FillWindow by combining parameters.
        'This is common among many subs (especially larger ones)
        'Also doubles as setup for ctor.
        SkyBrush = New Drawing2D.LinearGradientBrush(ClientRectangle, _
            BorderOne, BorderTwo, Drawing2D.LinearGradientMode.Vertical)
        MetallicBrush = New Drawing2D.LinearGradientBrush(ClientRectangle, _
            WindowOne, WindowTwo, Drawing2D.LinearGradientMode.ForwardDiagonal)
    End Sub
    ''' <summary>
    ''' Draws the battle backdrop: Skypic in the top 138 px, Landpic below it, and two framed panels
    ''' split at HALFWIDTH from y 362. Skypic and Landpic must already be loaded, which the battle
    ''' branch of Occupants_Collision does.
    ''' </summary>
    Private Sub DrawBattleScreenBoxes()
        'Used in DrawBattleScreen, WinBattle, LoseBattle
        'Cant use img missing error the first time on startup:
        'After start, error early on during post-win screen
        GFX.DrawImage(Skypic, Rectangle.FromLTRB(0, 0, FULLWIDTH, 138))
        GFX.DrawImage(Landpic, Rectangle.FromLTRB(0, 138, FULLWIDTH, FULLHEIGHT))
        GFX.FillRectangle(SkyBrush, Rectangle.FromLTRB(HALFWIDTH, 362, FULLWIDTH, FULLHEIGHT))
        GFX.FillRectangle(MetallicBrush, Rectangle.FromLTRB(286, 368, 554, 426))
        GFX.FillRectangle(SkyBrush, Rectangle.FromLTRB(0, 362, HALFWIDTH, FULLHEIGHT))
        GFX.FillRectangle(MetallicBrush, Rectangle.FromLTRB(6, 368, 274, 426))
    End Sub
    ''' <summary>
    ''' True when the player stands on one of the listed exit tile values, or on the first or last
    ''' row or column of the map. ReturnToMap checks it on its last frame.
    ''' </summary>
    Private Function OnMapExiter() As Boolean
        'Special exit tiles and the edges of the tilemaps.
        Return Map(Self) = &H2D OrElse Map(Self) = &HAA OrElse Map(Self) = &HB8 OrElse Map(Self) = 185 OrElse _
         Map(Self) = &HDF OrElse Map(Self) = &HF5 OrElse Map(Self) = &HF6 OrElse _
         Self.XLocation = 0 OrElse Self.XLocation = Map.FinalColumn OrElse _
         Self.YLocation = 0 OrElse Self.YLocation = Map.FinalRow
    End Function
#End Region
#Region "Handlers for battlelist events"
    ''' <summary>
    ''' Keeps the team counts that ResetSpeedList set. Each enemy knocked out adds its
    ''' ExperienceStatus.X and Auxiliary to the battle totals. The enemy count is tested first, so
    ''' the win takes priority if both sides reach zero. Each living party member receives the full
    ''' totals, not a share, and is restored after the victory.
    ''' </summary>
    Private Sub Battlers_KOd(ByVal sender As Object, ByVal e As Island.IndexedEventArgs) _
     Handles Battlers.KOd
        'KO announcement handlers
        If Battlers.PickFighter(e.Index).OnGoodTeam Then
            GoodTeamSize -= 1
        Else 'monsters lose
            'Collect the exp. and gold
            EnemyTeamSize -= 1
            AccumExp += Battlers.PickFighter(e.Index).ExperienceStatus.X
            AccumGold += Battlers.PickFighter(e.Index).Auxiliary
        End If
        'Cleanup and post-victory screen--possibly the former Stats Screen
        If EnemyTeamSize = 0 Then
            MyMode = Dispmode.WinBattle
            'Give experience!! 
            Dim Current As Integer
            For Current = 0 To 3
                If Figh(Current) IsNot Nothing AndAlso Not _
                 Figh(Current).KnockedOut Then
                    Figh(Current).AddExperience(AccumExp)
                    Figh(Current).Auxiliary += AccumGold
                    Figh(Current).BattleVictoryRestore()
                End If
            Next Current
            Boombox.PlayMusic(Application.StartupPath & "\Fictory.mid")
        ElseIf GoodTeamSize = 0 Then
            MyMode = Dispmode.LoseBattle
            Boombox.PlayMusic(MusicPath & "\Allislost.mid")
        End If
    End Sub

    ''' <summary>
    ''' Damage numbers are queued only in the battle screens, so HP changes in other modes leave no
    ''' splash text. They show for 30 frames, 16 px below the fighter.
    ''' </summary>
    Private Sub Battlers_HPChanged(ByVal sender As Object, ByVal e As Island.HPDiffIndexedEventArgs) _
     Handles Battlers.HPChanged
        If MyMode = Dispmode.BattleScreen OrElse MyMode = Dispmode.WinBattle OrElse MyMode = Dispmode.LoseBattle Then
            SetNextSplashText(e.Change.ToString, 30, Battlers.Xof(e.Index), Battlers.Yof(e.Index) + 16)
        End If
    End Sub

    ''' <summary>
    ''' Shows "Miss" at the dodging fighter for 30 frames, at the same spot as the damage numbers.
    ''' </summary>
    Private Sub Battlers_DodgedAttack(ByVal sender As Object, ByVal e As Island.IndexedEventArgs) _
     Handles Battlers.DodgedAttack
        SetNextSplashText("Miss", 30, Battlers.Xof(e.Index), Battlers.Yof(e.Index) + 16)
    End Sub

    Private Sub Battlers_LevelUp(ByVal sender As Object, ByVal e As Island.IndexedEventArgs) _
     Handles Battlers.LevelUp
        'Put handler here for any GFX bg from inner battles.
    End Sub
#End Region
End Class
End Namespace
