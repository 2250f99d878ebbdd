' Runs the scripted story events seven to fourteen as step functions. Each EventN method gets the
' current step number Ec and does only the work listed for that step; step numbers with no Case do
' nothing. Steps set Caption text, move or add map occupants, overwrite map cells, play sounds,
' and fade the screen by filling GFX with the shared Darkener brush. An event ends by zeroing both
' ActiveEvent and EventCounter. The shared Progress value and EventFlags bits decide whether an
' event plays, skips to its closing step or starts a one-time battle, and Progress rises from 1 to
' 4 across events eight, nine and twelve.
Imports System.Environment
Imports System.IO
Imports System.Math
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Island
Partial Public Class Isla
    Inherits Form

    'Const


    'The openscreen 1.5 music

    'Occupants

    'Controls

    'Event bit flags

    'Player info

#Region " Events Filth - AT MY USUAL (continued) "
    ''' <summary>
    ''' Collapsing-ground scene: Self is stepped left three times, then cells in columns 6, 7 and 5
    ''' are each overwritten with a copy of Map(8, 1), and every overwrite plays the same sound.
    ''' </summary>
    Private Sub EventSeven(ByVal Ec As Integer)
        Select Case Ec
            Case 0 'initialize
                Walk = 0
                Run = 0

                PresentMap()
                MapScreen(False)

            Case 2
                Caption = New String() {"C. Sgt. Magee: Whoa.", "The ground is a little weak here . . . let's move over a little bit."}
                MapScreen(False)
            Case 3
                MapScreen(False)

            ' Steps 4, 8 and 12 each make one Left_Direction move and set Walk to 4, and the steps
            ' between them only call MapScreen(False), so the three moves are spread over steps 4
            ' to 15.
            Case 4, 8, 12
                Self.Move(TileBasisFormat.Direction.Left_Direction)
                Walk = 4

                MapScreen(False)
            Case 5, 6, 7, 9, 10, 11, 13, 14, 15
                MapScreen(False)

            ' Step 16 has a Case but no code, so it behaves like any unlisted step.
            Case 16

            Case 18
                Self.Heading = TileBasisFormat.Direction.Right_Direction
                Caption = New String() {"Calci: Look . . .", "Calci: The ground is collapsing."}
                MapScreen(False)

            Case 19
                MapScreen(False)

            Case 20
                ' Each column falls from row 3 up to row 1, three steps apart: (6,3) at step 20,
                ' (6,2) at 23 and (6,1) at 26. Column 7 follows from step 29 and column 5 from
                ' step 38.
                Map(6, 3) = Map(8, 1)
                Boombox.PlayQuickWave(Application.StartupPath & "\Mud fast.wav")
            Case 23
                Map(6, 2) = Map(8, 1)
                Boombox.PlayQuickWave(Application.StartupPath & "\Mud fast.wav")
            Case 26
                Map(6, 1) = Map(8, 1)
                Boombox.PlayQuickWave(Application.StartupPath & "\Mud fast.wav")
                ' The map is redrawn only when a column is complete, at steps 26 and 35; column 5
                ' has no redraw of its own and is left to step 47.
                PresentMap()
                MapScreen(False)


            Case 29
                Map(7, 3) = Map(8, 1)
                Boombox.PlayQuickWave(Application.StartupPath & "\Mud fast.wav")
            Case 32
                Map(7, 2) = Map(8, 1)
                Boombox.PlayQuickWave(Application.StartupPath & "\Mud fast.wav")
            Case 35
                Map(7, 1) = Map(8, 1)
                Boombox.PlayQuickWave(Application.StartupPath & "\Mud fast.wav")
                PresentMap()
                MapScreen(False)


            Case 38
                Map(5, 3) = Map(8, 1)
                Boombox.PlayQuickWave(Application.StartupPath & "\Mud fast.wav")
            Case 41
                Map(5, 2) = Map(8, 1)
                Boombox.PlayQuickWave(Application.StartupPath & "\Mud fast.wav")
            Case 44
                Map(5, 1) = Map(8, 1)
                Boombox.PlayQuickWave(Application.StartupPath & "\Mud fast.wav")

            ' Step 47 ends the event: both counters are zeroed after DrawMapAndSwitch and before
            ' the final PresentMap.
            Case 47
                DrawMapAndSwitch()
                ActiveEvent = 0
                EventCounter = 0
                PresentMap()

        End Select
    End Sub
    ''' <summary>
    ''' Arrival briefing. It plays only while Progress is 1, and its own step 12 raises Progress to
    ''' 2, so any later run takes the Else branch.
    ''' </summary>
    Private Sub EventEight(ByVal Ec As Integer)
        Select Case Ec
            Case 0
                PresentMap()
                If Progress = 1 Then
                    MapScreen(False)
                    Walk = 0
                    Run = 0
                Else
                    ' Any other Progress value moves EventCounter to 16, the step that zeroes both
                    ' counters, and the GoTo leaves the Select, so nothing else happens on this
                    ' call.
                    EventCounter = 16
                    GoTo zzz
                End If

            Case 2
                Occupants(1, False).Heading = TileBasisFormat.Direction.Right_Direction
                Caption = New String() {"Executive Officer: Ah, there you are.", _
                    "To you, " & Figh(0).IdentificativeLabel.Trim & ", Calci, and Slice, our new members . . . ", _
                    "I am Exec. Officer JM."}

                MapScreen(False)

            Case 3
                MapScreen(False)

            Case 4
                Caption = New String() {"Before we get you all on one of our missions, you all need to pass the training course.", _
                    "Since you have arrived here so late, we'll postpone the training course for you until tomorrow morning."}

                MapScreen(False)

            Case 5
                MapScreen(False)

            Case 6
                Caption = New String() {"Are you ready? (Y/N)"}
                ' IsPrompt is raised together with the (Y/N) caption, and step 8 reads PromptOK to
                ' choose between two replies.
                IsPrompt = True

                MapScreen(False)
            Case 7
                MapScreen(False)
            Case 8
                ' The answer changes only the reply text; the event goes on the same way, and
                ' Progress still becomes 2 at step 12.
                If PromptOK Then
                    Caption = New String() {"Excellent.  That's what I want to hear.", "Take a rest in the dormitory and we'll get you in the morning for training."}
                Else
                    Caption = New String() {"Well, it's a little too late for that . . . ", "You'd better be ready by tomorrow morning because that's when training starts,"}
                End If

                MapScreen(False)

            Case 9
                MapScreen(False)
            Case 10
                Caption = New String() {"C. Sgt. Magee: I will see you all later.", "Good luck."}
                ' Figh(3) is set to Nothing at the same step as the farewell caption, so every
                ' later step and event sees an empty fourth slot.
                Figh(3) = Nothing

                MapScreen(False)
            Case 11
                MapScreen(False)

            Case 12
                Progress = 2

            Case 16
                ActiveEvent = 0
                EventCounter = 0

        End Select

