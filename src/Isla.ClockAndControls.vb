' Loads the party and enemy records from a data file of fixed 256-byte records, then turns each
' timer tick into one step of the current screen mode and turns key presses into moves through the
' map, item menu and battle menus. Clock_Tick picks a handler from MyMode (or RunEvent while
' ActiveEvent is above 0) and then copies the back buffer to the form. The key handlers share one
' set of menu fields: MnSelIndex, SubMnSelIndex, Invoffset, RightPanelActive,
' ItemWindowRightPanel, AttackSelMenu, ItemToUse and SkillToUse. Each handler reads these fields
' to decide what a key means, then writes them back for the next key.
Imports AVP=Microsoft.DirectX.AudioVideoPlayback

Namespace Island
Partial Public Class Isla
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Record n of charinfo.dat starts at byte n * 256. Record 0 is never read, records 1 to 5
    ''' become the party and each enemy ID reads its own record (ID 15 starts at byte 3840). Each
    ''' Fighter is read from an explicit Seek, so a read never depends on how many bytes the
    ''' previous read consumed.
    ''' </summary>
    Private Sub LoadBattlerInfos()

        Battlers = New FighterArray(10)
        Enemies = New ArrayList(32)
        Friends = New ArrayList(8)
        ' -1 is the value BattleControls treats as the top-level battle menu.
        AttackSelMenu = -1

        SoundPath = Application.StartupPath
        ' Both folders are the startup folder, and Mapmusic below is built from MusicPath, so it
        ' must be set after this line.
        MusicPath = Application.StartupPath

        ' One source rectangle per enemy record, 23 in all, matching FIRSTENEMYIDNUM to
        ' LASTENEMYIDNUM (37 - 15 + 1 = 23).
        Monstrects = {New Rectangle(0, 0, 16, 16), New Rectangle(0, 16, 27, 27), New Rectangle(0, 43, 21, 22), _
            New Rectangle(0, 65, 48, 34), New Rectangle(0 + 42, 43, 17, 18), New Rectangle(0, 99, 53, 41), New Rectangle(0 + 54, 0, 46, 41), New Rectangle(0 + 76, 43, 16, 19), _
            New Rectangle(0, 140, 32, 32), New Rectangle(0 + 64, 140, 41, 29), New Rectangle(0 + 106, 108, 37, 31), New Rectangle(0 + 96, 62, 36, 26), _
            New Rectangle(0, 172, 17, 19), New Rectangle(0, 198, 30, 34), New Rectangle(34, 173, 26, 25), New Rectangle(0 + 86, 169, 33, 23), _
            New Rectangle(0 + 152, 139, 57, 34), New Rectangle(0 + 146, 0, 48, 49), New Rectangle(0 + 168, 49, 32, 32), New Rectangle(0, 232, 61, 36), _
            New Rectangle(0 + 60, 198, 30, 34), New Rectangle(0 + 242, 0, 16, 30), New Rectangle(0 + 274, 0, 138, 138)}

        Mapmusic = MusicPath & "\Antemano.mid"

        ' FileMode.Open throws if charinfo.dat is not beside the executable.
        Dim T As New IO.FileStream(Application.StartupPath & "\charinfo.dat", IO.FileMode.Open, IO.FileAccess.Read)
        Dim R As New IO.BinaryReader(T), Z As Fighter
        T.Seek(256, IO.SeekOrigin.Begin)
        ' Record 1 is kept both in Figh under FighterID.LeviPath and as the first entry of
        ' Friends.
        Figh(FighterID.LeviPath) = New Fighter(R, True)
        Friends.Add(Figh(FighterID.LeviPath))

        T.Seek(2 * 256, IO.SeekOrigin.Begin)
        Friends.Add(New Fighter(R, True))
        T.Seek(3 * 256, IO.SeekOrigin.Begin)
        Friends.Add(New Fighter(R, True))
        T.Seek(4 * 256, IO.SeekOrigin.Begin)
        Friends.Add(New Fighter(R, True))

        T.Seek(5 * 256, IO.SeekOrigin.Begin)
        Friends.Add(New Fighter(R, True))
        ' Writes the ID of the last party member read (record 5) to the debug output.
        Debug.WriteLine(DirectCast(Friends(Friends.Count - 1), Fighter).IDNumber.ToString)


        ' Enemies is filled in ID order, so index i holds the record for ID FIRSTENEMYIDNUM + i.
        For v As Integer = FIRSTENEMYIDNUM To LASTENEMYIDNUM
            T.Seek(v * 256, IO.SeekOrigin.Begin)
            Z = New Fighter(R, True)
            ' The enemy whose record has IDNumber 36 gets Tacet_15 as its weapon, replacing what
            ' the file gave it.
            If Z.IDNumber = 36 Then Z.Weapon = InvItemTypes.Tacet_15
            Enemies.Add(Z)
        Next v

        R.Close() : T.Close()

    End Sub

    ''' <summary>
    ''' Default property, so Me(Keys.Up) reads or sets slot 1 of DirKeys. The slots run Left, Up,
    ''' Right, Down as 0 to 3. Any other key reads False, and setting it changes nothing.
    ''' </summary>
    Default Friend Property DirecKeys(ByVal K As Keys) As Boolean
        Get
            If K = Keys.Left Then Return DirKeys(0)
            If K = Keys.Up Then Return DirKeys(1)
            If K = Keys.Right Then Return DirKeys(2)
            If K = Keys.Down Then Return DirKeys(3)
            Return False
        End Get
        Set(ByVal value As Boolean)
            If K = Keys.Left Then DirKeys(0) = value
            If K = Keys.Up Then DirKeys(1) = value
            If K = Keys.Right Then DirKeys(2) = value
            If K = Keys.Down Then DirKeys(3) = value
        End Set
    End Property

    ''' <summary>
    ''' The directions Left, Up, Right and Down map to the same four slots as the arrow keys. Any
    ''' other value reads as False.
    ''' </summary>
    Default Friend Property DirecKeys(ByVal F As TileBasisFormat.Direction) As Boolean
        Get
            If F = 0 Then Return DirKeys(0)
            If F = 1 Then Return DirKeys(1)
            If F = 2 Then Return DirKeys(2)
            If F = 3 Then Return DirKeys(3)
            Return False
        End Get
        Set(ByVal value As Boolean)
            ' A write with any direction outside 0 to 3 is dropped without effect.
            If F = 0 Then DirKeys(0) = value
            If F = 1 Then DirKeys(1) = value
            If F = 2 Then DirKeys(2) = value
            If F = 3 Then DirKeys(3) = value
        End Set
    End Property


    ''' <summary>
    ''' Shows the finished back buffer on the form at full size. Clock_Tick calls it at the end of
    ''' every tick while the form is visible.
    ''' </summary>
    Private Sub Present()
        FormGFX.DrawImageUnscaled(Backup, 0, 0)
    End Sub

    ''' <summary>
    ''' Draws MapPic into GFX, not onto the form. The picture only shows once Present copies the
    ''' buffer.
    ''' </summary>
    Private Sub PresentMap()
        GFX.DrawImageUnscaled(MapPic, 0, 0)
    End Sub

    ''' <summary>
    ''' A running event takes over the whole tick, so no mode handler runs while ActiveEvent is
    ''' above 0. A mode missing from the Select does nothing. Present still runs after either
    ''' branch.
    ''' </summary>
    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Clock.Tick

        If ActiveEvent > 0 Then
            RunEvent()
        Else
            Select Case MyMode
                Case Dispmode.SplashScreen : SplashScreen(False)
                Case Dispmode.MapScreen : MapScreen(True)
                Case Dispmode.FadeToNextMap : FadeMap(False)
                Case Dispmode.ItemDisplay : ShowItemScreen()
                Case Dispmode.BattleScreen : BattleScreen()
                Case Dispmode.SegToBattle : GoToBattleScreen(False)
                Case Dispmode.WinBattle : WinBattleScreen()
                Case Dispmode.ReturnToMap : ReturnToMap()
                Case Dispmode.SegToItemMenu : GoToItemScreen()
                Case Dispmode.Restoring : Restoration()
                Case Dispmode.LoseBattle : LoseBattleScreen()
                Case Dispmode.LoadingGame : NewGameFade(False)
                Case Dispmode.ShoppingMenu : ShopMenu()
                Case Dispmode.FilenamePrompt : FilenamePromptScreen()
            End Select
        End If

        If Me.Visible Then Present()

    End Sub

    ''' <summary>
    ''' Drops the first entry of Caption and shifts the rest down. Example: three entries give Temp
    ''' of length 3, a new Caption of length 2, and a copy of Temp(1) and Temp(2) into it. A Caption
    ''' of one or zero entries becomes Nothing, and Nothing stays as it is.
    ''' </summary>
    Private Sub ProgressCaption()

        If Caption IsNot Nothing Then
            If Caption.Length > 1 Then
                Dim Temp As String() = New String(Caption.GetUpperBound(0)) {}
                Caption.CopyTo(Temp, 0)
                Caption = New String(Temp.Length - 2) {}
                Array.Copy(Temp, 1, Caption, 0, Caption.Length)
                Temp = Nothing
                ' Resets the reveal counter so the new first entry shows from its first character.
                LastCharacterShown = 0
            Else
                Caption = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Handles keys on the map. Non-direction keys open menus, prompts or debug output and return
    ''' at once. A direction key tries to move the hero one tile.
    ''' </summary>
    Private Sub MapScreenControls(ByVal ek As Keys, ByVal Shift As Boolean)

        ' Keys are ignored until both Walk and Run are back to 0, so a new step never starts
        ' during one already set going.
        If Walk <> 0 OrElse Run <> 0 Then Exit Sub

        Dim Move As TileBasisFormat.Direction = TileBasisFormat.TileLocation.DirectionFromKeyCode(ek)
        If Move = TileBasisFormat.Direction.No_Direction Then
            ' Advances the caption, darkens the client area, then redraws MapPic over it, in that
            ' order.
            If ek = Keys.Return Then '//Enter
                ProgressCaption()
                GFX.FillRectangle(Darkener, ClientRectangle)
                PresentMap()
                Exit Sub
            ElseIf ek = Keys.Space Then '//Open large top toolbox screen
                Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                MyMode = Dispmode.SegToItemMenu
            ElseIf ek = Keys.L Then
                ' The L, C and N keys print a line of source text with the hero's current tile
                ' coordinates and map number. The question marks are left in the printed text for
                ' the reader to fill in.
                Debug.WriteLine("Occupants.Add(New MapCursor(" & Self.XLocation.ToString & ", " & Self.YLocation.ToString & ", 256, Self.Boundary, ??, batnum??)) 'of Map #" & MapID.ToString)
            ElseIf ek = Keys.C Then
                Debug.WriteLine("Occupants.Add(New MapCursor(" & Self.XLocation.ToString & ", " & Self.YLocation.ToString & ", 32, Self.Boundary, openindex??, iteminside??)) 'of Map #" & MapID.ToString)
            ElseIf ek = Keys.N Then
                Debug.WriteLine("Occupants.Add(New MapCursor(" & Self.XLocation.ToString & ", " & Self.YLocation.ToString & ", 64, Self.Boundary)) 'of Map #" & MapID.ToString)
            ElseIf ek = Keys.O Then
                MyMode = Dispmode.FilenamePrompt : LoadPrompt = True
            ElseIf ek = Keys.S Then
                ' Saving is only offered when the hero's tile reports obstacle value 42. Loading
                ' with O has no such check.
                If Map.Obstacle(Self) = 42 Then
                    MyMode = Dispmode.FilenamePrompt : LoadPrompt = False
                End If

            ElseIf ek = Keys.Q Then
                Me.Close()
            End If
            Exit Sub
        End If

        ' Redraws the hero's current tile from the clean map picture before moving, erasing the
        ' hero there.
        Dim HeroTile As Rectangle = Map.GetCloseRectangle(Self.Tilelocation)
        GFX.DrawImage(MapPic, HeroTile, HeroTile, GraphicsUnit.Pixel)

        ' Move returns 1 when the step is taken. Shift chooses running (Run = 2) over walking
        ' (Walk = 4), and either value blocks further map keys until it is back to 0.
        If Self.Move(Move, Map, Blocked) = 1 Then
            If Shift = True Then
                Run = 2 : Occupants.UpdateByIndexReassign(Self)
            Else
                Walk = 4 : Occupants.UpdateByIndexReassign(Self)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs the item menu as a small state machine. With RightPanelActive False, MnSelIndex picks a
    ''' left entry 0 to 5. With it True, panel 0 is an inventory list (11 visible rows plus
    ''' Invoffset from 0 to 501) or, once ItemToUse is set, a target row 0 to 3. Panel 3 is a colour
    ''' editor with rows 0 to 7.
    ''' </summary>
    Private Sub ItemScreenControls(ByVal ek As Keys)

        If ek = Keys.Up Then
            MnSelIndex -= 1
            If RightPanelActive = True Then
                If ItemWindowRightPanel = 0 Then
                    If ItemToUse <> Nothing Then
                        ' Each move plays Thip.wav only when the cursor really moved; pressing
                        ' against a limit is silent.
                        If MnSelIndex < 0 Then
                            MnSelIndex = 0
                        Else
                            Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                        End If
                    Else
                        ' Moving above the top row scrolls the list instead, until Invoffset
                        ' reaches 0.
                        If MnSelIndex < 0 Then
                            MnSelIndex = 0
                            Invoffset -= 1
                            If Invoffset < 0 Then
                                Invoffset = 0
                            Else
                                Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                            End If

                        Else
                            Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                        End If
                    End If
                ElseIf ItemWindowRightPanel = 3 Then
                    ' The colour rows clamp without any sound.
                    If MnSelIndex < 0 Then MnSelIndex = 0
                End If
            Else
                If MnSelIndex < 0 Then
                    MnSelIndex = 0
                Else
                    Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                End If
            End If
        ElseIf ek = Keys.Down Then
            MnSelIndex += 1
            If RightPanelActive = True Then
                If ItemWindowRightPanel = 0 Then
                    If ItemToUse <> Nothing Then
                        If MnSelIndex > 3 Then
                            MnSelIndex = 3
                        Else
                            Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                        End If
                    Else
                        ' Moving below row 10 scrolls down. Row 10 at offset 501 selects
                        ' Mystuff(511), the furthest item reachable.
                        If MnSelIndex > 10 Then
                            MnSelIndex = 10
                            Invoffset += 1
                            If Invoffset > 501 Then
                                Invoffset = 501
                            Else
                                Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                            End If

                        Else
                            Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                        End If
                    End If
                ElseIf ItemWindowRightPanel = 3 Then
                    If MnSelIndex > 7 Then MnSelIndex = 7
                End If
            Else
                If MnSelIndex > 5 Then
                    MnSelIndex = 5
                Else
                    Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                End If
            End If
        ElseIf ek = Keys.Right OrElse ek = Keys.Enter Then
            If RightPanelActive = True Then
                If ItemWindowRightPanel = 0 Then
                    If ItemToUse <> Nothing Then
                        ' UseItem takes the one unit it uses from the inventory.
                        UseItem(ItemToUse, Figh(MnSelIndex))
                        ' After using the item, the cursor returns to the list row saved in
                        ' SubMnSelIndex.
                        ItemToUse = Nothing : MnSelIndex = SubMnSelIndex
                        Boombox.PlayQuickWave(Application.StartupPath & "\Power Up 1.wav")
                    Else

                        ' The visible row plus the scroll offset gives the inventory index, e.g.
                        ' row 3 at offset 20 is Mystuff(23).
                        ItemToUse = Mystuff(MnSelIndex + Invoffset).Item


                        ' The list row is saved so Left or Back can restore it, and MnSelIndex now
                        ' selects a target.
                        SubMnSelIndex = MnSelIndex : MnSelIndex = 0
                        Boombox.PlayQuickWave(Application.StartupPath & "\Button 2.wav")
                    End If
                End If
            Else
                ' The left entry chosen becomes the panel number. Entry 5 returns to the map,
                ' entries 0 to 3 open their panel and entry 4 does nothing.
                ItemWindowRightPanel = MnSelIndex
                If ItemWindowRightPanel = 5 Then
                    MnSelIndex = 0
                    MyMode = Dispmode.MapScreen : GFX.FillRectangle(Darkener, ClientRectangle) : PresentMap()
                ElseIf (ItemWindowRightPanel = 0) OrElse (ItemWindowRightPanel = 1) OrElse (ItemWindowRightPanel = 2) OrElse (ItemWindowRightPanel = 3) Then
                    RightPanelActive = True
                    Boombox.PlayQuickWave(Application.StartupPath & "\Button 2.wav")
                End If
            End If
        ElseIf ek = Keys.Left OrElse ek = Keys.Back Then
            ' Left or Back steps out one level: from target choice to the list, from a panel to
            ' the left menu with the cursor on that panel's entry, and from the left menu to the
            ' map.
            If RightPanelActive = True AndAlso ItemWindowRightPanel = 0 AndAlso ItemToUse <> Nothing Then
                ItemToUse = Nothing : MnSelIndex = SubMnSelIndex
                Boombox.PlayQuickWave(Application.StartupPath & "\bootstep.wav")
            ElseIf RightPanelActive = True Then
                RightPanelActive = False : MnSelIndex = ItemWindowRightPanel
                Boombox.PlayQuickWave(Application.StartupPath & "\bootstep.wav")
            Else
                MyMode = Dispmode.MapScreen : GFX.FillRectangle(Darkener, ClientRectangle) : PresentMap()
            End If
        ElseIf ItemWindowRightPanel = 3 AndAlso RightPanelActive Then
            Dim HeromForm As Color, HooSet As Boolean
            ' Reads the current colour of the selected row so it can be changed one channel at a
            ' time.
            Select Case MnSelIndex
                Case 0 : HeromForm = BorderOne
                Case 1 : HeromForm = BorderTwo
                Case 2 : HeromForm = WindowOne
                Case 3 : HeromForm = WindowTwo
                Case 4 : HeromForm = SelBrsh.Color
                Case 5 : HeromForm = NABrsh.Color
                Case 6 : HeromForm = NASelBrsh.Color
                Case 7 : HeromForm = ImptBrsh.Color
            End Select
            ' R and T raise or lower red, G and H green, B and N blue. Reaching a limit plays
            ' walk.wav.
            If ek = Keys.R Then
                ' Steps of 5 stop at 255 and 0, since Color.FromArgb throws for any value outside
                ' 0 to 255. Alpha is kept.
                If HeromForm.R < 255 Then
                    HeromForm = Color.FromArgb(HeromForm.A, Math.Min(HeromForm.R + 5, 255), HeromForm.G, HeromForm.B)
                    If HeromForm.R = 255 Then Boombox.PlayQuickWave(Application.StartupPath & "\walk.wav")
                End If

            ElseIf ek = Keys.T Then
                If HeromForm.R > 0 Then
                    HeromForm = Color.FromArgb(HeromForm.A, Math.Max(HeromForm.R - 5, 0), HeromForm.G, HeromForm.B)
                    If HeromForm.R = 0 Then Boombox.PlayQuickWave(Application.StartupPath & "\walk.wav")

                End If
            ElseIf ek = Keys.G Then
                If HeromForm.G < 255 Then
                    HeromForm = Color.FromArgb(HeromForm.A, HeromForm.R, Math.Min(HeromForm.G + 5, 255), HeromForm.B)
                    If HeromForm.G = 255 Then Boombox.PlayQuickWave(Application.StartupPath & "\walk.wav")

                End If
            ElseIf ek = Keys.H Then
                If HeromForm.G > 0 Then
                    HeromForm = Color.FromArgb(HeromForm.A, HeromForm.R, Math.Max(HeromForm.G - 5, 0), HeromForm.B)
                    If HeromForm.G = 0 Then Boombox.PlayQuickWave(Application.StartupPath & "\walk.wav")

                End If
            ElseIf ek = Keys.B Then
                If HeromForm.B < 255 Then
                    HeromForm = Color.FromArgb(HeromForm.A, HeromForm.R, HeromForm.G, Math.Min(HeromForm.B + 5, 255))
                    If HeromForm.B = 255 Then Boombox.PlayQuickWave(Application.StartupPath & "\walk.wav")

                End If
            ElseIf ek = Keys.N Then
                If HeromForm.B > 0 Then
                    HeromForm = Color.FromArgb(HeromForm.A, HeromForm.R, HeromForm.G, Math.Max(HeromForm.B - 5, 0))
                    If HeromForm.B = 0 Then Boombox.PlayQuickWave(Application.StartupPath & "\walk.wav")

                End If
            End If
            ' Writes the colour back. Only rows 0 to 3 set HooSet, and only when the value really
            ' changed: pressing R with red already at 255 leaves the colour equal, so
            ' ResetGradientBrushes is skipped.
            Select Case MnSelIndex
                Case 0 : HooSet = Not BorderOne.Equals(HeromForm) : BorderOne = HeromForm
                Case 1 : HooSet = Not BorderTwo.Equals(HeromForm) : BorderTwo = HeromForm
                Case 2 : HooSet = Not WindowOne.Equals(HeromForm) : WindowOne = HeromForm
                Case 3 : HooSet = Not WindowTwo.Equals(HeromForm) : WindowTwo = HeromForm
                Case 4 : SelBrsh.Color = HeromForm
                Case 5 : NABrsh.Color = HeromForm
                Case 6 : NASelBrsh.Color = HeromForm
                Case 7 : ImptBrsh.Color = HeromForm
            End Select
            If HooSet = True Then ResetGradientBrushes()
        ElseIf ek = Keys.Q Then
            Me.Close()
        End If
    End Sub

    Private Sub BattleControls(ByVal ek As Keys)

        ' Input is ignored while CurSource is above 4, during an animation (AnimCycle not 0), or
        ' while RunningState is not 0.
        If CurSource > 4 OrElse AnimCycle <> 0 OrElse RunningState <> 0 Then Exit Sub

        ' AttackSelMenu -1 is the top menu, whose rows 0 to 3 are attack, skills, items and run.
        ' Choosing any row except 3 stores it in AttackSelMenu to open that submenu.
        If AttackSelMenu = -1 Then
            If ek = Keys.Up Then
                If MnSelIndex <= 0 Then Exit Sub
                MnSelIndex -= 1
                Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
            ElseIf ek = Keys.Down Then
                If MnSelIndex >= 3 Then Exit Sub
                MnSelIndex += 1
                Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
            ElseIf ek = Keys.Right OrElse ek = Keys.Enter Then
                If MnSelIndex = 3 Then '//Run away
                    TryToRun(True)
                ElseIf MnSelIndex = 1 AndAlso (Battlers.PickFighter(CurSource).Status And StatusEffects.Irregular) = StatusEffects.Irregular Then
                    Boombox.PlayQuickWave(Application.StartupPath & "\walk.wav")
                Else
                    Boombox.PlayQuickWave(Application.StartupPath & "\Button 2.wav")
                    AttackSelMenu = MnSelIndex
                End If
            End If
        ElseIf ek = Keys.Back Then
            MnSelIndex = AttackSelMenu
            AttackSelMenu = -1
            SkillToUse = Nothing
            ItemToUse = Nothing
            Boombox.PlayQuickWave(Application.StartupPath & "\bootstep.wav")
        ElseIf AttackSelMenu = 0 Then
            If ek = Keys.Up OrElse ek = Keys.Left Then
                CurTarget = PreviousListFighter(CurTarget)
                Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
            ElseIf ek = Keys.Down OrElse ek = Keys.Right Then
                CurTarget = NextListFighter(CurTarget)
                Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
            ElseIf ek = Keys.Enter OrElse ek = Keys.Space Then
                Me.HitTarget = Not Battlers.PickFighter(CurSource).NextHitAttemptFails(Battlers.PickFighter(CurTarget), Ri)
                ' A hit starts the attack animation, and a miss goes straight to
                ' FinalizeAttack(False) with no animation.
                If Me.HitTarget = True Then AnimCycle = ATKANIMLENGTH Else FinalizeAttack(False)
            ElseIf ek = Keys.W Then
                ' W switches straight to the battle-won screen.
                MyMode = Dispmode.WinBattle
            End If
        ElseIf AttackSelMenu = 1 Then '//can choose from a long list, and the target cursor moves down to it as well
            ' Until a skill is chosen, the cursor moves over the skill slots 0 to SkillsSize - 1.
            ' Once a skill is chosen, the same keys move the target instead.
            If SkillToUse = Nothing Then
                If ek = Keys.Down Then
                    MnSelIndex += 1
                    If MnSelIndex > Fighter.SkillsSize - 1 Then
                        MnSelIndex = Fighter.SkillsSize - 1
                    Else
                        Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                    End If
                ElseIf ek = Keys.Up Then
                    MnSelIndex -= 1
                    If MnSelIndex < 0 Then
                        MnSelIndex = 0
                    Else
                        Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                    End If
                ElseIf ek = Keys.Right OrElse ek = Keys.Space OrElse ek = Keys.Enter Then
                    ' An empty slot, or a skill whose requirements CheckSkillRequirements rejects,
                    ' is refused with walk.wav and leaves SkillToUse Nothing.
                    If Battlers.PickFighter(CurSource).SkillList(MnSelIndex) <> Nothing Then
                        SkillToUse = Battlers.PickFighter(CurSource).SkillList(MnSelIndex)
                        If CheckSkillRequirements(SkillToUse) = False Then
                            SkillToUse = Nothing
                            Boombox.PlayQuickWave(Application.StartupPath & "\walk.wav")
                        Else
                            Boombox.PlayQuickWave(Application.StartupPath & "\Button 2.wav")
                        End If
                    Else
                        Boombox.PlayQuickWave(Application.StartupPath & "\walk.wav")
                    End If
                End If
            Else
                If ek = Keys.Up OrElse ek = Keys.Left Then
                    CurTarget = PreviousListFighter(CurTarget)
                    Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                ElseIf ek = Keys.Down OrElse ek = Keys.Right Then
                    CurTarget = NextListFighter(CurTarget)
                    Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                ElseIf ek = Keys.Space OrElse ek = Keys.Enter Then
                    ' The skill's cost is taken when the target is confirmed, before its animation
                    ' starts.
                    ConsumeSkillRequirements(SkillToUse)
                    AnimCycle = SKLANIMLENGTH
                End If
            End If
        ElseIf AttackSelMenu = 2 Then
            ' Items scroll the same way as the item screen's list: 11 rows plus Invoffset from 0
            ' to 501, with the item taken from Mystuff(MnSelIndex + Invoffset).
            If Me.ItemToUse = Nothing Then
                If ek = Keys.Up Then
                    MnSelIndex -= 1
                    If MnSelIndex < 0 Then
                        MnSelIndex = 0
                        Invoffset -= 1
                        If Invoffset < 0 Then
                            Invoffset = 0
                        Else
                            Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                        End If
                    Else
                        Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                    End If
                ElseIf ek = Keys.Down Then
                    MnSelIndex += 1
                    If MnSelIndex > 10 Then
                        MnSelIndex = 10
                        Invoffset += 1
                        If Invoffset > 501 Then
                            Invoffset = 501
                        Else
                            Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                        End If
                    Else
                        Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                    End If
                ElseIf ek = Keys.Right OrElse ek = Keys.Enter OrElse ek = Keys.Space Then
                    Me.ItemToUse = Mystuff(MnSelIndex + Invoffset).Item
                    Boombox.PlayQuickWave(Application.StartupPath & "\Button 2.wav")
                ElseIf ek = Keys.Back Then
                    AttackSelMenu = -1
                    Boombox.PlayQuickWave(Application.StartupPath & "\bootstep.wav")
                End If
            Else
                If ek = Keys.Up OrElse ek = Keys.Left Then
                    CurTarget = PreviousListFighter(CurTarget)
                    Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                ElseIf ek = Keys.Down OrElse ek = Keys.Right Then
                    CurTarget = NextListFighter(CurTarget)
                    Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
                ElseIf ek = Keys.Space OrElse ek = Keys.Enter Then
                    Boombox.PlayQuickWave(Application.StartupPath & "\Power Up 1.wav")
                    AnimCycle = ATKANIMLENGTH
                End If
            End If
        End If

    End Sub

End Class
End Namespace
