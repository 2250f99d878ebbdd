' Plays the frame-by-frame animation for skills that run in place of the base animations. It draws
' onto GFX once per call, so it has to be called again for each frame. Each call draws a box with
' the skill name, then counts AnimCycle down inside the branch for SkillToUse. Several branches
' start when the counter first lands on 99, where they set the real length, load AttackPicture,
' colour Darkener and start a sound; Drain keeps 99 as its length. The counts after that draw
' frames at positions worked out from Battlers, Battlers.Yof and Monstrects. At 0 a branch calls
' ResetNonBase and then Attack with the same skill.
Imports System.Drawing.Imaging
Imports Microsoft.DirectX.AudioVideoPlayback

Namespace Island
Partial Public Class Isla
    Inherits System.Windows.Forms.Form

#Region " Non-Base Animations (sections play instead of base animations) "
    ''' <summary>
    ''' A skill starts when AnimCycle is 100, so the decrement at the top of its branch lands on
    ''' Case 99. Every later call lowers the counter by one, and cycles with no matching Case draw
    ''' nothing but the name box. If SkillToUse matches no branch, AnimCycle is left unchanged.
    ''' </summary>
    Private Sub NonBaseAnimation()
        ' CenterX and CenterY hold a screen point in most branches, but AirBlast reuses CenterX as
        ' the ellipse diameter. Relx/Rely and Relm/Relz are float positions for the Bazooka and
        ' Volt projectiles.
        Dim CenterX, CenterY As Integer
        Dim Relx, Rely, Relm, Relz As Single

        DrawStylizedBox(220, 180, 340, 212)

        ' The width is measured only while TextLen is 0, so it is cached for the whole skill and
        ' cleared at the end of the method once AnimCycle reaches 0.
        If TextLen = 0 Then TextLen = GFX.MeasureString(SkillToUse.ToString(), Me.Font).Width

        ' Subtracting half the measured width centres the skill name on x = 280.
        GFX.DrawString(SkillToUse.ToString(), Me.Font, DfltBrsh, 280 - TextLen / 2, 190)

        ' Bazooka takes 19 ticks: it loads at 18, fits the line at 17, launches at 15 and flies
        ' through 14 down to 4. Ticks 16 and 3 to 1 draw nothing, and the hit lands at 0.
        If SkillToUse = Skills.Bazooka Then
            AnimCycle -= 1
            Select Case AnimCycle
                Case 99 'Initiation
                    ' Setting 19 here means the next call decrements to 18 and loads the bitmap,
                    ' so the first drawn frame comes three ticks later.
                    AnimCycle = 19
                Case 18
                    ' Relative bitmap names resolve against the current directory, which Load set
                    ' to Application.StartupPath, where the sound files are read too.
                    AttackPicture = New Bitmap("rotatingblocks.bmp")
                Case 17
                    SlopeIntercept = New Double(1) {}
                    ' Battlers(i) serves as battler i's x and Battlers.Yof(i) as its y. When both
                    ' x values match, dividing by 12 avoids a zero divisor. The shell's x then
                    ' never moves, and the line works out to the target's y at that x.
                    If Battlers(CurSource) = Battlers(CurTarget) Then
                        SlopeIntercept(0) = (Battlers.Yof(CurSource) - Battlers.Yof(CurTarget)) / 12
                    Else
                        ' Slope of the straight line from source to target. The flight below only
                        ' computes x and reads y off this line.
                        SlopeIntercept(0) = (Battlers.Yof(CurSource) - Battlers.Yof(CurTarget)) / (Battlers(CurSource) - Battlers(CurTarget))
                    End If
                    ' Intercept b = y - m·x, taken at the target, so the line passes exactly
                    ' through the target's point.
                    SlopeIntercept(1) = Battlers.Yof(CurTarget) - SlopeIntercept(0) * Battlers(CurTarget)
                Case 15
                    Boombox.PlayQuickWave(Application.StartupPath & "\Hardline Missile.wav")
                    'Slopeintercept(0) is the slope; slopeintercept(1) is the y-intercept
                    Relx = Convert.ToSingle(Battlers(CurSource))
                    Rely = Convert.ToSingle(SlopeIntercept(0) * Relx + SlopeIntercept(1))
                    ' Column 11 << 4 = 176 of the 16-pixel strip is the launch frame, drawn once
                    ' at the source x.
                    GFX.DrawImage(AttackPicture, Relx, Rely, New RectangleF(11 << 4, 0, 16, 16), GraphicsUnit.Pixel)
                Case 4 To 14 'animation cycle
                    ' With k = 15 - AnimCycle, x is at the source when k = 0 and on
                    ' the target when k = 12 (144 = 12 squared). The squared term makes the shell
                    ' speed up toward the target.
                    Relx = Convert.ToSingle(Battlers(CurTarget) - (1 - (15 - AnimCycle) * (15 - AnimCycle) / 144) * (Battlers(CurTarget) - Battlers(CurSource)))
                    Rely = Convert.ToSingle(SlopeIntercept(0) * Relx + SlopeIntercept(1))
                    ' The source column is 16·(AnimCycle - 4), so the strip plays from column 10
                    ' down to column 0 as the shell flies.
                    GFX.DrawImage(AttackPicture, Relx, Rely, New RectangleF((AnimCycle - 4) << 4, 0, 16, 16), GraphicsUnit.Pixel)
                Case 0
                    ResetNonBase()
                    Attack(Skills.Bazooka)
            End Select
        ElseIf SkillToUse = Skills.Impedance Then
            AnimCycle -= 1
            Select Case AnimCycle
                Case 99 'Initiation
                    ' Impedance runs 69 drawing ticks. Its looping sound starts here rather than
                    ' on a later tick.
                    AnimCycle = 70
                    Boombox.PlayQuickWave(Application.StartupPath & "\Time Box loop 1.wav", 131081)
                Case 1 To 69
                    CenterX = MidpointX(CurTarget)
                    CenterY = MidpointY(CurTarget)
                    ' Six 12-pixel dots are centred on the target at radius 2·AnimCycle and angle
                    ' AnimCycle/3 radians. The next two add π/3 and 2π/3, and the last three
                    ' negate both offsets, so the dots sit 60° apart. The ring shrinks as it
                    ' turns, from radius 138 at 69 to 2 at 1.
                    GFX.FillEllipse(Brushes.Snow, New Rectangle(Convert.ToInt32(CenterX - 6 + 2 * AnimCycle * Math.Cos(AnimCycle / 3)), CenterY - 6 + Convert.ToInt32(2 * AnimCycle * Math.Sin(AnimCycle / 3)), 12, 12))
                    GFX.FillEllipse(Brushes.Snow, New Rectangle(Convert.ToInt32(CenterX - 6 + 2 * AnimCycle * Math.Cos(AnimCycle / 3 + Math.PI / 3)), CenterY - 6 + Convert.ToInt32(2 * AnimCycle * Math.Sin(AnimCycle / 3 + Math.PI / 3)), 12, 12))
                    GFX.FillEllipse(Brushes.Snow, New Rectangle(Convert.ToInt32(CenterX - 6 + 2 * AnimCycle * Math.Cos(AnimCycle / 3 + 2 * Math.PI / 3)), CenterY - 6 + Convert.ToInt32(2 * AnimCycle * Math.Sin(AnimCycle / 3 + 2 * Math.PI / 3)), 12, 12))
                    GFX.FillEllipse(Brushes.Snow, New Rectangle(Convert.ToInt32(CenterX - 6 - 2 * AnimCycle * Math.Cos(AnimCycle / 3)), CenterY - 6 - Convert.ToInt32(2 * AnimCycle * Math.Sin(AnimCycle / 3)), 12, 12))
                    GFX.FillEllipse(Brushes.Snow, New Rectangle(Convert.ToInt32(CenterX - 6 - 2 * AnimCycle * Math.Cos(AnimCycle / 3 + Math.PI / 3)), CenterY - 6 - Convert.ToInt32(2 * AnimCycle * Math.Sin(AnimCycle / 3 + Math.PI / 3)), 12, 12))
                    GFX.FillEllipse(Brushes.Snow, New Rectangle(Convert.ToInt32(CenterX - 6 - 2 * AnimCycle * Math.Cos(AnimCycle / 3 + 2 * Math.PI / 3)), CenterY - 6 - Convert.ToInt32(2 * AnimCycle * Math.Sin(AnimCycle / 3 + 2 * Math.PI / 3)), 12, 12))
                    ' The second sound plays three ticks before the hit at 0.
                    If AnimCycle = 3 Then Boombox.PlayQuickWave(Application.StartupPath & "\Grappling Hook.wav")
                Case 0
                    ResetNonBase()
                    Attack(Skills.Impedance)
            End Select
        ElseIf SkillToUse = Skills.Sleep Then
            AnimCycle -= 1
            Select Case AnimCycle
                Case 99 'Initiation
                    AttackPicture = New Bitmap("moon.bmp")
                    AttackPicture.MakeTransparent()
                    ' Darkener is a half-transparent brush that fills the beam triangle in the
                    ' Sleep frames.
                    Darkener.Color = Color.FromArgb(128, 96, 255, 255)
                    AnimCycle = 47
                    Boombox.PlayQuickWave(Application.StartupPath & "\Battleship loop.wav", 131081)
                Case 11 To 46
                    CenterX = MidpointX(CurTarget)
                    CenterY = MidpointY(CurTarget)
                    ' Triangle from apex (CenterX, (c - 11)·CenterY \ 35) to a base at CenterY +
                    ' 12 with half-width (c - 10)·(CenterY / 4) \ 35. At c = 46 the apex sits at
                    ' CenterY over a wide base. At c = 11 the apex reaches y 0 and the base is
                    ' only slightly wider than a point, so the beam stretches up to the top and
                    ' narrows. Integer division keeps the Point coordinates whole.
                    GFX.FillPolygon(Darkener, New Point() {New Point(CenterX, (AnimCycle - 11) * CenterY \ 35), New Point(CenterX - (AnimCycle - 10) * (CenterY >> 2) \ 35, CenterY + 12), New Point(CenterX + (AnimCycle - 10) * (CenterY >> 2) \ 35, CenterY + 12)})
                    ' The moon rises from CenterY - 16 to y 0 in step with the apex. The source
                    ' column 38·((c Mod 18) >> 1) picks one of nine 38-pixel frames, and each
                    ' frame shows for two ticks. For example, c = 46 gives 10 >> 1 = 5, which is
                    ' column 190.
                    GFX.DrawImage(AttackPicture, CenterX - 19, (AnimCycle - 11) * (CenterY - 16) \ 35, New Rectangle(38 * ((AnimCycle Mod 18) >> 1), 0, 38, 32), GraphicsUnit.Pixel)
                Case 10
                    ' At tick 10 the moon sits at the top of the screen, showing frame column 190,
                    ' while the beam sound starts.
                    GFX.DrawImage(AttackPicture, MidpointX(CurTarget) - 19, 0, New Rectangle(190, 0, 38, 32), GraphicsUnit.Pixel)
                    Boombox.PlayQuickWave(Application.StartupPath & "\Beam.wav")
                Case 1 To 9
                    ' For the last nine ticks the moon stays at the top and keeps cycling frames,
                    ' with no beam drawn.
                    GFX.DrawImage(AttackPicture, MidpointX(CurTarget) - 19, 0, New Rectangle(38 * ((AnimCycle Mod 18) >> 1), 0, 38, 32), GraphicsUnit.Pixel)
                Case 0
                    ResetNonBase()
                    Attack(Skills.Sleep)
            End Select
        ElseIf SkillToUse = Skills.Water Then
            AnimCycle -= 1
            Select Case AnimCycle
                Case 99
                    ' Water waits through 23 to 20 after the load at 24, then draws 20 frames from
                    ' 19 down to 0.
                    AnimCycle = 25
                Case 24
                    AttackPicture = New Bitmap("wet.bmp")
                    AttackPicture.MakeTransparent(Color.White)
                ' The source column is 32·(10 - c Mod 10). c = 19 gives 32, and c = 10 or c = 0
                ' gives 320, so columns 1 to 10 play twice over, each scaled from 32 to 64 pixels.
                Case 0 To 19
                    ' Indices above 4 are monsters: the effect is centred on the monster's
                    ' Monstrects size, offset by half the 64-pixel box. Indices up to 4 use a
                    ' fixed -24/-20 offset from the battler's point.
                    If CurTarget > 4 Then
                        GFX.DrawImage(AttackPicture, New Rectangle(Battlers(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width >> 1) - 32, Battlers.Yof(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height >> 1) - 32, 64, 64), 32 * (10 - AnimCycle Mod 10), 0, 32, 32, GraphicsUnit.Pixel)
                    Else
                        GFX.DrawImage(AttackPicture, New Rectangle(Battlers(CurTarget) - 24, Battlers.Yof(CurTarget) - 20, 64, 64), 32 * (10 - AnimCycle Mod 10), 0, 32, 32, GraphicsUnit.Pixel)
                    End If

                    ' Because 0 falls inside the drawn range, the last frame is still drawn on the
                    ' tick that calls Attack.
                    If AnimCycle = 19 Then
                        Boombox.PlayQuickWave(Application.StartupPath & "\Wading Fast.wav")
                    ElseIf AnimCycle = 0 Then
                        ResetNonBase()
                        Attack(Skills.Water)
                    End If
            End Select

        ElseIf SkillToUse = Skills.Earth Then
            AnimCycle -= 1
            Select Case AnimCycle
                Case 99
                    AnimCycle = 25
                Case 24
                    AttackPicture = New Bitmap("dirty.bmp")
                    AttackPicture.MakeTransparent(Color.Green)
                ' Earth follows the same timing and placement as Water but uses 30-pixel source
                ' frames on a green key colour, scaled to 64.
                Case 0 To 19
                    If CurTarget > 4 Then
                        GFX.DrawImage(AttackPicture, New Rectangle(Battlers(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width >> 1) - 32, Battlers.Yof(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height >> 1) - 32, 64, 64), 30 * (10 - AnimCycle Mod 10), 0, 30, 30, GraphicsUnit.Pixel)
                    Else
                        GFX.DrawImage(AttackPicture, New Rectangle(Battlers(CurTarget) - 24, Battlers.Yof(CurTarget) - 20, 64, 64), 30 * (10 - AnimCycle Mod 10), 0, 30, 30, GraphicsUnit.Pixel)
                    End If

                    If AnimCycle = 19 Then
                        Boombox.PlayQuickWave(Application.StartupPath & "\Earth slow.wav")
                    ElseIf AnimCycle = 0 Then
                        ResetNonBase()
                        Attack(Skills.Earth)
                    End If
            End Select

        ElseIf SkillToUse = Skills.Ice Then
            AnimCycle -= 1
            Select Case AnimCycle
                Case 99
                    AnimCycle = 11
                Case 10
                    AttackPicture = New Bitmap("cold.bmp")
                    AttackPicture.MakeTransparent(Color.White)
                ' The source column is 33·(9 - c Mod 9): c = 9 and c = 0 both give 297, and c = 8
                ' to 1 give 33 to 264, each scaled to 66 pixels.
                Case 0 To 9
                    If CurTarget > 4 Then
                        GFX.DrawImage(AttackPicture, New Rectangle(Battlers(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width >> 1) - 33, Battlers.Yof(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height >> 1) - 33, 66, 66), 33 * (9 - AnimCycle Mod 9), 0, 33, 33, GraphicsUnit.Pixel)
                    Else
                        GFX.DrawImage(AttackPicture, New Rectangle(Battlers(CurTarget) - 25, Battlers.Yof(CurTarget) - 17, 66, 66), 33 * (9 - AnimCycle Mod 9), 0, 33, 33, GraphicsUnit.Pixel)
                    End If

                    If AnimCycle = 9 Then
                        Boombox.PlayQuickWave(Application.StartupPath & "\Hit pipe.wav")
                    ElseIf AnimCycle = 0 Then
                        ResetNonBase()
                        Attack(Skills.Ice)
                    End If
            End Select
        ElseIf SkillToUse = Skills.Wind Then
            AnimCycle -= 1
            Select Case AnimCycle
                Case 99
                    AnimCycle = 23
                Case 22
                    AttackPicture = New Bitmap("windy.bmp")
                    AttackPicture.MakeTransparent(Color.White)
                ' Over 18 ticks, 9 - c Mod 9 sweeps columns 1 to 9 twice (c = 17 to 9, then 8 to
                ' 0), so Wind plays its strip twice.
                Case 0 To 17
                    If CurTarget > 4 Then
                        GFX.DrawImage(AttackPicture, New Rectangle(Battlers(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width >> 1) - 33, Battlers.Yof(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height >> 1) - 33, 66, 66), 33 * (9 - AnimCycle Mod 9), 0, 33, 33, GraphicsUnit.Pixel)
                    Else
                        GFX.DrawImage(AttackPicture, New Rectangle(Battlers(CurTarget) - 25, Battlers.Yof(CurTarget) - 17, 66, 66), 33 * (9 - AnimCycle Mod 9), 0, 33, 33, GraphicsUnit.Pixel)
                    End If

                    If AnimCycle = 17 Then
                        Boombox.PlayQuickWave(Application.StartupPath & "\Space Dust.wav")
                    ElseIf AnimCycle = 0 Then
                        ResetNonBase()
                        Attack(Skills.Wind)
                    End If
            End Select

        ElseIf SkillToUse = Skills.Volt Then
            AnimCycle -= 1
            Select Case AnimCycle
                Case 99
                    AttackPicture = New Bitmap("diisch.bmp")
                    AttackPicture.MakeTransparent(Color.White)
                    SlopeIntercept = New Double(1) {}
                    ' Volt fits its source-to-target line at initiation without the equal-x case
                    ' that Bazooka handles.
                    SlopeIntercept(0) = (Battlers.Yof(CurSource) - Battlers.Yof(CurTarget)) / (Battlers(CurSource) - Battlers(CurTarget))
                    SlopeIntercept(1) = Battlers.Yof(CurTarget) - SlopeIntercept(0) * Battlers(CurTarget)
                    AnimCycle = 16         '16 cycles: 0-fifteen for animation. 
                Case 0 To 15
                    ' Relm starts half a span past the target and ends at the midpoint. For
                    ' example, source x 100 and target x 400 give 550 at AnimCycle 15 and 250 at
                    ' 0.
                    Relm = Convert.ToSingle(Battlers(CurSource) + (0.5 + AnimCycle / 15) * (Battlers(CurTarget) - Battlers(CurSource)))
                    Relz = Convert.ToSingle(SlopeIntercept(0) * Relm + SlopeIntercept(1))
                    ' Each 61x15 frame is drawn centred on (Relm, Relz), and the strip repeats
                    ' every four ticks through AnimCycle Mod 4.
                    GFX.DrawImage(AttackPicture, Relm - 30, Relz - 7, New RectangleF((AnimCycle Mod 4) * 61, 0, 61, 15), GraphicsUnit.Pixel)
                    If AnimCycle = 15 Then
                        Boombox.PlayQuickWave(Application.StartupPath & "\Blaster.wav")
                    ElseIf AnimCycle = 0 Then
                        ResetNonBase()
                        Attack(Skills.Volt)
                    End If
            End Select
        ElseIf SkillToUse = Skills.Fire Then
            AnimCycle -= 1
            Select Case AnimCycle
                Case 99
                    AnimCycle = 11
                Case 10
                    AttackPicture = New Bitmap("hot.bmp")
                    AttackPicture.MakeTransparent(Color.White)
                Case 0 To 9
                    If CurTarget > 4 Then
                        GFX.DrawImage(AttackPicture, New Rectangle(Battlers(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width >> 1) - 33, Battlers.Yof(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height >> 1) - 33, 66, 66), 33 * (9 - AnimCycle Mod 9), 0, 33, 33, GraphicsUnit.Pixel)
                    Else
                        GFX.DrawImage(AttackPicture, New Rectangle(Battlers(CurTarget) - 25, Battlers.Yof(CurTarget) - 17, 66, 66), 33 * (9 - AnimCycle Mod 9), 0, 33, 33, GraphicsUnit.Pixel)
                    End If

                    If AnimCycle = 9 Then
                        Boombox.PlayQuickWave(Application.StartupPath & "\Fire loop.wav")
                    ElseIf AnimCycle = 0 Then
                        ResetNonBase()
                        Attack(Skills.Fire)
                    End If
            End Select
        ElseIf SkillToUse = Skills.Hit Then
            AnimCycle -= 1
            Select Case AnimCycle
                Case 99
                    ' ATKANIMLENGTH sets the length, but only ticks 11 to 0 draw.
                    AnimCycle = ATKANIMLENGTH
                Case 0 To 11
                    If CurTarget > 4 Then
                        ' Frames come from row 33 of the shared Animations sheet at column
                        ' 33·(ATKANIMLENGTH - AnimCycle), so they move right as the counter falls.
                        GFX.DrawImage(Animations, Battlers(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width >> 1) - 16, Battlers.Yof(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height >> 1) - 16, New Rectangle(33 * (ATKANIMLENGTH - AnimCycle), 33, 33, 33), GraphicsUnit.Pixel)
                    Else
                        GFX.DrawImage(Animations, Battlers(CurTarget) - 8, Battlers.Yof(CurTarget) - 4, New Rectangle(33 * (ATKANIMLENGTH - AnimCycle), 33, 33, 33), GraphicsUnit.Pixel)
                    End If

                    ' Two impact sounds play six ticks apart, at 11 and 5.
                    If AnimCycle = 11 Then
                        Boombox.PlayQuickWave(Application.StartupPath & "\Fist2.wav")
                    ElseIf AnimCycle = 5 Then
                        Boombox.PlayQuickWave(Application.StartupPath & "\Fist1.wav")
                    ElseIf AnimCycle = 0 Then
                        ResetNonBase()
                        Attack(Skills.Hit)
                    End If
            End Select
        ElseIf SkillToUse = Skills.Bite Then
            AnimCycle -= 1
            Select Case AnimCycle
                Case 99
                    ' Bite is four frames long, from row 66 at columns 23·(4 - c): 23 at c = 3 and
                    ' 92 at c = 0.
                    AnimCycle = 4
                    Boombox.PlayQuickWave(Application.StartupPath & "\Hit wall.wav")
                Case 0 To 3
                    If CurTarget > 4 Then
                        GFX.DrawImage(Animations, Battlers(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width >> 1) - 16, Battlers.Yof(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height >> 1) - 16, New Rectangle(23 * (4 - AnimCycle), 66, 23, 22), GraphicsUnit.Pixel)
                    Else
                        GFX.DrawImage(Animations, Battlers(CurTarget) - 8, Battlers.Yof(CurTarget) - 4, New Rectangle(23 * (4 - AnimCycle), 66, 23, 22), GraphicsUnit.Pixel)
                    End If
                    If AnimCycle = 0 Then
                        ResetNonBase()
                        Attack(Skills.Bite)
                    End If
            End Select
        ElseIf SkillToUse = Skills.Transmit Then
            AnimCycle -= 1
            Select Case AnimCycle
                Case 99
                    AnimCycle = 4
                    Boombox.PlayQuickWave(Application.StartupPath & "\Hit wall.wav")
                Case 0 To 3
                    If CurTarget > 4 Then
                        ' Transmit uses Bite's timing and layout but takes its frames from row 99,
                        ' offset 198 pixels to the right.
                        GFX.DrawImage(Animations, Battlers(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width >> 1) - 16, Battlers.Yof(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height >> 1) - 16, New Rectangle(23 * (4 - AnimCycle) + 198, 99, 23, 22), GraphicsUnit.Pixel)
                    Else
                        GFX.DrawImage(Animations, Battlers(CurTarget) - 8, Battlers.Yof(CurTarget) - 4, New Rectangle(23 * (4 - AnimCycle) + 198, 99, 23, 22), GraphicsUnit.Pixel)
                    End If
                    If AnimCycle = 0 Then
                        ResetNonBase()
                        Attack(Skills.Transmit)
                    End If
            End Select
        ElseIf SkillToUse = Skills.AirBlast Then
            AnimCycle -= 1
            Select Case AnimCycle
                Case 99
                    AnimCycle = 49
                    Boombox.PlayQuickWave(Application.StartupPath & "\Rocket Takeoff.wav")
                Case 1 To 48
                    ' CenterX here is a diameter of (50 - c)·8: 16 at c = 48, growing to 392 at c
                    ' = 1.
                    CenterX = (50 - AnimCycle) << 3
                    ' Alpha is 63 + 4c: 255 at c = 48, falling to 67 at c = 1, so the blast fades
                    ' as it grows.
                    Darkener.Color = Color.FromArgb(63 + (AnimCycle << 2), Color.YellowGreen)
                    If CurTarget <= 4 Then
                        ' A top of 181 - d/2 keeps the ellipse centred on y = 181. For targets up
                        ' to index 4 it spreads right from HALFWIDTH, and for the rest it spreads
                        ' left so its right edge stays at HALFWIDTH.
                        GFX.FillEllipse(Darkener, HALFWIDTH, 181 - (CenterX >> 1), CenterX, CenterX)
                    Else
                        GFX.FillEllipse(Darkener, HALFWIDTH - CenterX, 181 - (CenterX >> 1), CenterX, CenterX)
                    End If
                Case 0
                    ResetNonBase()
                    Attack(Skills.AirBlast)
            End Select
        ElseIf SkillToUse = Skills.Drain Then
            AnimCycle -= 1
            Select Case AnimCycle
                ' Drain does not reset AnimCycle, so its run counts from 98 down. Ticks 42 to 1
                ' are skipped by the jump at 43.
                Case 99
                    AttackPicture = New Bitmap("drain.bmp")
                    Darkener.Color = Color.FromArgb(50, Color.Thistle)
                    AttackPicture.MakeTransparent(Color.White)
                    Boombox.PlayQuickWave(Application.StartupPath & "\UFO 2.wav")
                Case 89 To 98
                    If CurTarget > 4 Then
                        GFX.DrawImage(AttackPicture, Battlers(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width >> 1) - 17, Battlers.Yof(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height >> 1) - 36, New Rectangle(33 * (AnimCycle Mod 4), 0, 33, 30), GraphicsUnit.Pixel)
                    Else
                        GFX.DrawImage(AttackPicture, Battlers(CurTarget) - 9, Battlers.Yof(CurTarget) - 6, New Rectangle(33 * (AnimCycle Mod 4), 0, 33, 30), GraphicsUnit.Pixel)
                    End If
                    ' The tint covers the whole client area after the sprite, so the sprite is
                    ' tinted as well.
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                Case 69 To 88
                    If CurTarget > 4 Then
                        CenterX = Battlers(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width >> 1) - 17
                        CenterY = Battlers.Yof(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height >> 1) - 36
                        GFX.DrawImage(AttackPicture, CenterX, CenterY, New Rectangle(33 * (AnimCycle Mod 4), 0, 33, 30), GraphicsUnit.Pixel)
                    Else
                        CenterX = Battlers(CurTarget) - 9
                        CenterY = Battlers.Yof(CurTarget) - 6
                        GFX.DrawImage(AttackPicture, CenterX, CenterY, New Rectangle(33 * (AnimCycle Mod 4), 0, 33, 30), GraphicsUnit.Pixel)
                    End If
                    ' Three dots 120° apart circle at 20 by 10 pixels, at angle c·π/8. Their base
                    ' y is CenterY·(c - 69)/20, so they rise from 19/20 of the target's height at
                    ' c = 88 to y 0 at c = 69.
                    GFX.FillEllipse(Brushes.Purple, New Rectangle(CenterX + 13 + Convert.ToInt32(20 * Math.Cos(AnimCycle * Math.PI / 8)), Convert.ToInt32(CenterY * (AnimCycle - 69) / 20 + 10 * Math.Sin(AnimCycle * Math.PI / 8)), 8, 8))
                    GFX.FillEllipse(Brushes.Purple, New Rectangle(CenterX + 13 + Convert.ToInt32(20 * Math.Cos(2 * Math.PI / 3 + AnimCycle * Math.PI / 8)), Convert.ToInt32(CenterY * (AnimCycle - 69) / 20 + 10 * Math.Sin(2 * Math.PI / 3 + AnimCycle * Math.PI / 8)), 8, 8))
                    GFX.FillEllipse(Brushes.Purple, New Rectangle(CenterX + 13 + Convert.ToInt32(20 * Math.Cos(4 * Math.PI / 3 + AnimCycle * Math.PI / 8)), Convert.ToInt32(CenterY * (AnimCycle - 69) / 20 + 10 * Math.Sin(4 * Math.PI / 3 + AnimCycle * Math.PI / 8)), 8, 8))
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                Case 49 To 68
                    If CurTarget > 4 Then
                        GFX.DrawImage(AttackPicture, Battlers(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width >> 1) - 17, Battlers.Yof(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height >> 1) - 36, New Rectangle(33 * (AnimCycle Mod 4), 0, 33, 30), GraphicsUnit.Pixel)
                    Else
                        GFX.DrawImage(AttackPicture, Battlers(CurTarget) - 9, Battlers.Yof(CurTarget) - 6, New Rectangle(33 * (AnimCycle Mod 4), 0, 33, 30), GraphicsUnit.Pixel)
                    End If

                    ' The same centring rules, applied to the source, give the point where the
                    ' drained dots end up.
                    If CurSource <= 4 Then
                        CenterX = Battlers(CurSource) - 9
                        CenterY = Battlers.Yof(CurSource) - 6
                    Else
                        CenterX = Battlers(CurSource) + (Monstrects(Battlers.PickFighter(CurSource).IDNumber - FIRSTENEMYIDNUM).Width >> 1) - 17
                        CenterY = Battlers.Yof(CurSource) + (Monstrects(Battlers.PickFighter(CurSource).IDNumber - FIRSTENEMYIDNUM).Height >> 1) - 36
                    End If

                    ' The sine and cosine are swapped here and the base y is CenterY·(68 - c)/20,
                    ' so the dots fall from y 0 at c = 68 to 19/20 of the source's height at c =
                    ' 49.
                    GFX.FillEllipse(Brushes.Purple, New Rectangle(CenterX + 13 + Convert.ToInt32(20 * Math.Sin(AnimCycle * Math.PI / 8)), Convert.ToInt32(CenterY * (68 - AnimCycle) / 20 + 10 * Math.Cos(AnimCycle * Math.PI / 8)), 8, 8))
                    GFX.FillEllipse(Brushes.Purple, New Rectangle(CenterX + 13 + Convert.ToInt32(20 * Math.Sin(2 * Math.PI / 3 + AnimCycle * Math.PI / 8)), Convert.ToInt32(CenterY * (68 - AnimCycle) / 20 + 10 * Math.Cos(2 * Math.PI / 3 + AnimCycle * Math.PI / 8)), 8, 8))
                    GFX.FillEllipse(Brushes.Purple, New Rectangle(CenterX + 13 + Convert.ToInt32(20 * Math.Sin(4 * Math.PI / 3 + AnimCycle * Math.PI / 8)), Convert.ToInt32(CenterY * (68 - AnimCycle) / 20 + 10 * Math.Cos(4 * Math.PI / 3 + AnimCycle * Math.PI / 8)), 8, 8))
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                Case 44 To 48
                    If CurTarget > 4 Then
                        GFX.DrawImage(AttackPicture, Battlers(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width >> 1) - 17, Battlers.Yof(CurTarget) + (Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height >> 1) - 36, New Rectangle(33 * (AnimCycle Mod 4), 0, 33, 30), GraphicsUnit.Pixel)
                    Else
                        GFX.DrawImage(AttackPicture, Battlers(CurTarget) - 9, Battlers.Yof(CurTarget) - 6, New Rectangle(33 * (AnimCycle Mod 4), 0, 33, 30), GraphicsUnit.Pixel)
                    End If
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                Case 43
                    ' Jumping to 1 means the next call decrements to 0 and finishes the skill at
                    ' once.
                    AnimCycle = 1
                Case 0
                    ResetNonBase()
                    Attack(Skills.Drain)
            End Select
        End If

        ' Clearing the cached width makes the next skill's name get measured again.
        If AnimCycle = 0 Then TextLen = 0
    End Sub
#End Region
End Class
End Namespace