zzz:
    End Sub
    ''' <summary>
    ''' Night rest and morning: the screen fades to black, two lines of title text are drawn, the
    ''' party and its position are reset, and the screen fades back in to the wake-up message.
    ''' </summary>
    Private Sub EventNine(ByVal Ec As Integer)
        ' Static, so Evy keeps its value between calls; step 274 removes exactly the cursor that
        ' step 225 added to Occupants.
        Static Evy As TileBasisFormat.MapCursor

        Select Case Ec
            Case 0
                Walk = 0
                Run = 0

                MapScreen(False)
            Case 2
                Boombox.StopMusic()
                Caption = New String() {"Now, for a nice night's rest."}
            Case 3
                MapScreen(False)
            Case 8
                Boombox.PlayMusic(MusicPath & "\ffe.mid")
                Mapmusic = String.Empty


            ' Fade out: the alpha is (Ec - 10) << 3, that is (Ec - 10) * 8. Step 10 gives 0, step
            ' 24 gives 112 and step 38 gives 224, rising by 16 per listed step and staying inside
            ' the 0 to 255 range; step 40 then paints opaque black.
            Case 10, 12, 14, 16, 18, 20, 22, 24, 26, 28, 30, 32, 34, 36, 38
                MapScreen(False)
                Darkener.Color = Color.FromArgb((Ec - 10) << 3, Color.Black)
                GFX.FillRectangle(Darkener, ClientRectangle)

            Case 40
                Darkener.Color = Color.Black
                GFX.FillRectangle(Darkener, ClientRectangle)

            Case 60
                ' Text is drawn straight onto GFX over the black screen, at y 0 here and at y 90
                ' at step 175.
                GFX.DrawString("And so begins the adventure of " & Figh(0).IdentificativeLabel.Trim & ".", Font, Brushes.White, 0, 0)
            Case 175
                GFX.DrawString("Power II : The Island.", Font, Brushes.White, 0, 90)

            Case 225
                ' The morning is set up while the screen is black: Self moves to tile (2, 2)
                ' facing down, a new cursor facing up is added, the first three Figh entries are
                ' restored, IsNight is cleared and Progress becomes 3, which Events 11 and 12 test
                ' for.
                Self.MoveTo(New TileBasisFormat.TileLocation(2, 2))
                Self.Heading = TileBasisFormat.Direction.Down_Direction

                Evy = New TileBasisFormat.MapCursor(1, 12, 74, Self.Boundary)
                Evy.Heading = TileBasisFormat.Direction.Up_Direction
                Occupants.Add(Evy)

                Darkener.Color = Color.Black
                GFX.FillRectangle(Darkener, ClientRectangle)

                Figh(0).Restore() : Figh(1).Restore() : Figh(2).Restore()
                IsNight = False

                Progress = 3

            Case 236, 238, 240, 242, 244, 246, 248, 250, 252, 254, 256, 258, 260, 262, 264, 266
                PresentMap()
                ' Fade in mirrors the fade out: alpha 240 - (Ec - 236) * 8 gives 240 at step 236,
                ' 128 at step 250 and 0 at step 266, falling by 16 per listed step. Step 268 then
                ' draws the map with no overlay.
                Darkener.Color = Color.FromArgb(240 - ((Ec - 236) << 3), Color.Black)
                GFX.FillRectangle(Darkener, ClientRectangle)

            Case 268
                PresentMap()
            Case 270
                Caption = New String() {"Exec. Officer: " & Figh(0).IdentificativeLabel.Trim & "!", _
                    "Training time!", _
                            "Meet me at the entrance to the restricted route in the Central Junction."}
                MapScreen(False)
            Case 271
                MapScreen(False)
            Case 274
                ' The cursor leaves Occupants before the closing step 275 zeroes the counters.
                Occupants.Remove(Evy)

            Case 275
                MapScreen(False)
                EventCounter = 0
                ActiveEvent = 0

        End Select
