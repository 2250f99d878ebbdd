' Draws the battle command and item menus, runs the enemy turn timer that picks a target and an
' action, animates plain attacks according to the attacker's weapon, draws floating damage popups
' and counts down item use. Each call draws one frame and moves a countdown on by one. The methods
' share the form's battle state: CurSource and CurTarget choose fighters from Battlers, and
' AnimCycle counts animation frames down to 0. At 0 the action is resolved through Attack or
' UseItem. ProcessBattlingEnemies sets SkillToUse, HitTarget and AnimCycle for the animation code
' to use.
Imports System.Drawing.Graphics, System.Threading.Thread, System.Math
Imports Microsoft.DirectX.AudioVideoPlayback
Imports System.Windows.Forms.Application

Namespace Island
Partial Public Class Isla : Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Draws the four-command column and a panel with six skill slots of the current source
    ''' fighter. Slot i sits at x 135, y 10 + 15 * i. The slot whose index equals MnSelIndex uses
    ''' SelBrsh, or NASelBrsh when CheckSkillRequirements rejects the skill. Every other slot uses
    ''' DfltBrsh. A slot value of 0 or less shows "---".
    ''' </summary>
    Private Sub DrawSkillMenu()
        ' Height 4 * 15 + 60 = 120 leaves room for four command rows, 15 px apart, from y 10.
        DrawStylizedBox(0, 0, 90, 4 * 15 + 60)
        GFX.DrawString("Attack", Font, DfltBrsh, 15, 10)
        GFX.DrawString("Skill", Font, DfltBrsh, 15, 25)
        GFX.DrawString("Item", Font, DfltBrsh, 15, 40)
        GFX.DrawString("Run", Font, DfltBrsh, 15, 55)
        DrawStylizedBox(2 * 60, 0, FULLWIDTH, 6 * 30)

        ' The With block looks up PickFighter(CurSource) once for all six slot checks below.
        With Battlers.PickFighter(CurSource)
            ' Each of the six blocks below follows this same pattern and changes only the slot
            ' index and the y offset. An empty selected slot still uses SelBrsh, because no
            ' requirement check is made for it.
            If MnSelIndex = 0 Then
                If .SkillList(0) > 0 Then
                    If CheckSkillRequirements(.SkillList(0)) Then
                        GFX.DrawString(.SkillList(0).ToString, Font, SelBrsh, 2 * 60 + 15, 10)
                    Else
                        GFX.DrawString(.SkillList(0).ToString, Font, NASelBrsh, 2 * 60 + 15, 10)
                    End If
                Else : GFX.DrawString("---", Font, SelBrsh, 2 * 60 + 15, 10)
                End If
            Else
                ' Unselected slots skip CheckSkillRequirements, so an unusable skill looks the
                ' same as a usable one until it is highlighted.
                If .SkillList(0) > 0 Then
                    GFX.DrawString(.SkillList(0).ToString, Font, DfltBrsh, 2 * 60 + 15, 10)
                Else : GFX.DrawString("---", Font, DfltBrsh, 2 * 60 + 15, 10)
                End If
            End If
            If MnSelIndex = 1 Then
                If .SkillList(1) > 0 Then
                    If CheckSkillRequirements(.SkillList(1)) Then
                        GFX.DrawString(.SkillList(1).ToString, Font, SelBrsh, 2 * 60 + 15, 10 + 15)
                    Else
                        GFX.DrawString(.SkillList(1).ToString, Font, NASelBrsh, 2 * 60 + 15, 10 + 15)
                    End If
                Else : GFX.DrawString("---", Font, SelBrsh, 2 * 60 + 15, 10 + 15)
                End If
            Else
                If .SkillList(1) > 0 Then
                    GFX.DrawString(.SkillList(1).ToString, Font, DfltBrsh, 2 * 60 + 15, 10 + 15)
                Else : GFX.DrawString("---", Font, DfltBrsh, 2 * 60 + 15, 10 + 15)
                End If
            End If
            If MnSelIndex = 2 Then
                If .SkillList(2) > 0 Then
                    If CheckSkillRequirements(.SkillList(2)) Then
                        GFX.DrawString(.SkillList(2).ToString, Font, SelBrsh, 2 * 60 + 15, 10 + 30)
                    Else
                        GFX.DrawString(.SkillList(2).ToString, Font, NASelBrsh, 2 * 60 + 15, 10 + 30)
                    End If
                Else : GFX.DrawString("---", Font, SelBrsh, 2 * 60 + 15, 10 + 30)
                End If
            Else
                If .SkillList(2) > 0 Then
                    GFX.DrawString(.SkillList(2).ToString, Font, DfltBrsh, 2 * 60 + 15, 10 + 30)
                Else : GFX.DrawString("---", Font, DfltBrsh, 2 * 60 + 15, 10 + 30)
                End If
            End If
            If MnSelIndex = 3 Then
                If .SkillList(3) > 0 Then
                    If CheckSkillRequirements(.SkillList(3)) Then
                        GFX.DrawString(.SkillList(3).ToString, Font, SelBrsh, 2 * 60 + 15, 10 + 45)
                    Else
                        GFX.DrawString(.SkillList(3).ToString, Font, NASelBrsh, 2 * 60 + 15, 10 + 45)
                    End If
                Else : GFX.DrawString("---", Font, SelBrsh, 2 * 60 + 15, 10 + 45)
                End If
            Else
                If .SkillList(3) > 0 Then
                    GFX.DrawString(.SkillList(3).ToString, Font, DfltBrsh, 2 * 60 + 15, 10 + 45)
                Else : GFX.DrawString("---", Font, DfltBrsh, 2 * 60 + 15, 10 + 45)
                End If
            End If
            If MnSelIndex = 4 Then
                If .SkillList(4) > 0 Then
                    If CheckSkillRequirements(.SkillList(4)) Then
                        GFX.DrawString(.SkillList(4).ToString, Font, SelBrsh, 2 * 60 + 15, 10 + 60)
                    Else
                        GFX.DrawString(.SkillList(4).ToString, Font, NASelBrsh, 2 * 60 + 15, 10 + 60)
                    End If
                Else : GFX.DrawString("---", Font, SelBrsh, 2 * 60 + 15, 10 + 60)
                End If
            Else
                If .SkillList(4) > 0 Then
                    GFX.DrawString(.SkillList(4).ToString, Font, DfltBrsh, 2 * 60 + 15, 10 + 60)
                Else : GFX.DrawString("---", Font, DfltBrsh, 2 * 60 + 15, 10 + 60)
                End If
            End If
            If MnSelIndex = 5 Then
                If .SkillList(5) > 0 Then
                    If CheckSkillRequirements(.SkillList(5)) Then
                        GFX.DrawString(.SkillList(5).ToString, Font, SelBrsh, 2 * 60 + 15, 10 + 75)
                    Else
                        GFX.DrawString(.SkillList(5).ToString, Font, NASelBrsh, 2 * 60 + 15, 10 + 75)
                    End If
                Else : GFX.DrawString("---", Font, SelBrsh, 2 * 60 + 15, 10 + 75)
                End If
            Else
                If .SkillList(5) > 0 Then
                    GFX.DrawString(.SkillList(5).ToString, Font, DfltBrsh, 2 * 60 + 15, 10 + 75)
                Else : GFX.DrawString("---", Font, DfltBrsh, 2 * 60 + 15, 10 + 75)
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Lists 11 inventory rows, Mystuff(Invoffset) through Mystuff(Invoffset + 10), at y 10 + 15 *
    ''' row. Mystuff must therefore hold at least Invoffset + 11 entries. Rows with quantity 0 or
    ''' less show "-". A row is highlighted only while no item has been chosen, so the highlight
    ''' goes away once ItemToUse is set.
    ''' </summary>
    Private Sub DrawBattleItemMenu()
        ' Height 1 + 180 + 180 + 1 = 362 pixels.
        DrawStylizedBox(HALFWIDTH, 0, 2 * HALFWIDTH, 1 + 6 * 30 + 12 * 15 + 1)
        For Ctr As Integer = 0 To 10
            If Mystuff(Ctr + Invoffset).Quantity > 0 Then
                If MnSelIndex = Ctr AndAlso ItemToUse = InvItemTypes.NoItem Then
                    GFX.DrawString(ItemNames(Mystuff(Ctr + Invoffset).Item), Font, SelBrsh, HALFWIDTH + 15, 10 + 15 * Ctr)
                    ' The "00" format pads the quantity to two digits, so 7 prints as "07". The
                    ' count sits 100 px right of the name.
                    GFX.DrawString(Mystuff(Ctr + Invoffset).Quantity.ToString("00"), Font, SelBrsh, 100 + HALFWIDTH + 15, 10 + 15 * Ctr)
                Else
                    GFX.DrawString(ItemNames(Mystuff(Ctr + Invoffset).Item), Font, DfltBrsh, HALFWIDTH + 15, 10 + 15 * Ctr)
                    GFX.DrawString(Mystuff(Ctr + Invoffset).Quantity.ToString("00"), Font, DfltBrsh, 100 + HALFWIDTH + 15, 10 + 15 * Ctr)
                End If
            Else
                If MnSelIndex = Ctr AndAlso ItemToUse = InvItemTypes.NoItem Then
                    GFX.DrawString("-", Font, SelBrsh, HALFWIDTH + 15, 10 + 15 * Ctr)
                Else : GFX.DrawString("-", Font, DfltBrsh, HALFWIDTH + 15, 10 + 15 * Ctr)
                End If
            End If
        Next Ctr
    End Sub
    ''' <summary>
    ''' Runs one tick of the current enemy's turn. The 20-tick wait and the blink use t, which this
    ''' file shares only with this method. When the wait ends, the method picks CurTarget and
    ''' chooses between a plain attack and a skill. It then either starts an animation by setting
    ''' AnimCycle or, on a miss, calls FinalizeAttack at once.
    ''' </summary>
    Private Sub ProcessBattlingEnemies()
        t += 1
        ' The source outline blinks on ticks 10, 12 and 14.
        If t = 10 OrElse t = 12 OrElse t = 14 Then
            ' The outline uses the size of the source's Monstrects entry, indexed by IDNumber -
            ' FIRSTENEMYIDNUM, placed at the source's battle position.
            GFX.DrawRectangle(HighlightPen, New Rectangle(New Point(Battlers(CurSource), Battlers.Yof(CurSource)), Monstrects(Battlers.PickFighter(CurSource).IDNumber - FIRSTENEMYIDNUM).Size))
        End If
        ' The enemy acts only after 20 ticks, and t restarts for the next one.
        If t >= 20 Then
            t = 0
            ' A pending counter overrides all random targeting.
            If Battlers.PickFighter(CurSource).CounteringTarget > -1 Then
                CurTarget = Battlers.PickFighter(CurSource).CounteringTarget
            ElseIf (Battlers.PickFighter(CurSource)(StatusEffects.Confused) AndAlso CurSource > 4) OrElse (Battlers.PickFighter(CurSource)(StatusEffects.Headache) AndAlso CurSource <= 4) Then
                ' Picks the n-th living fighter. A random n in [0, EnemyTeamSize) is counted down
                ' past each non-empty, non-knocked-out slot. Example: n = 1, slot 5 knocked out,
                ' slots 6 and 7 alive. Slot 6 lowers n to 0, so the result is 7. This lands on a
                ' slot only if EnemyTeamSize does not exceed the number of living fighters in
                ' slots 5 to 10.
                CurTarget = Ri.Next(EnemyTeamSize)
                For X As Integer = 5 To 10
                    If Not Battlers.PickFighter(X) Is Nothing AndAlso Not Battlers.PickFighter(X).KnockedOut Then
                        If CurTarget = 0 Then
                            CurTarget = X
                            ' Setting X past the upper bound ends the For loop after the match.
                            X = 11
                        Else : CurTarget -= 1
                        End If
                    End If
                Next X
            Else
                ' Same walk as above over the ally slots 1 to 4, with GoodTeamSize as the range.
                CurTarget = Ri.Next(GoodTeamSize)
                For X As Integer = 1 To 4
                    If Not Battlers.PickFighter(X) Is Nothing AndAlso Not Battlers.PickFighter(X).KnockedOut Then
                        If CurTarget = 0 Then
                            CurTarget = X
                            X = 5
                        Else : CurTarget -= 1
                        End If
                    End If
                Next X
            End If

            'Execute attack on CurTarget
            Dim SkillResult As Integer
            ' A counter forces 6, which selects SkillList(6) below.
            If Battlers.PickFighter(CurSource).CounteringTarget > -1 Then
                SkillResult = 6
            ElseIf Battlers.PickFighter(CurSource)(StatusEffects.Irregular) OrElse Battlers.PickFighter(CurSource)(StatusEffects.Headache) Then
                ' Irregular or Headache gives 8 to 15, which is always a plain attack.
                SkillResult = Ri.Next(8, 15 + 1)
            Else : SkillResult = Ri.Next(15 + 1)
            End If
            ' Normally Ri.Next(16) gives 0 to 15. Values 8 to 15, half the range, are a plain
            ' attack. Values 0 to 7 pick SkillList at that index.
            If SkillResult >= 8 Then
                SkillToUse = Skills.Nothing
                ' Plain attacks always roll to hit. A hit starts the weapon animation in
                ' BaseAnimation. A miss is resolved immediately with no animation.
                HitTarget = Not Battlers.PickFighter(CurSource).NextHitAttemptFails(Battlers.PickFighter(CurTarget), Ri)
                If HitTarget Then
                    AnimCycle = ATKANIMLENGTH
                Else
                    FinalizeAttack(False)
                End If
            Else
                SkillToUse = Battlers.PickFighter(CurSource).SkillList(SkillResult)
                ' Only skills that IsSkillMissable accepts roll to hit. Every other skill always
                ' starts its SKLANIMLENGTH animation. On a miss, ResetNonBase runs before
                ' FinalizeAttack.
                If IsSkillMissable(SkillToUse) Then
                    HitTarget = Not Battlers.PickFighter(CurSource).NextHitAttemptFails(Battlers.PickFighter(CurTarget), Ri)
                    If HitTarget Then
                        AnimCycle = SKLANIMLENGTH
                    Else
                        ResetNonBase()
                        FinalizeAttack(False)
                    End If
                Else : AnimCycle = SKLANIMLENGTH
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws each of the 10 popups whose Counter is above 0 and then calls Decrement, so each popup
    ''' lasts as long as its starting Counter allows. Each type of popup is drawn offset up and left
    ''' by Counter, so it slides toward Loc as Counter falls.
    ''' </summary>
    Private Sub DrawDamage()
        For Dmg As Integer = 0 To 9
            If Damages(Dmg).Counter > 0 Then
                If Damages(Dmg).Text = "Miss" Then
                    ' "Miss" is a single 33 x 16 sprite taken from Numerals at (80, 16).
                    GFX.DrawImage(Numerals, Damages(Dmg).Loc.X - Damages(Dmg).Counter, Damages(Dmg).Loc.Y - Damages(Dmg).Counter, New Rectangle(80, 16, 33, 16), GraphicsUnit.Pixel)
                ElseIf Damages(Dmg).Text = "!" Then
                    ' The critical mark drops along a curve. At Counter = CRITICALLENGTH it sits
                    ' at Loc, since 64 * C² / C² - 64 = 0. At Counter 0 it sits CRITICALLENGTH px
                    ' left of Loc and 64 px above it.
                    GFX.TranslateTransform(Damages(Dmg).Loc.X - CRITICALLENGTH + Damages(Dmg).Counter, Damages(Dmg).Loc.Y + Damages(Dmg).Counter * 64.0F * Damages(Dmg).Counter / CRITICALLENGTH / CRITICALLENGTH - 64)
                    ' It grows from 1/8 scale at Counter 0 to (CRITICALLENGTH + 1) / 8 at the
                    ' start, and Counter << 6 turns it by Counter * 64 degrees.
                    GFX.ScaleTransform((Damages(Dmg).Counter + 1) / 8.0F, (Damages(Dmg).Counter + 1) / 8.0F)
                    GFX.RotateTransform(Damages(Dmg).Counter << 6)
                    GFX.DrawImage(ExclamationMark, -4, -9)
                    ' Clears the transform so later draws on GFX are not moved, scaled or rotated.
                    GFX.ResetTransform()
                ElseIf Damages(Dmg).Text.StartsWith("-") Then
                    ' Text starting with "-" skips the sign and draws each digit from the top row
                    ' of Numerals, 8 px apart.
                    For Ctr As Integer = 1 To Damages(Dmg).Text.Length - 1
                        ' In VB the shift binds looser than the subtraction, so the glyph x is
                        ' (char code - &H30) * 8. For "7" that is (&H37 - &H30) * 8 = 56. Only the
                        ' digits 0 to 9 map to glyphs.
                        GFX.DrawImage(Numerals, Damages(Dmg).Loc.X + ((Ctr - 1) << 3) - Damages(Dmg).Counter, Damages(Dmg).Loc.Y - Damages(Dmg).Counter, New Rectangle(Convert.ToInt32(Damages(Dmg).Text.Chars(Ctr)) - &H30 << 3, 0, 8, 16), GraphicsUnit.Pixel)
                    Next Ctr
                Else
                    For Ctr As Integer = 0 To Damages(Dmg).Text.Length - 1
                        ' Other text uses the row at y 16 and starts drawing from its first
                        ' character.
                        GFX.DrawImage(Numerals, Damages(Dmg).Loc.X + (Ctr << 3) - Damages(Dmg).Counter, Damages(Dmg).Loc.Y - Damages(Dmg).Counter, New Rectangle(Convert.ToInt32(Damages(Dmg).Text.Chars(Ctr)) - &H30 << 3, 16, 8, 16), GraphicsUnit.Pixel)
                    Next Ctr
                End If
                Damages(Dmg).Decrement()
            End If
        Next Dmg
    End Sub
    ''' <summary>
    ''' True only for Nothing, Hit, Scissors, Bite, Transmit and Bazooka. These go through
    ''' NextHitAttemptFails, and all other skills always connect.
    ''' </summary>
    Private Function IsSkillMissable(ByVal S As Skills) As Boolean
        Select Case S
            Case Skills.Nothing, Skills.Hit, Skills.Scissors, Skills.Bite, Skills.Transmit, Skills.Bazooka
                Return True
            Case Else : Return False
        End Select
    End Function

    Dim d As Point
    ''' <summary>
    ''' Y value of the thrown weapon on its parabola for the current frame.
    ''' </summary>
    Dim h As Double
    ''' <summary>
    ''' k holds the three coefficients of y = k(0)x² + k(1)x + k(2), set at AnimCycle 11 and read
    ''' until 5. t is the enemy tick counter, and u caches the item name's width, with 0 meaning not
    ''' yet measured.
    ''' </summary>
    Dim k() As Double, t As Integer, u As Single
    ''' <summary>
    ''' Draws one frame of a plain attack, chosen by the source's Weapon. When AnimCycle reaches 0,
    ''' each branch calls Attack(Skills.Nothing). Sprite columns are indexed by ATKANIMLENGTH -
    ''' AnimCycle. For targets above slot 4 the effect is centred on the monster's rectangle, and
    ''' for allies it is offset 8 px left and 4 px up.
    ''' </summary>
    Private Sub BaseAnimation()
        ' Clamps the countdown so ATKANIMLENGTH - AnimCycle never gives a negative sprite column.
        If AnimCycle > ATKANIMLENGTH Then AnimCycle = ATKANIMLENGTH
        If Battlers.PickFighter(CurSource).Weapon = InvItemTypes.NoItem Then
            If CurTarget > 4 Then 'Start the attack animation
                GFX.DrawImage(Animations, Battlers(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width \ 2 - 16, Battlers.Yof(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height \ 2 - 16, New Rectangle(33 * (ATKANIMLENGTH - AnimCycle), 0, 33, 33), GraphicsUnit.Pixel)
            Else : GFX.DrawImage(Animations, Battlers(CurTarget) - 8, Battlers.Yof(CurTarget) - 4, New Rectangle(33 * (ATKANIMLENGTH - AnimCycle), 0, 33, 33), GraphicsUnit.Pixel)
            End If
            ' Unarmed attacks draw before decrementing, so the first frame drawn is column 0.
            ' Punch sounds play at 11, 6 and 2.
            AnimCycle -= 1
            If AnimCycle = 0 Then
                Attack(Skills.Nothing) 'WHEN DONE ATTACK
            ElseIf AnimCycle = 11 OrElse AnimCycle = 6 Then
                Boombox.PlayQuickWave(StartupPath & "\Fist1.wav")
            ElseIf AnimCycle = 2 Then
                Boombox.PlayQuickWave(StartupPath & "\Fist2.wav")
            End If
        ElseIf Battlers.PickFighter(CurSource).Weapon = InvItemTypes.Iron_Salgador Then
            ' The thrown-weapon branches decrement first. At 11 the weapon sits in the source's
            ' hand, from 10 to 5 it flies, and below 5 only the hit sprite is drawn.
            AnimCycle -= 1
            If AnimCycle = 11 Then
                If Battlers(CurTarget) = Battlers(CurSource) Then
                    ' With equal x positions, the points are nudged to x + 1 and x + 2, so the
                    ' three points passed to GetParabolaParameters keep distinct x values.
                    ' Otherwise the curve passes through the target, through y 0 at the midpoint
                    ' and through the source.
                    k = GetParabolaParameters(Battlers(CurTarget), Battlers.Yof(CurTarget), Battlers(CurTarget) + 1, 0, Battlers(CurSource) + 2, Battlers.Yof(CurSource))
                Else : k = GetParabolaParameters(Battlers(CurTarget), Battlers.Yof(CurTarget), (Battlers(CurTarget) + Battlers(CurSource)) \ 2, 0, Battlers(CurSource), Battlers.Yof(CurSource))
                End If
                GFX.FillEllipse(Brushes.SteelBlue, Battlers(CurSource) + 4, Battlers.Yof(CurSource) + 8, 8, 8)
            ElseIf AnimCycle <= 10 AndAlso AnimCycle >= 5 Then
                ' x moves from 5/6 of the way toward the source at 10 to the target at 5. Example:
                ' target 200, source 80 gives 100 at 10 and 200 at 5.
                f = Battlers(CurTarget) + (AnimCycle - 5) * (Battlers(CurSource) - Battlers(CurTarget)) / (11 - 5)
                h = k(0) * f * f + k(1) * f + k(2)
                ' The grey line joins the weapon to the source's hand position.
                GFX.DrawLine(Pens.LightGray, Convert.ToSingle(f), Convert.ToSingle(h), Battlers(CurSource) + 8, Battlers.Yof(CurSource) + 12)
                GFX.FillEllipse(Brushes.SteelBlue, Convert.ToSingle(f) - 4, Convert.ToSingle(h) - 4, 8, 8)
            End If
            ' Frame 5 is the arrival: the impact sound plays and the hit sprite starts.
            If AnimCycle = 5 Then
                Boombox.PlayQuickWave(StartupPath & "\hit metal.wav")
                If CurTarget > 4 Then 'Start the attack animation
                    GFX.DrawImage(Animations, Battlers(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width \ 2 - 16, Battlers.Yof(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height \ 2 - 16, New Rectangle(33 * (ATKANIMLENGTH - AnimCycle), 0, 33, 33), GraphicsUnit.Pixel)
                Else : GFX.DrawImage(Animations, Battlers(CurTarget) - 8, Battlers.Yof(CurTarget) - 4, New Rectangle(33 * (ATKANIMLENGTH - AnimCycle), 0, 33, 33), GraphicsUnit.Pixel)
                End If
                'Draw the hit only
            ElseIf (AnimCycle < 5) Then
                If CurTarget > 4 Then 'Start the attack animation
                    GFX.DrawImage(Animations, Battlers(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width \ 2 - 16, Battlers.Yof(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height \ 2 - 16, New Rectangle(33 * (ATKANIMLENGTH - AnimCycle), 0, 33, 33), GraphicsUnit.Pixel)
                Else : GFX.DrawImage(Animations, Battlers(CurTarget) - 8, Battlers.Yof(CurTarget) - 4, New Rectangle(33 * (ATKANIMLENGTH - AnimCycle), 0, 33, 33), GraphicsUnit.Pixel)
                End If
            End If
            If AnimCycle = 0 Then Attack(Skills.Nothing) 'WHEN DONE ATTACK

        ElseIf Battlers.PickFighter(CurSource).Weapon = InvItemTypes.Quartz_Salgador Then
            AnimCycle -= 1
            ' Same flight and hit timing as the iron branch, with a different colour and impact
            ' sound.
            If AnimCycle = 11 Then
                If Battlers(CurTarget) = Battlers(CurSource) Then
                    k = GetParabolaParameters(Battlers(CurTarget), Battlers.Yof(CurTarget), Battlers(CurTarget) + 1, 0, Battlers(CurSource) + 2, Battlers.Yof(CurSource))
                Else : k = GetParabolaParameters(Battlers(CurTarget), Battlers.Yof(CurTarget), (Battlers(CurTarget) + Battlers(CurSource)) \ 2, 0, Battlers(CurSource), Battlers.Yof(CurSource))
                End If
                GFX.FillEllipse(Brushes.MediumAquamarine, Battlers(CurSource) + 4, Battlers.Yof(CurSource) + 8, 8, 8)
            ElseIf AnimCycle <= 10 AndAlso AnimCycle >= 5 Then
                f = Battlers(CurTarget) + (AnimCycle - 5) * (Battlers(CurSource) - Battlers(CurTarget)) / (11 - 5)
                h = k(0) * f * f + k(1) * f + k(2)
                GFX.DrawLine(Pens.LightGray, Convert.ToSingle(f), Convert.ToSingle(h), Battlers(CurSource) + 8, Battlers.Yof(CurSource) + 12)
                GFX.FillEllipse(Brushes.MediumAquamarine, Convert.ToSingle(f) - 4, Convert.ToSingle(h) - 4, 8, 8)
            End If
            If AnimCycle = 5 Then
                Boombox.PlayQuickWave(StartupPath & "\hit garbage.wav")
                If CurTarget > 4 Then 'Start the attack animation
                    GFX.DrawImage(Animations, Battlers(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width \ 2 - 16, Battlers.Yof(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height \ 2 - 16, New Rectangle(33 * (ATKANIMLENGTH - AnimCycle), 0, 33, 33), GraphicsUnit.Pixel)
                Else : GFX.DrawImage(Animations, Battlers(CurTarget) - 8, Battlers.Yof(CurTarget) - 4, New Rectangle(33 * (ATKANIMLENGTH - AnimCycle), 0, 33, 33), GraphicsUnit.Pixel)
                End If
                'Draw the hit only
            ElseIf (AnimCycle < 5) Then
                If CurTarget > 4 Then 'Start the attack animation
                    GFX.DrawImage(Animations, Battlers(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width \ 2 - 16, Battlers.Yof(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height \ 2 - 16, New Rectangle(33 * (ATKANIMLENGTH - AnimCycle), 0, 33, 33), GraphicsUnit.Pixel)
                Else : GFX.DrawImage(Animations, Battlers(CurTarget) - 8, Battlers.Yof(CurTarget) - 4, New Rectangle(33 * (ATKANIMLENGTH - AnimCycle), 0, 33, 33), GraphicsUnit.Pixel)
                End If
            End If
            If AnimCycle = 0 Then Attack(Skills.Nothing) 'WHEN DONE ATTACK
        ElseIf Battlers.PickFighter(CurSource).Weapon = InvItemTypes.Tacet_15 Then
            ' Frames are 22 x 22, taken from the row at y 66, starting 96 px in. Shot sounds play
            ' at 11, 8, 5 and 2.
            If CurTarget > 4 Then 'Start the attack animation
                GFX.DrawImage(Animations, Battlers(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width \ 2 - 16, Battlers.Yof(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height \ 2 - 16, New Rectangle(22 * (ATKANIMLENGTH - AnimCycle) + 3 * 32, 66, 22, 22), GraphicsUnit.Pixel)
            Else : GFX.DrawImage(Animations, Battlers(CurTarget) - 8, Battlers.Yof(CurTarget) - 4, New Rectangle(22 * (ATKANIMLENGTH - AnimCycle) + 3 * 32, 66, 22, 22), GraphicsUnit.Pixel)
            End If
            AnimCycle -= 1
            If AnimCycle = 0 Then
                Attack(Skills.Nothing) 'WHEN DONE ATTACK
            ElseIf AnimCycle = 11 OrElse AnimCycle = 8 OrElse AnimCycle = 5 OrElse AnimCycle = 2 Then
                Boombox.PlayQuickWave(StartupPath & "\Gun 3.wav")
            End If
        ElseIf Battlers.PickFighter(CurSource).Weapon = InvItemTypes.Utility_Hammer Then
            ' The first call after the clamp cuts the hammer to 6 frames. Columns 33 * (2 -
            ' AnimCycle Mod 3) run 66, 33, 0 twice for AnimCycle 6 down to 1. Impact sounds play
            ' at 5 and 2.
            If AnimCycle = ATKANIMLENGTH Then AnimCycle = 6
            If CurTarget > 4 Then 'Start the attack animation
                GFX.DrawImage(Animations, Battlers(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Width \ 2 - 16, Battlers.Yof(CurTarget) + Monstrects(Battlers.PickFighter(CurTarget).IDNumber - FIRSTENEMYIDNUM).Height \ 2 - 16, New Rectangle(33 * (2 - AnimCycle Mod 3), 88, 33, 33), GraphicsUnit.Pixel)
            Else : GFX.DrawImage(Animations, Battlers(CurTarget) - 8, Battlers.Yof(CurTarget) - 4, New Rectangle(33 * (2 - AnimCycle Mod 3), 88, 33, 33), GraphicsUnit.Pixel)
            End If
            AnimCycle -= 1
            If AnimCycle = 0 Then
                Attack(Skills.Nothing) 'WHEN DONE ATTACK
            ElseIf AnimCycle = 2 Or AnimCycle = 5 Then
                Boombox.PlayQuickWave(StartupPath & "\Hit bath.wav")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shows the chosen item's name in a box for the length of AnimCycle. At 0 it applies the item
    ''' to CurTarget, clears the item and menu selection and passes the turn to the next fighter
    ''' from Speedlist.
    ''' </summary>
    Private Sub ItemAnimation()
        DrawStylizedBox(3 * 60 + 20 * 2, 180, 5 * 60 + 20 * 2, 6 * 30 + 8 * 4)
        If u = 0 Then
            ' The name is the enum name with underscores shown as spaces. Its width is measured
            ' only while u is 0 and is reused on later frames.
            u = GFX.MeasureString(ItemToUse.ToString.Replace("_", " "), Font).Width
        End If
        ' Subtracting half the width centres the name on x 280.
        GFX.DrawString(ItemToUse.ToString.Replace("_", " "), Font, DfltBrsh, 280 - u / 2, 180 + 10)

        AnimCycle -= 1
        If AnimCycle = 0 Then
            UseItem(ItemToUse, Battlers.PickFighter(CurTarget))
            ItemToUse = InvItemTypes.NoItem
            MnSelIndex = 0
            AttackSelMenu = -1
            ' NextSpeedyFighter advances the turn index, and Speedlist maps it to a battler slot.
            CurIndex = NextSpeedyFighter(CurIndex)
            CurSource = Speedlist(CurIndex)
            ' Only an ally's turn gets a target here. It reuses LastTarget, or falls back to
            ' NextListFighter(4) when that slot is empty or knocked out.
            If CurSource <= 4 Then
                CurTarget = LastTarget
                If Battlers.PickFighter(CurTarget) Is Nothing OrElse Battlers.PickFighter(CurTarget).KnockedOut Then CurTarget = NextListFighter(4)
            End If
        End If
    End Sub
End Class
End Namespace
