Option Strict On

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.DirectX.AudioVideoPlayback
Imports System.Collections
Namespace Island
Partial Public Class Isla
    Inherits Form


#Region " Map Variables "

#Region " Map Specific Movements "
#End Region

#End Region

#Region " Battle Variables "


#End Region

    ''' <summary>
    ''' The same cursor is added to both sets. Removing it from Occupants alone leaves it in
    ''' EventBin until EventBin is cleared.
    ''' </summary>
    Private Sub AddOccToBoth(ByVal M As TileBasisFormat.MapCursor)
        ' Adding the cursor to Occupants is what makes it part of the map's occupant list, the
        ' same list that Occupants.CursorAtLocation searches when EventTwo later removes these
        ' cursors by tile.
        Occupants.Add(M)
        ' EventBin.Add appends, so a cursor's index in EventBin is the number of cursors added
        ' since EventBin was last cleared. EventTwo's step 0 relies on this to get indices 0, 1
        ' and 2.
        EventBin.Add(M)
    End Sub

#Region " Programmed Events "

    ''' <summary>
    ''' Finds the lines for an occupant by map number and by the occupant's code, which is compared
    ''' with AscW of a letter. It returns Nothing when nothing matches. Shop entries open the shop
    ''' and then also reach Return Nothing, so a caller must accept Nothing.
    ''' </summary>
    Private Function GetDialogue(ByVal Mapnum As Integer, ByVal Victimdata As Short) As String()
        'Use a select to quickly find out what dialogue to display for each object

        Select Case Mapnum
            ' Map 129 has only one code, L. It opens a shop with six item types and returns no
            ' lines.
            Case 129
                ' Any code other than L on map 129 matches nothing here and falls through to the
                ' final Return Nothing.
                Select Case Victimdata
                    ' AscW returns the character's UTF-16 code, which is 76 for L. An occupant
                    ' therefore needs Victimdata equal to 76 to reach this shop.
                    Case AscW("L"c)
                        ' No Return follows, so after the shop opens the function ends in Return
                        ' Nothing.
                        LetsGoShopping(New InvItemTypes() {InvItemTypes.H_Ration, InvItemTypes.B_Ration, InvItemTypes.Bazooka_Shell, InvItemTypes.M_Ration, InvItemTypes.Water_Stone, InvItemTypes.Poison_Antidote})
                End Select
            ' On map 127 only code A speaks, and what it says depends on the Progress stage.
            Case 127
                Select Case Victimdata
                    ' Every other code on map 127 reaches the empty Case Else and then the Return
                    ' Nothing at the end.
                    Case AscW("A"c)
                        ' Where Progress = 4 is tested, every other Progress value gets the second
                        ' set of lines.
                        If Progress = 4 Then
                            ' Eleven lines are returned, in this order, as one array.
                            Dim S As String() = {"Quick note on status changes that you might appreciate.", _
                                                 "If you are poisoned, you'll see a small green vial on your face.", _
                                                 "You'll take a bit of damage every round until it is flushed from your system.", _
                                                 "To cure poison take a poison antidote and fight four turns in battle.", _
                                                 "It takes a while but letting poison sit around longer can be deadly.", _
                                                 "If your teammate falls asleep, you'll see some little zz's on your teammate.", _
                                                 "Use a Wake Ball to instantly wake that teammate up.", _
                                                 "He or she can also be awakened by a physical attack.", _
                                                 "If your character is slow or impeded, they'll look really shadowy.", _
                                                 "This one is hard to explain, but basically, your speed plummets and you don't receive a chance to make an attack all of the time.", _
                                                 "If you win the battle, you come back to normal, but you'll remain slow until then."}
                            ' Returning here leaves the function at once, so the final Return
                            ' Nothing is never reached from this branch.
                            Return S
                        Else
                            ' VB names are case-insensitive, so s and S are the same name. That
                            ' works only because each branch of the If is its own scope.
                            Dim s As String() = {"Hey, I'm sure you might have noticed, but there are actually diurnal monsters and nocturnal monsters.", _
                                                 "Diurnal monsters only appear during the daytime.", _
                                                 "Nocturnal monster generally appear in the eveningtime or in buildings.", _
                                                 "For instance, Muhs-Ik travel along in the morning . . . at night, you see Wakjags instead."}
                            Return s
                        End If
                    ' An empty Case Else does nothing, and control falls to the Return Nothing at
                    ' the end.
                    Case Else
                End Select
            ' On map 126 all three codes, C, A and L, follow the same pattern. They give one set
            ' of lines at Progress 4 and a second set at any other stage.
            Case 126
                Select Case Victimdata
                    Case AscW("C"c)
                        ' Event16 sets Progress to 5 when the turbines start, so after that scene
                        ' this test fails and the second array is returned.
                        If Progress = 4 Then
                            ' This S is scoped to the Then block and the next S to the Else block,
                            ' so both declarations can use the same name.
                            Dim S As String() = {"Welcome to Alvar.", _
                                                 "We apologize in advance for the electrical problems.", _
                                                 "The Gaselier Dam is under siege."}
                            Return S
                        Else
                            Dim S As String() = {"Welcome to Alvar.", _
                                                 "The electrical problem has been resolved.", _
                                                 "Thanks a bunch."}
                            Return S
                        End If
                    ' Code A on map 126 (65) is a different occupant from code A on map 127,
                    ' because the outer Select has already chosen the map.
                    Case AscW("A"c)
                        If Progress = 4 Then
                            Dim S As String() = {"Well, I was supposed to be reactivating the dam turbines, but the dam is under siege.", _
                                                 "So, I'll just spread the word on how to do it.", _
                                                 "We're desperate.", _
                                                 "If you can get to the turbines, remember to activate the air conditioning before you turn on the turbine."}
                            Return S
                        Else
                            Dim S As String() = {"Nothing says fun like going to work in the evening with nothing to do.", _
                                                 "Actually, if you wanted to get out of here, you'd have to cross Alvar River into either Nolakis or Swole.", _
                                                 "Swole leads you to the south along Alvar River in Emris . . . and Nolakis leads north along the Alvar River into the midlands."}
                            Return S
                        End If
                    ' Code L here returns lines, while code L on map 129 opens a shop. The meaning
                    ' of a code depends entirely on the map number.
                    Case AscW("L"c)
                        If Progress = 4 Then
                            Dim S As String() = {"If you really want to go into the dam, you should get a key from the back.", _
                                                 "And get a weapon.", _
                                                 "And then kiss yourself ""goodbye"" . . . lol."}
                            Return S
                        Else
                            Dim S As String() = {"Hey, we have power.  I have nothing to complain about."}
                            Return S
                        End If
                    Case Else
                End Select
            ' On map 117 only code C speaks, again split on Progress = 4.
            Case 117
                Select Case Victimdata
                    Case AscW("C"c)
                        If Progress = 4 Then
                            Dim S As String() = {"There's a small cavern to the northeast of this village.", _
                                                 "I don't like it at all.", _
                                                 "Shortly after you go inside, it gets abnormally cold.", _
                                                 "I don't know exactly what's down there, but . . . ", _
                                                 "Anyway, the dam needs power restored . . . I'm sure glad that I'm inside at night."}
                            Return S
                        Else
                            Dim S As String() = {"Welcome to Alvar.", _
                                                 "You must be a new face around here.", _
                                                 "Perhaps you'd be interested in lowfat hair gel and sugar free screwdrivers?"}
                            Return S
                        End If
                    Case Else
                End Select
            ' Map 107 does not test Progress, so code C says the same three lines at every stage.
            Case 107
                Select Case Victimdata
                    Case AscW("C"c)
                        Dim S As String() = {"Some oddball came through here looking for something that he could use as a floodlight.", _
                                             "He went to the west toward the river.", _
                                             "He was carrying a weapon, so if you see him, run away."}
                        Return S
                    Case Else
                End Select
            ' On map 105 code C gives directions only at Progress 4. Every other Progress value,
            ' lower or higher, gets the second array.
            Case 105
                Select Case Victimdata
                    Case AscW("C"c)
                        If Progress = 4 Then
                            Dim S As String() = {"Good afternoon.", _
                                                 "Do you know how to get to Gaselier Dam?", _
                                                 "Head west until you get to the river.", _
                                                 "Go north along the river.", _
                                                 "Keep going and you'll find Gaselier Dam."}
                            Return S
                        Else
                            Dim S As String() = {"Good evening.", _
                                                 "The chief wanted to tell you that this is the end of the demo.", _
                                                 "Check http://games.example/power4.htm for updates.", _
                                                 "There's a beautiful world of Power II waiting to be seen!"}
                            Return S
                        End If
                    Case Else
                End Select
            ' Code @ is 64, the same value EventOne uses for the helper cursor it creates. On map
            ' 1 that code returns these five lines with no Progress test.
            Case 1
                Select Case Victimdata
                    Case AscW("@"c)
                        Dim S As String() = {"Good afternoon.", _
                                             "The coordinator is at the item shop to the west.", _
                                             "He wants you to meet the group there, and all of you will hike to the facilities.", _
                                             "He recommends that you watch out for the local enemies for now.", _
                                             "Now, have fun and be safe."}
                        Return S
                    Case Else
                End Select
            ' Every occupant on map 15 gives these same lines, whatever its code.
            Case 15
                ' There is no inner Select here, so Victimdata is never read for map 15.
                Dim S As String() = {"Route 76 leads to a small cave, called Taylor Cave.", _
                                     "Taylor being the person who first found the cave.", _
                                     "To the west is Route 74, which goes through a long forest which leads to some more unimportant cities."}
                Return S
            ' Every occupant on map 16 opens this shop, whatever its code, and the function then
            ' returns Nothing.
            Case 16
                ' This shop offers three item types, a subset of the six at map 129. No lines are
                ' returned after it.
                LetsGoShopping(New InvItemTypes() {InvItemTypes.H_Ration, InvItemTypes.Bazooka_Shell, InvItemTypes.Poison_Antidote})

            ' On map 18, codes B and C each return fixed lines, and any other code returns
            ' Nothing.
            Case 18
                Select Case Victimdata
                    Case AscW("B"c)
                        Dim S As String() = {"Your menu can be opened by pressing Space.", _
                                             "Here you can set all kinds of stuff.  Items, weapons, armor, and straps are all used/equipped by assigning them to the character who will use it."}
                        Return S
                    Case AscW("C"c)
                        Dim S As String() = {"There's this monster called 'Toony'.", _
                                             "It has a nasty secondary attack called 'Hit', which makes it kind of dangerous.", _
                                             "Although, I hear some monsters will actually bite you... that's definitely going to hurt if you get bit."}
                        Return S
                    Case Else
                End Select
            ' Map 62 answers only code J.
            Case 62
                Select Case Victimdata
                    Case AscW("J"c)
                        Dim S As String() = {"Go west into the abandoned building.", _
                                             "Retrieve the Metal Box and return to the Headquarters and your training will be complete."}
                        Return S
                    Case Else
                End Select
            Case 74
                Select Case Victimdata
                    Case AscW("G"c)
                        Dim S As String() = {"May I help you?", _
                                             "If you take this door to the east, you'll be in a hallway.", _
                                             "Continue east to reach the dormitory", _
                                             "Or, take the first door to the south and then take the hallway all the way to the last door to talk to the Exec. Officer.", _
                                             "Well, since you are here with a C. Sgt. in company, all four of you need to see the Exec. Officer."}
                        Return S
                    Case AscW("I"c)
                        Dim S As String() = {"If you have some free time, talk to the people dressed in plaid.", _
                                             "Those are battle trainers.", _
                                             "They give you good advice on what to do in battles, equipment, and all sorts of stuff."}
                        Return S
                    Case Else
                End Select
            ' Map 75 answers only code I.
            Case 75
                Select Case Victimdata
                    Case AscW("I"c)
                        Dim S As String() = {"The door to the East goes to the dormitory.", _
                                             "To get outside, take this door to the west."}
                        Return S
                    Case Else
                End Select
            ' Map 76 answers only code H.
            Case 76
                Select Case Victimdata
                    Case AscW("H"c)
                        Dim S As String() = {"The cafeteria is at the end of this hall.", _
                                             "The cooks have left, so there shouldn't be too many people there.", _
                                             "To the east are meeting rooms."}
                        Return S
                    Case Else
                End Select
            ' Map 82 answers only code A, which returns seven lines about items.
            Case 82
                Select Case Victimdata
                    Case AscW("A"c)
                        Dim S As String() = {"Hey, hey.", _
                                             "If you'd like to know about items, I'm your man.", _
                                             "First off, there are H-Rations, B-Rations, M-Rations, and P-Rations.", _
                                             "Rations restore any HP that you've lost.", _
                                             "Also, there are items that make you feel better if your HP is fine.", _
                                             "Poison Antidote can remove Poison from your system if you get poisoned . . . it takes a while for the medicine to take effect.", _
                                             "There are also Antihistamine to cure dizziness, and Iron Salt that helps restore your body defenses."}
                        Return S
                    Case Else
                End Select
            ' Map 83 answers only code H, with a single line.
            Case 83
                Select Case Victimdata
                    Case AscW("H"c)
                        Dim S As String() = {"The Executive Officer has finished his meetings for today, so you can go right in if you want to talk to him."}
                        Return S
                    Case Else
                End Select
            ' Map 86 answers only code J.
            Case 86
                Select Case Victimdata
                    Case AscW("J"c)
                        Dim S As String() = {"Take a rest in the dormitories.", _
                                             "We'll get you in the morning."}
                        Return S
                    Case Else
                End Select
            ' Map 87 answers only code A. At 21 lines it is the longest array here.
            Case 87
                Select Case Victimdata
                    Case AscW("A"c)
                        Dim S As String() = {"The basic stat you have is HP.", _
                                             "These are your hit points.  When your HP hits zero, you fall into a coma and, once that happens, you are clearly unable to fight.", _
                                             "Next, your attack power consists of three numbers:", _
                                             "The first determines how much damage your attack does once you hit.", _
                                             "The second determines how much pain you inflict on the target.  Pain causes HP to drop at the end of every round in battle.", _
                                            "The third and last number determines how much pain increases at each round.  Bring the pain!", _
                                             "Defense also consists of three numbers:", _
                                             "The first determines how much damage you can block from an attack.", _
                                             "The second determines how much pain you can withstand.  Higher numbers allow you to feel less pain.", _
                                             "The third determines how much you can reduce pain.", _
                                             "Attack and Defense are for physical attacks, like a regular attack or something like a bite.", _
                                             "Vigor and Stamina are for aphysical attacks, such as Water and Drain.", _
                                             "Large values of Vigor strengthen the power of aphysical attacks.", _
                                             "Stamina, on the other hand is how well you can defend against aphysical attacks.", _
                                             "If possible, try to figure if an enemy is more prone to physical or aphysical attacks.", _
                                             "Evade and HitRatio affect both physical and aphysical attack: Evade is how well you can make the target miss, and HitRatio is how well you can hit the target.", _
                                             "Experience Points are what you get when you win battles . . . as you win battles, the amount required for the next level will go down.", _
                                             "When the amount for the next level reaches or passes zero, then you level up.", _
                                             "Your stats will increase by an amount.", _
                                             "Your HP will increase based on the amount of damage you received from enemies.", _
                                             "And that's about it."}
                        Return S
                    Case Else
                End Select
            Case 88
                Select Case Victimdata
                    Case AscW("I"c)
                        Dim S As String() = {"I'm still trying to remember everything that's listed on my stats.", _
                                             "GOSH . . . I DON'T KNOW WHAT HIT RATIO STANDS FOR!", _
                                             "I'm going to fail . . . "}
                        Return S
                    Case AscW("K"c)
                        Dim S As String() = {"Hey, y'all.", _
                                             "My name is Courteney, and I come from the north.  I hope to see you all in the future sometime."}
                        Return S
                    Case Else
                End Select
        End Select
        ' This line is reached by an unlisted map, an unlisted code, any empty Case Else, and both
        ' shop branches, since none of them return an array.
        Return Nothing
    End Function

    ''' <summary>
    ''' Each event runs one step per call for tick number Ec. Ticks without a Case do nothing, which
    ''' spaces the steps out as pauses. An event ends when ActiveEvent and EventCounter are both set
    ''' back to 0.
    ''' </summary>
    Private Sub EventOne(ByVal Ec As Integer)
        'In Alvar Link's house
        'Crista steps in to wake up the player
        Static BonusOcc As TileBasisFormat.MapCursor

        ' Ticks run from 0 to 68. Ticks with no Case, such as 1 to 4 and 8 to 15, change nothing,
        ' so whatever was last drawn stays on screen for those ticks.
        Select Case Ec
            Case 0
                ' The screen is filled black right after the move, so the move happens while the
                ' map is hidden.
                Self.Move(TileBasisFormat.Direction.Left_Direction)
                ' Darkener is set to opaque black here because a previous event may have left it
                ' with a lower alpha.
                Darkener.Color = System.Drawing.Color.Black
                ' Filling the whole client rectangle covers both the map and any caption, which
                ' gives a fully black screen.
                GFX.FillRectangle(Darkener, Me.ClientRectangle)
            Case 5 'Link, Crista
                ' Trim strips padding from the label, so the name sits right against the colon.
                Me.Caption = New String() {Figh(0).IdentificativeLabel.Trim & ":  Zzz..."}
                ' DrawDialogue is called instead of MapScreen, so the caption is drawn while the
                ' screen is still black.
                DrawDialogue()
            ' Step 6 draws the same caption a second time. Nothing else changes between steps 5
            ' and 6.
            Case 6
                DrawDialogue()
            Case 7
                ' Darkener is still opaque black from step 0, so this fill wipes the first caption
                ' off the screen.
                GFX.FillRectangle(Darkener, Me.ClientRectangle)
            Case 16
                ' This caption builds the name from the player's label, so it follows whatever
                ' label Figh(0) carries.
                Me.Caption = New String() {"Crista:  " & Figh(0).IdentificativeLabel.Trim & "!", _
                                           "Crista:  Wake up!", _
                                           "Crista:  It's almost 6 in the evening.  Come on.  Wake up."}
                ' This is again DrawDialogue over the dark screen, with no map drawn yet.
                DrawDialogue()
            Case 17
                DrawDialogue()
            Case 19
                ' The screen is blacked out again before the helper is created, so the helper
                ' first appears during the fade-in.
                GFX.FillRectangle(Darkener, Me.ClientRectangle)
                ' The helper starts at tile (2,1) inside the same boundary as the player.
                BonusOcc = New TileBasisFormat.MapCursor(2, 1, AscW("@"c), Self.Boundary)
                ' The helper goes into Occupants only, not EventBin, so the Static BonusOcc
                ' variable is the only handle the later steps use to move it.
                Occupants.Add(BonusOcc)
            Case 23
                ' The map is redrawn into MapGFX with the current Tileset before it is presented.
                ' This is the first map draw in this event.
                Map.DrawMap(MapGFX, Tileset)
                ' The fade-in starts from alpha 255 at this step, so the map is drawn and then
                ' completely covered.
                Darkener.Color = System.Drawing.Color.Black
                PresentMap()
                MapScreen(False)
                GFX.FillRectangle(Darkener, Me.ClientRectangle)
            Case 25
                ' The fade-in from black runs 255 at step 23, then 192, 128 and 64, and at step 31
                ' no overlay is drawn. Each fill comes after MapScreen so it darkens the freshly
                ' drawn map.
                Darkener.Color = System.Drawing.Color.FromArgb(192, System.Drawing.Color.Black)
                PresentMap()
                MapScreen(False)
                GFX.FillRectangle(Darkener, Me.ClientRectangle)
            Case 27
                PresentMap()
                ' An alpha of 128 out of 255 lets about half of the map's brightness show through
                ' the black overlay.
                Darkener.Color = System.Drawing.Color.FromArgb(128, System.Drawing.Color.Black)
                MapScreen(False)
                GFX.FillRectangle(Darkener, Me.ClientRectangle)
            Case 29
                PresentMap()
                ' This is the last darkened frame. From step 31 onward no Darkener fill is made,
                ' so the map appears at full brightness.
                Darkener.Color = System.Drawing.Color.FromArgb(64, System.Drawing.Color.Black)
                MapScreen(False)
                GFX.FillRectangle(Darkener, Me.ClientRectangle)
            Case 31
                PresentMap()
                ' Self.Data is set to 7 before every redraw from here to step 60. Any change to it
                ' made elsewhere between ticks is overwritten at each step.
                Self.Data = 7
                MapScreen(False)
            Case 34
                Me.Caption = New String() {"Crista:  *sigh*", _
                                           "Well, whenever you wake up, the coordinator wants to see you.", _
                                           "(I know you are up.)"}
                Self.Data = 7
                ' The caption is set and drawn in the same step. Step 35 then redraws it once
                ' more.
                MapScreen(False)
            Case 35
                Self.Data = 7
                MapScreen(False)
            ' Three moves down (36, 42, 48) and six moves right (38 to 52) form a staircase path.
            ' If each move goes one tile, the helper goes from (2,1) to (8,4).
            Case 36, 42, 48
                'Crista approaches
                BonusOcc.Move(TileBasisFormat.Direction.Down_Direction)
                ' Setting1 is reset to -1 after every scripted move of the helper.
                BonusOcc.Setting1 = -1
                Self.Data = 7
                MapScreen(False)
            ' Two right moves follow each down move, so down, right, right repeats three times.
            Case 38, 40, 44, 46, 50, 52
                BonusOcc.Move(TileBasisFormat.Direction.Right_Direction)
                BonusOcc.Setting1 = -1
                Self.Data = 7
                MapScreen(False)
            Case 54
                ' This removes the helper from Occupants only. The static reference stays until
                ' step 19 of a later run replaces it.
                Occupants.Remove(BonusOcc)
                ' The map is presented after the removal, so the helper no longer appears from
                ' this tick on.
                PresentMap()
            Case 60
                ' The player steps right once, four ticks before the event closes at step 68.
                Self.Move(TileBasisFormat.Direction.Right_Direction)
                ' Walk is set to 4 right after each scripted Move in these events. Events that
                ' start from player control set Walk and Run to 0 first.
                Me.Walk = 4
                MapScreen(False)
            ' These ticks only redraw. Ticks 56, 58 and 65 to 67 are not listed and draw nothing.
            Case 37, 39, 41, 43, 45, 47, 49, 51, 53, 55, 57, 59, 61, 62, 63, 64
                MapScreen(False)
            Case 68
                ' Darkener is shared, so it goes back to opaque black before the event closes.
                ' Left at alpha 64, it would only lightly tint later fills.
                Darkener.Color = System.Drawing.Color.Black
                ' Both ActiveEvent and EventCounter are reset together. Resetting only one would
                ' leave the script state half-closed.
                Me.ActiveEvent = 0
                Me.EventCounter = 0
        End Select
    End Sub

    ''' <summary>
    ''' The player walks toward a group of three, and the number of tiles walked depends on their
    ''' heading when the event starts. The scene then turns the group to face the player, plays the
    ''' introduction captions, removes the group, gives items and sets Progress to 1.
    ''' </summary>
    Private Sub EventTwo(ByVal Ec As Integer)
        'Alvar village during daytime
        Select Case Ec
            Case 0
                ' Walk and Run are reset at step 0, as in EventThree to EventSix and Event15,
                ' before any scripted movement.
                Walk = 0
                Run = 0
                ' The map is drawn before the three cursors are added, so the group first shows at
                ' the next MapScreen, on tick 3.
                MapScreen(False)
                ' Each occupant goes into both Occupants and EventBin. Later steps reach them
                ' through EventBin by index, in this order.
                AddOccToBoth(New TileBasisFormat.MapCursor(10, 8, AscW("D"c), Self.Boundary, 1, 0))
                AddOccToBoth(New TileBasisFormat.MapCursor(12, 10, AscW("E"c), Self.Boundary, 1, 0))
                AddOccToBoth(New TileBasisFormat.MapCursor(8, 10, AscW("F"c), Self.Boundary, 1, 0))
                ' Friends must hold at least four entries here. Figh(0) is left as it is; its
                ' label is the name used for the player in captions.
                Figh(1) = CType(Friends.Item(1), Fighter)
                Figh(1).Deburden()
                Figh(2) = CType(Friends.Item(2), Fighter)
                Figh(2).Deburden()
                Figh(3) = CType(Friends.Item(3), Fighter)
                Figh(3).Deburden()
            Case 2
                ' EventBin indices follow the order of the AddOccToBoth calls in step 0: index 0
                ' is the cursor at (10,8), 1 the one at (12,10) and 2 the one at (8,10).
                ' Reordering those calls changes who turns to face the player here and at steps 40
                ' and 44.
                EventBin(2, False).Heading = TileBasisFormat.TileLocation.AboutFace(Self.Heading)
                ' The caption is only stored here. It is first drawn by MapScreen on tick 3.
                Me.Caption = New String() {Figh(0).IdentificativeLabel.Trim & "!  Over here."}
            Case 3
                MapScreen(False)
            ' The player steps only on ticks where Ec And 3 is 0, which in this range means 4, 8
            ' and 12. When facing down, no branch matches and the player does not move.
            Case 4 To 15
                ' The test (Ec And 3) = 0 holds only when Ec is a multiple of four. For example, 4
                ' And 3 is 0, but 6 And 3 is 2, so tick 6 only redraws.
                If Self.Heading = TileBasisFormat.Direction.Left_Direction AndAlso (Ec And 3) = 0 Then
                    Self.Move(TileBasisFormat.Direction.Left_Direction)
                    Me.Walk = 4
                ElseIf Self.Heading = TileBasisFormat.Direction.Up_Direction AndAlso (Ec And 3) = 0 Then
                    Self.Move(TileBasisFormat.Direction.Up_Direction)
                    Me.Walk = 4
                ElseIf Self.Heading = TileBasisFormat.Direction.Right_Direction AndAlso (Ec And 3) = 0 Then
                    Self.Move(TileBasisFormat.Direction.Right_Direction)
                    Me.Walk = 4
                End If
                MapScreen(False)
            ' Facing up, the walk continues at ticks 16, 20 and 24. Facing right, it also
            ' continues at 28 below. In total that is 3 tiles facing left, 6 facing up and 7
            ' facing right.
            Case 16 To 27
                ' If the player was facing left, they have already walked their three tiles by
                ' tick 12, so no movement happens in this range.
                If Self.Heading = TileBasisFormat.Direction.Left_Direction Then
                    Ec = 32
                ElseIf Self.Heading = TileBasisFormat.Direction.Up_Direction AndAlso (Ec And 3) = 0 Then
                    Self.Move(TileBasisFormat.Direction.Up_Direction)
                    Me.Walk = 4
                ElseIf Self.Heading = TileBasisFormat.Direction.Right_Direction AndAlso (Ec And 3) = 0 Then
                    Self.Move(TileBasisFormat.Direction.Right_Direction)
                    Me.Walk = 4
                End If
                MapScreen(False)
            ' In this range only tick 28 passes the multiple-of-four test. That gives the seventh
            ' and last step when facing right.
            Case 28 To 31
                If Self.Heading = TileBasisFormat.Direction.Left_Direction Then
                    Ec = 32
                ElseIf Self.Heading = TileBasisFormat.Direction.Up_Direction Then
                    Ec = 32
                ElseIf Self.Heading = TileBasisFormat.Direction.Right_Direction AndAlso (Ec And 3) = 0 Then
                    Self.Move(TileBasisFormat.Direction.Right_Direction)
                    Me.Walk = 4
                End If
                MapScreen(False)
            ' Ticks 32 to 35 have no Case, which leaves a short pause after the walk before the
            ' greeting.
            Case 36
                Me.Caption = New String() {"Hey, " & Figh(0).IdentificativeLabel.Trim & "!  Glad you could make it.", _
                                           "We're about to head out to the Headquarters, but we were waiting to see if you would come.", _
                                           "I'm sure you will find this to be a one-in-a-million experience.", _
                                           "Let me introduce you to the others."}
                MapScreen(False)
            Case 37
                MapScreen(False)
            ' This turns the cursor at (10,8) to face opposite the player's heading. Tick 44 then
            ' turns the one at (12,10).
            Case 40
                EventBin(0, False).Heading = TileBasisFormat.TileLocation.AboutFace(Self.Heading)
            Case 44
                EventBin(1, False).Heading = TileBasisFormat.TileLocation.AboutFace(Self.Heading)
            ' The captions from tick 36 to tick 57 come in pairs. An even tick sets and draws the
            ' caption, and the next odd tick redraws it.
            Case 48
                Me.Caption = New String() {"This is Calci in the yellow.", _
                                           "And that is Slice in the blue.", _
                                           "The three of us walked over from the country of Sycond over here to beautiful Beregen country.", _
                                           "I was teaching them a couple of helpful battling skills."}
                MapScreen(False)
            Case 49
                MapScreen(False)
            Case 50
                Me.Caption = New String() {"Slice: Magee taught us a lot of stuff.  I already knew that you can do more damage with higher attack values.", _
                                           "Magee also showed us that weapons increase your accuracy because hitting an enemy without a weapon is difficult."}
                MapScreen(False)
            Case 51
                MapScreen(False)
            Case 52
                Me.Caption = New String() {"C. Sgt. Magee: Oh yeah, that's what I was about to tell you, " & Figh(0).IdentificativeLabel.Trim & ".", _
                                          "Based on the application that you sent us, we determined that you are just right for our experimental weapon.", _
                                          "(The coordinator holds up a metal ball with a flexstring attached to it.)", _
                                          "C. Sgt. Magee: This thing here is called a ""Salgador"", named after the tribe of Salgad.", _
                                          "The tribesmen used this for beating animals, with flexstrings attached to coconuts.", _
                                          "Fortunately, this is Iron, and not a coconut.  Iron is clearly better than coconut, but you can't bust it open against a tree and get milk lol."}
                MapScreen(False)
            Case 53
                MapScreen(False)
            Case 54
                Me.Caption = New String() {"Calci: It looks kind of deadly.  You can equip it with the menu, just go to item and then select the Salgador...", _
                                           "then assign it to yourself, and this will make you equip it."}
                MapScreen(False)
            Case 55
                MapScreen(False)
            Case 56
                Me.Caption = New String() {"C. Sgt. Magee: Whoa.  Look at the time.  It's after the afternoon 6.  Let's get going.", _
                                           "The Headquarters is to the east.", _
                                           "It'll probably be the afternoon 7:30 when we get there."}
                MapScreen(False)
            Case 57
                MapScreen(False)
            ' CursorAtLocation takes the spawn tile, and the returned position is passed to
            ' RemoveAt, so each of the three cursors is removed from Occupants.
            Case 58
                ' The occupants are found by their spawn tiles, so the three cursors from step 0
                ' must still stand on (10,8), (12,10) and (8,10). This script only turns them and
                ' never moves them.
                Occupants.RemoveAt(Occupants.CursorAtLocation(New TileBasisFormat.TileLocation(10, 8)))
                Occupants.RemoveAt(Occupants.CursorAtLocation(New TileBasisFormat.TileLocation(12, 10)))
                Occupants.RemoveAt(Occupants.CursorAtLocation(New TileBasisFormat.TileLocation(8, 10)))
                ' EventBin is emptied once the three occupants leave, so indices used by a later
                ' event start again from 0.
                EventBin.Clear()
                ' Two Tacet_15 are added for the two equips below. Figh(3) is given no weapon in
                ' this step.
                Mystuff.Add(New InvItemSlot(InvItemTypes.Iron_Salgador, 1))
                ' This adds 11 H_Ration in a single slot, along with the single Iron_Salgador that
                ' a caption says can be equipped from the menu.
                Mystuff.Add(New InvItemSlot(InvItemTypes.H_Ration, 11))
                Mystuff.Add(New InvItemSlot(InvItemTypes.Tacet_15, 2))
                ' The two Tacet_15 were added to Mystuff just above, so both equips come after the
                ' items exist.
                EquipWeapon(InvItemTypes.Tacet_15, Figh(1))
                EquipWeapon(InvItemTypes.Tacet_15, Figh(2))
                ' The event is closed before Progress changes and before the final PresentMap.
                Me.ActiveEvent = 0
                Me.EventCounter = 0
                ' Progress is set before PresentMap, so the map is shown at the new stage.
                Progress = 1
                PresentMap()
        End Select

    End Sub

    ''' <summary>
    ''' A short caption scene. It sets event flag 0 on its first tick, shows one multi-line caption
    ''' and closes on tick 6. It has no branches, so it plays the same way every time it starts.
    ''' </summary>
    Private Sub EventThree(ByVal Ec As Integer)

        Select Case Ec
            Case 0
                Walk = 0
                Run = 0
                PresentMap()
                MapScreen(False)
                ' Bit 0 records that this scene has played. Nothing in this event reads it back.
                EventFlags.Set(0, True)
            ' Ticks 1 to 3 have no Case, so the map stays on screen for a moment before the
            ' caption appears.
            Case 4
                Me.Caption = New String() {"C. Sgt. Magee: OK, guys.  I don't know if you have noticed this during battle, but you might see one of your hits being much stronger than others.", _
                                           "This strong hit is what I like to call a critical hit.", _
                                           "It really puts the battle back in your favor if you make a critical hit.", _
                                           "You'll even see an exclamation mark come flying off of the enemy.", _
                                           "Something else you might already know is that some attacks cause enemies to lose some HP every turn.", _
                                           "This is the wounding effect - certain monsters can protect themselves from it, but most do not.", _
                                           "If I hit something and don't kill it, you'll probably see it still losing HP."}
                MapScreen(False)
            Case 5
                MapScreen(False)
            Case 6
                ' Closing the event and then calling PresentMap returns the screen to the plain
                ' map view.
                Me.ActiveEvent = 0
                Me.EventCounter = 0
                PresentMap()
        End Select
    End Sub

    ''' <summary>
    ''' A cavern entrance cutscene that plays once. It checks flag 1, walks the party three tiles
    ''' east, shows a short conversation and turns on night when it closes.
    ''' </summary>
    Private Sub EventFour(ByVal Ec As Integer)

        Select Case Ec
            Case 0
                'Caverns
                '----------------------------------------------------
                Walk = 0
                ' Run is cleared along with Walk, so any movement left over from player control is
                ' stopped before the script takes over.
                Run = 0
                PresentMap()
                ' The cutscene plays on the first entry only. The flag is tested before it is set
                ' below, so swapping the two would skip the scene even the first time. When the
                ' flag is already set, the event closes at once and the map is shown with
                ' MapScreen(True) instead of False.
                If EventFlags.Get(1) = True Then
                    Me.ActiveEvent = 0
                    Me.EventCounter = 0
                    MapScreen(True)
                Else
                    MapScreen(False)
                End If
                ' Bit 1 marks the cavern scene as seen. Bits 0 and 2 are set by EventThree and
                ' EventFive.
                EventFlags.Set(1, True)
            Case 4
                Me.Caption = New String() {"C. Sgt. Magee: There's the cave.", _
                                           "Calci: The cave?", _
                                           "Why 'the' cave?", _
                                           "Slice: What's so special about it?"}
                MapScreen(False)
            Case 5
                MapScreen(False)
            ' The party moves three tiles right, four ticks apart. The ticks in between only
            ' redraw.
            Case 6, 10, 14
                'Party hikes east.
                Self.Move(TileBasisFormat.Direction.Right_Direction)
                Me.Walk = 4
            ' These ticks only redraw the map between the three moves.
            Case 7, 8, 9, 11, 12, 13, 15, 16, 17
                MapScreen(False)
            Case 18
                Me.Caption = New String() {"C. Sgt. Magee: No... I'm not trying to scare you guys and get everyone spooked.", _
                                           ". . . Well, maybe I am . . . ha ha.", _
                                           "Actually, several of our other troopers have sighted large bees in this cavern.", _
                                           "They mentioned ""Beedrakes"" being about the size of couches.", _
                                           "Anyone here allergic to bees?"}
                MapScreen(False)
            Case 19
                MapScreen(False)
            ' Ticks 20 to 23 have no Case, which leaves a pause before the player answers.
            Case 24
                Me.Caption = New String() {Figh(0).IdentificativeLabel.Trim & ": Not sure.  I hope not."}
                MapScreen(False)
            Case 25
                MapScreen(False)
            Case 26
                Me.Caption = New String() {"C. Sgt. Magee: Me either.", _
                                           "I forgot to tell Chervaicey to pack Histamine, so I hope you aren't allergic."}
                MapScreen(False)
            Case 27
                MapScreen(False)
            Case 28
                Me.Caption = New String() {"C. Sgt. Magee: Well, it's getting late.", _
                                           "Let's hurry up and get through this cave before it gets dark."}
                MapScreen(False)
            Case 29
                MapScreen(False)
                ' MapScreen is drawn once more before the event is closed in the same tick.
                Me.ActiveEvent = 0
                Me.EventCounter = 0
                PresentMap()
                ' IsNight is switched on only as the scene closes, after the last caption.
                Me.IsNight = True
        End Select
    End Sub

    ''' <summary>
    ''' A scripted battle start. It sets flag 2, plays two sounds, places an enemy cursor on the
    ''' map, shows one caption and then hands control to battle mode with that cursor as the
    ''' opponent.
    ''' </summary>
    Private Sub EventFive(ByVal Ec As Integer)
        'Aerodefense

        Select Case Ec
            Case 0
                Walk = 0
                Run = 0
                MapScreen(False)
                ' Bit 2 is set at the first step, before the battle, so it is already set even if
                ' the battle is lost.
                EventFlags.Set(2, True)
            Case 2
                ' PlayQuickWave is called here with only a path, unlike Event16, which also passes
                ' SND_FILENAME, SND_ASYNC and SND_LOOP.
                Boombox.PlayQuickWave(Application.StartupPath & "\bug 2.wav")
            Case 3
                Me.Caption = New String() {"Slice: Did you hear that?", _
                                           "Calci: Sounds like bees.", _
                                           "C. Sgt. Magee: Let's just hurry on through this cave."}
                MapScreen(False)
            Case 4
                MapScreen(False)
            Case 5
                Boombox.PlayQuickWave(Application.StartupPath & "\fly.wav")
                ' The enemy cursor is kept in FightingWith and also put on the map through
                ' Occupants, so it is visible for the two caption ticks before the battle.
                Me.FightingWith = New Island.TileBasisFormat.MapCursor(4, 10, 256, Self.Boundary, 5, 13)
                ' Adding the cursor to Occupants is what lets the PresentMap on tick 6 draw it.
                Occupants.Add(Me.FightingWith)
            Case 6
                Me.Caption = New String() {Figh(0).IdentificativeLabel.Trim & ": Too late..."}
                PresentMap()
                MapScreen(False)
            Case 7
                MapScreen(False)
            Case 8
                ' These bitmaps load from paths relative to the current directory, which Load set
                ' to Application.StartupPath, where the wave files above are read too.
                Skypic = New Bitmap("sky2.bmp")
                Landpic = New Bitmap("grd4.bmp")
                ' The battle music starts before SwitchToBattleMode, the same order Event15 uses.
                Boombox.PlayMusic(MusicPath & "\Aerodefense2.mid")
                ' The script is closed before SwitchToBattleMode, which is the last call in the
                ' event.
                Me.EventCounter = 0
                Me.ActiveEvent = 0
                SwitchToBattleMode(13)
        End Select
    End Sub

    ''' <summary>
    ''' A blocking scene for a route the player may not take yet. It shows a refusal caption, steps
    ''' the player back one tile and closes on tick 10.
    ''' </summary>
    Private Sub EventSix(ByVal Ec As Integer)
        'Beregen Midlands

        Select Case Ec
            Case 0
                Walk = 0
                Run = 0
                PresentMap()
                MapScreen(False)
            ' Ticks 1 and 2 have no Case, so the caption appears after a short pause.
            Case 3
                Me.Caption = New String() {Figh(0).IdentificativeLabel.Trim & ": I don't need to go this way just yet.", _
                                           "Maybe later."}
                MapScreen(False)
            Case 4
                MapScreen(False)
            Case 6
                ' This moves the player one tile the opposite way to their heading, back off the
                ' tile they tried to enter.
                Self.Move(TileBasisFormat.TileLocation.AboutFace(Self.Heading))
                Me.Walk = 4
                MapScreen(False)
            ' These three ticks redraw the map while the step back finishes, before the event
            ' closes.
            Case 7, 8, 9
                MapScreen(False)
            ' After closing, PresentMap shows the map with the player back on the tile they came
            ' from.
            Case 10
                Me.ActiveEvent = 0
                Me.EventCounter = 0
                PresentMap()
        End Select
    End Sub

#End Region

End Class
End Namespace