xyz:
    End Sub
    ''' <summary>
    ''' Route briefing that plays once; EventFlags bit 3 records that it has run.
    ''' </summary>
    Private Sub EventTen(ByVal Ec As Integer)
        Select Case Ec
            Case 0
                ' When bit 3 is already set, the counter jumps to 5, past the caption at step 4,
                ' and the GoTo skips the rest of step 0, including the Walk and Run reset.
                If EventFlags.Get(3) Then
                    EventCounter = 5
                    GoTo luma
                End If

                MapScreen(False)
                Walk = 0
                Run = 0
            Case 4
                Caption = New String() {"C. Sgt. Magee: OK, guys.  Let's head south and then go east at the path", "This is the restricted route, but we can walk on it because we have permission."}
                MapScreen(False)
            Case 5
                MapScreen(False)
            Case 6
                ' The flag is set only at the final step, so the caption plays again on any run
                ' that never reaches step 6.
                EventFlags.Set(3, True)
                ActiveEvent = 0
                EventCounter = 0
                PresentMap()
        End Select
luma:
    End Sub
    ''' <summary>
    ''' Starts a one-time battle when Progress is 3 and EventFlags bit 4 is clear; otherwise the
    ''' event just ends at step 2.
    ''' </summary>
    Private Sub EventEleven(ByVal Ec As Integer)
        Select Case Ec
            Case 0
                Walk = 0
                Run = 0

                PresentMap()
                MapScreen(False)

            Case 2
                If Not EventFlags.Get(4) AndAlso Progress = 3 Then
                    Skypic = New Bitmap("sky4.bmp") : Landpic = New Bitmap("grd7.bmp")

                    ' The counters are zeroed and bit 4 is set before SwitchToBattleMode, so the
                    ' event is already closed, and the next run takes the Else branch instead of
                    ' starting this fight again.
                    EventCounter = 0
                    ActiveEvent = 0
                    EventFlags.Set(4, True)

                    SwitchToBattleMode(32)
                    Boombox.PlayMusic(MusicPath & "\Aerodynamic.mid")
                Else
                    EventCounter = 0
                    ActiveEvent = 0
                End If

        End Select


asdf:
    End Sub
    ''' <summary>
    ''' Graduation briefing: four cursors are placed, captions assign the teams, the party is
    ''' changed, the screen fades to a globe with a marked route, and the map then fades onward with
    ''' Progress set to 4.
    ''' </summary>
    Private Sub EventTwelve(ByVal Ec As Integer)

        Select Case Ec
            Case 0
                ' Both progress 3 and one metal box are required. The jump skips adding the four
                ' occupants but still draws the map at BL, and step 300 then ends the event.
                If Progress <> 3 OrElse Not Mystuff.Has(New InvItemSlot(InvItemTypes.Metal_Box, 1), False) Then
                    EventCounter = 300
                    GoTo BL
                End If

                Walk = 0 : Run = 0
                ' Step 4 turns EventBin entries 0 to 3 to face left, so it relies on these four
                ' additions being present.
                AddOccToBoth(New TileBasisFormat.MapCursor(10, 9, 74, Self.Boundary))
                AddOccToBoth(New TileBasisFormat.MapCursor(12, 10, 70, Self.Boundary))
                AddOccToBoth(New TileBasisFormat.MapCursor(13, 12, 65, Self.Boundary))
                AddOccToBoth(New TileBasisFormat.MapCursor(6, 7, 79, Self.Boundary))


BL:
                PresentMap()
                MapScreen(False)
            Case 4
                EventBin(0, False).Heading = TileBasisFormat.Direction.Left_Direction
                EventBin(1, False).Heading = TileBasisFormat.Direction.Left_Direction
                EventBin(2, False).Heading = TileBasisFormat.Direction.Left_Direction
                EventBin(3, False).Heading = TileBasisFormat.Direction.Left_Direction
                Caption = New String() {"Executive Officer: Good.  You three have completed your training.", _
                    "As proof that you all get some practical experience, we're going to send you out on some low-level missions."}
                MapScreen(False)
                
            Case 5
                MapScreen(False)
            Case 8
                Caption = New String() {"Executive Officer: First of all, I need to introduce Rei.", _
                    "Rei completed training yesterday and will be assigned as the fourth member of your team.", _
                    "Calci, Slice, " & Figh(0).IdentificativeLabel.Trim & ", and Rei.", _
                    "To each of you, I hereby declare you new members of the Global Service League.", _
                    "We, of course, are dedicated to restoring order to the western hemisphere.", _
                    "All missions are to be established through myself or a GSL annex member."}
                MapScreen(False)
            Case 9
                MapScreen(False)
            Case 12
                Caption = New String() {"Executive Officer: Now, I will split you all into two groups.", _
                    Figh(0).IdentificativeLabel.Trim & " and Rei, you will be Group One; Calci and Slice, you will be Group Two."}
                MapScreen(False)
            Case 13
                MapScreen(False)
            Case 16
                Caption = New String() {"Group One (" & Figh(0).IdentificativeLabel.Trim & " and Rei) - Your objective will be in Alvar, in the country of Emris.", _
                    "Here, you will go to the ""Gaselier Dam"" and reactive the turbines here.", _
                    "Some bizarre sect of deviants has apparently deactivated them.", _
                    "These need to be reactivated as this will restore power to the region and in our Emris headquarters.", _
                    "You will take the sea vessel to the Emris coasts.", _
                    "From there, you go east to Alvar river . . . and then head upstream to get to the dam.", _
                    "After completing this task or if any uncontrollable situation arises, return to the Emris GSL Outlet as soon as possible.", _
                    "You can probably ask the locals how to get to the Gaselier Dam as well."}
                MapScreen(False)
                
            Case 17
                MapScreen(False)
            Case 20
                Caption = New String() {"Calci and Slice, I will show you to your objective.", _
                    "Group One - Good luck."}
                MapScreen(False)

            Case 21
                MapScreen(False)
            Case 24
                Caption = New String() {"Calci: " & Figh(0).IdentificativeLabel.Trim & ", it was good to meet you.", _
                    "Slice: Be cool, " & Figh(0).IdentificativeLabel.Trim}
                MapScreen(False)
            Case 25
                MapScreen(False)

            Case 26
                ' The party becomes Figh(0) plus Friends(4), and Figh(2) is emptied, matching the
                ' Group One split given in the captions.
                Figh(1) = Friends(4)
                Figh(2) = Nothing

                Boombox.StopMusic()


            Case 30, 32, 34
                'sloooowly turn it off
                Darkener.Color = Color.FromArgb(Ec - 28 << 5, Color.Black)
                GFX.FillRectangle(Darkener, ClientRectangle)
            Case 36
                Darkener.Color = Color.Black
                GFX.FillRectangle(Darkener, ClientRectangle)

            Case 40
                ' EventBin is emptied while the screen is black, which drops the four cursors that
                ' step 0 added.
                EventBin.Clear()
                Boombox.PlayQuickWave(Application.StartupPath & "\ssr2.wav", 131081)

            Case 120, 122, 124
                ' Here the alpha is (126 - Ec) << 5, running the other way: steps 120, 122 and 124
                ' give 192, 128 and 64, so the globe at (100, 50) emerges from the dark.
                GFX.DrawImageUnscaled(Globepic, 100, 50)
                Darkener.Color = Color.FromArgb(124 + 2 - Ec << 5, Color.Black)
                GFX.FillRectangle(Darkener, ClientRectangle)

            Case 126
                ' Fills with whatever colour Darkener holds at that moment, which is alpha 64
                ' after step 124.
                GFX.FillRectangle(Darkener, ClientRectangle)

            Case 170
                ' Marker: the 8-pixel circle's box starts at (316, 240), so its centre is (320,
                ' 244). The four orange segments form a crosshair with a gap around that centre,
                ' and the curve runs from (312, 308) through two control points to end on (320,
                ' 244).
                GFX.DrawEllipse(Pens.Red, 316, 240, 8, 8)
                GFX.DrawLine(Pens.Orange, 313, 244, 318, 244)
                GFX.DrawLine(Pens.Orange, 322, 244, 327, 244)
                GFX.DrawLine(Pens.Orange, 320, 237, 320, 242)
                GFX.DrawLine(Pens.Orange, 320, 246, 320, 251)

                GFX.DrawBezier(Pens.NavajoWhite, 312, 308, _
                    362, 288, _
                    370, 264, _
                    320, 244)

            Case 210, 212, 214, 216, 218, 220, 222
                GFX.DrawImageUnscaled(Globepic, 100, 50)
                ' (Ec - 208) << 4 darkens the globe again, from 32 at step 210 to 224 at step 222
                ' in steps of 32. The marker is redrawn after each layer so that it stays on top.
                Darkener.Color = Color.FromArgb(Ec - 208 << 4, Color.Black)
                GFX.FillRectangle(Darkener, ClientRectangle)

                GFX.DrawEllipse(Pens.Red, 316, 240, 8, 8)
                GFX.DrawLine(Pens.Orange, 313, 244, 318, 244)
                GFX.DrawLine(Pens.Orange, 322, 244, 327, 244)
                GFX.DrawLine(Pens.Orange, 320, 237, 320, 242)
                GFX.DrawLine(Pens.Orange, 320, 246, 320, 251)

                GFX.DrawBezier(Pens.NavajoWhite, 312, 308, _
                    362, 288, _
                    370, 264, _
                    320, 244)

            Case 224
                ' Solid black, with the marker still drawn over it.
                Darkener.Color = Color.Black
                GFX.FillRectangle(Darkener, ClientRectangle)

                GFX.DrawEllipse(Pens.Red, 316, 240, 8, 8)
                GFX.DrawLine(Pens.Orange, 313, 244, 318, 244)
                GFX.DrawLine(Pens.Orange, 322, 244, 327, 244)
                GFX.DrawLine(Pens.Orange, 320, 237, 320, 242)
                GFX.DrawLine(Pens.Orange, 320, 246, 320, 251)

                GFX.DrawBezier(Pens.NavajoWhite, 312, 308, _
                    362, 288, _
                    370, 264, _
                    320, 244)

            Case 264
                ' Both GFX and MapGFX are covered with Darkener, which is opaque black from step
                ' 224.
                GFX.FillRectangle(Darkener, ClientRectangle)
                MapGFX.FillRectangle(Darkener, ClientRectangle)

            Case 299
                ' Progress becomes 4 here, so the check at step 0 sends any later run straight to
                ' step 300.
                FadeMap(True)
                Me.MyMode = Dispmode.FadeToNextMap
                Progress = 4


            Case 300
                EventCounter = 0
                ActiveEvent = 0
        End Select

xxy:
    End Sub
    ''' <summary>
    ''' First guard encounter: after a scripted exchange, AlexGuard becomes the opponent in a
    ''' one-time battle tracked by EventFlags bit 5.
    ''' </summary>
    Private Sub EventThirteen(ByVal Ec As Integer)
        ' AlexGuard is Static because it is created at step 4 but removed and fought at step 20,
        ' on a later call. The second guard is a local that can be reached afterwards only through
        ' EventBin, which is where Event 14 reads it.
        Static AlexGuard As TileBasisFormat.MapCursor
        Dim EventGuardAndReiStand As TileBasisFormat.MapCursor

        Select Case Ec
            Case 0
                Walk = 0 : Run = 0
                PresentMap()


                ' With bit 5 already set, the event ends at step 0 and calls MapScreen with True.
                If EventFlags.Get(5) Then
                    ActiveEvent = 0
                    EventCounter = 0
                    MapScreen(True)
                End If


            Case 2
                Caption = New String() {"Guard:  Hold it!"}
                MapScreen(False)
            Case 3
                MapScreen(False)
                
            Case 4
                AlexGuard = New TileBasisFormat.MapCursor(1, 1, 256, Self.Boundary, 21, 55)
                EventGuardAndReiStand = New TileBasisFormat.MapCursor(19, 3, 256, Self.Boundary, 21, 56)
                AddOccToBoth(EventGuardAndReiStand)
                AddOccToBoth(AlexGuard)
                Caption = New String() {"Guard:  What are you two doing here?"}

                PresentMap()
                MapScreen(False)
            Case 5
                MapScreen(False)
            Case 6
                ' From step 6 onward, each caption is set on an even step without a MapScreen call
                ' and is shown by the odd step that follows.
                Caption = New String() {"Rei: Who wants to know?"}
            Case 7
                MapScreen(False)
            Case 8
                Caption = New String() {"Guard: Oh, ho ho ho.  Troublemakers, eh?", "Now, what do we do with troublemakers?", "Bind them and torture them?", "Or do we just kill them?"}
            Case 9
                MapScreen(False)
            Case 10
                Caption = New String() {"Rei: Ha ha ha.  The only thing that's gonna get ""binded"" is my foot, binded against the side of your head."}
            Case 11
                MapScreen(False)
            Case 12
                Caption = New String() {"Guard: What the heck kind of insult is that?", ". . . *scoffs*", "Ugly self . . ."}
            Case 13
                MapScreen(False)
            Case 14
                Caption = New String() {"Rei: Ha ha ha ha ha.", "You are so dumb, you thought a jurisdiction was the dictionary that they use for jury trials."}
            Case 15
                MapScreen(False)
            Case 16
                Caption = New String() {Figh(0).IdentificativeLabel.Trim & ": sshhhh"}
            Case 17
                MapScreen(False)
            Case 18
                Caption = New String() {"Guard: . . . ", "You won't be so happy after we kill you."}
            Case 19
                MapScreen(False)

            Case 20
                PresentMap()

                If Not EventFlags.Get(5) Then
                    Skypic = New Bitmap("sky4.bmp") : Landpic = New Bitmap("grd8.bmp")

                    ' The guard is taken out of EventBin before it becomes FightingWith. The
                    ' battle number 55 matches the last constructor argument AlexGuard was given
                    ' at step 4, and Event 14 pairs 56 with its guard in the same way.
                    EventBin.Remove(AlexGuard)
                    FightingWith = AlexGuard
                    EventFlags.Set(5, True)

                    EventCounter = 0
                    ActiveEvent = 0

                    SwitchToBattleMode(55)
                    Boombox.PlayMusic(MusicPath & "\Aerodynamic.mid")
                Else
                    EventCounter = 0
                    ActiveEvent = 0
                End If

        End Select
xyy:
    End Sub
    ''' <summary>
    ''' Second guard battle, allowed only after the first (bit 5 set) and only once (bit 6 clear).
    ''' </summary>
    Private Sub Event14(ByVal Ec As Integer)

        Select Case Ec
            Case 0
                Walk = 0 : Run = 0
                PresentMap()


                ' If either condition fails, the event ends at step 0; the same pair of conditions
                ' is checked again at step 4 before the fight starts.
                If EventFlags.Get(6) OrElse Not EventFlags.Get(5) Then
                    ActiveEvent = 0
                    EventCounter = 0
                    MapScreen(True)
                End If
            Case 2
                Caption = New String() {"Guard: Don't even think about it . . . "}
                MapScreen(False)
            Case 3
                MapScreen(False)
            Case 4
                PresentMap()

                If Not EventFlags.Get(6) AndAlso EventFlags.Get(5) Then

                    Skypic = New Bitmap("sky4.bmp") : Landpic = New Bitmap("grd8.bmp")
                    ' The opponent is whatever sits at index 0, so it has to be read before
                    ' RemoveAt drops it. After a saved game is loaded EventBin is empty, so the
                    ' guard that Event 13 placed is made again.
                    If EventBin.Count = 0 Then AddOccToBoth(New TileBasisFormat.MapCursor(19, 3, 256, Self.Boundary, 21, 56))
                    FightingWith = EventBin(0, False)
                    EventBin.RemoveAt(0)
                    ' Bit 6 is set and the counters are zeroed before SwitchToBattleMode, so that
                    ' every later run ends at step 0.
                    EventFlags.Set(6, True)

                    EventCounter = 0
                    ActiveEvent = 0

                    SwitchToBattleMode(56)
                    Boombox.PlayMusic(MusicPath & "\Aerodynamic.mid")
                Else
                    EventCounter = 0
                    ActiveEvent = 0
                End If
        End Select
xyx:
    End Sub
#End Region
End Class
End Namespace
