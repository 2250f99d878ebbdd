' Runs four scripted map events as step machines, maps overworld edge crossings to neighbouring
' maps, saves and loads game state in a binary .pii file, and fits a parabola through three
' points. Each EventNN sub is called with a step number Ec: even steps mostly set Caption, odd
' steps call MapScreen(False), and the last step clears EventCounter and ActiveEvent to end the
' event. The events share state through EventFlags bits; Event17 sets bit 9, which Event16
' requires before it sets bit 8. SaveProgress and LoadProgress must write and read fields in
' exactly the same order, because the file has no field markers.
Option Explicit On

Namespace Island
Partial Public Class Isla
    Inherits System.Windows.Forms.Form


#Region " Events "

    ''' <summary>
    ''' Cutscene and fight with a guard; EventFlags bit 7 records that the fight has already been
    ''' started, so later runs skip to the end.
    ''' </summary>
    Private Sub Event15(ByVal Ec As Integer)
        ' Static so the cursor built at step 2 is still held at step 28, when it becomes the
        ' battle opponent.
        Static Guard As TileBasisFormat.MapCursor
        Select Case Ec
            Case Is = 0
                Walk = 0
                Run = 0
                ' When the fight already happened, EventCounter jumps to 27, past the dialogue
                ' steps, and at step 28 bit 7 sends it into the Else branch.
                If EventFlags.Get(7) Then
                    EventCounter = 27
                End If
            Case Is = 2
                ' The guard cursor is added to Occupants before PresentMap is called for this
                ' step.
                Guard = New TileBasisFormat.MapCursor(11, 10, 256, Self.Boundary, 22, 57)
                Occupants.Add(Guard)
                Caption = New String() {"???: Heh heh heh."}
                PresentMap()
            Case Is = 3
                MapScreen(False)
            Case Is = 4
                Caption = New String() {"Rei: Oh no, it's another one of those guards."}
            Case Is = 5
                MapScreen(False)
            Case Is = 6
                Caption = New String() {"Guard: . . .", "Guard: How did you know?"}
            Case Is = 7
                MapScreen(False)
            Case Is = 8
                Caption = New String() {"Rei: Idiot."}
            Case Is = 9
                MapScreen(False)
            Case Is = 10
                Caption = New String() {"Guard: AAAAAAARRRRRGHH!  DON'T CALLING ME AN IDIOT!"}
            Case Is = 11
                MapScreen(False)
            Case Is = 12
                Caption = New String() {"Rei: Don't worry, I won't ""calling"" you that anymore ha ha ha"}
            Case Is = 13
                MapScreen(False)
            Case Is = 14
                Caption = New String() {Figh(0).IdentificativeLabel.Trim + ": psst... Rei, can you calm down a little please?", "I don't like the look of that big box machine."}
            Case Is = 15
                MapScreen(False)
            Case Is = 16
                Caption = New String() {"Rei: So . . . what kind of machine is that.", Figh(0).IdentificativeLabel.Trim + ": *sigh*"}
            Case Is = 17
                MapScreen(False)
            Case Is = 18
                Caption = New String() {"Guard: It's a killing machine.", "You see, what happens is I am going to use this machine to PERMANENTLY damage the Gaselier Dam's inlet so that the people of Emris don't run their electrical signaling junk.", "This will allow battery-operated signal devices to work PERFECTLY, because NOTHING here will be able to receive or interfere with our signals that come through.", "Turning off the turbines - simply a good start, but we figured some speed bumps like you would be trying to turn them back on."}
            Case Is = 19
                MapScreen(False)
            Case Is = 20
                Caption = New String() {"Rei: Why would you want to receive a signal here in the Gaselier Dam, anyway?", "Surely, it would be wiser to go outside, doofus."}
            Case Is = 21
                MapScreen(False)
            Case Is = 22
                Caption = New String() {"Guard: WELL, OF COURSE I'm going to go OUTSIDE to check the signal, moron.", "The signal is so faint though, and it only comes in 14 hours.  If I miss it, I'm in trouble."}
            Case Is = 23
                MapScreen(False)
            Case Is = 24
                Caption = New String() {"Rei: Where is this signal coming from?"}
            Case Is = 25
                MapScreen(False)
            Case Is = 26
                Caption = New String() {"Guard: Oh will YOU SHUT UP!?", "I can clearly see that you are just trying to make me talk.", "It's not going to work.", "And you are NOT going to turn on those turbines either.", "You two are simple pests . . . simple but annoying pests.", "So, I am going to exterminate you both!", "Quickly, too."}
            Case Is = 27
                MapScreen(False)
            Case Is = 28
                PresentMap()

                ' Bit 7 is set before switching to battle so a later run of this event takes the
                ' Else branch instead of starting the fight again; EventCounter and ActiveEvent
                ' are cleared in both branches to end the event.
                If Not EventFlags.Get(7) Then
                    Skypic = New Bitmap("sky4.bmp")
                    Landpic = New Bitmap("grd8.bmp")
                    FightingWith = Guard
                    EventFlags.Set(7, True)
                    EventCounter = 0
                    ActiveEvent = 0
                    SwitchToBattleMode(57)
                    Boombox.PlayMusic(MusicPath & "\Aerodefense2.mid")
                Else
                    EventCounter = 0
                    ActiveEvent = 0
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Turns on the turbines only when EventFlags bit 9, set by Event17, is on; bit 8 records that
    ''' they are running.
    ''' </summary>
    Private Sub Event16(ByVal Ec As Integer)
        Select Case Ec
            Case Is = 0
                PresentMap()
                ' Once the turbines are on, the event ends at step 0 and returns to the map.
                If EventFlags.Get(8) Then
                    ActiveEvent = 0
                    EventCounter = 0
                    MapScreen(True)
                End If
            Case Is = 2
                If EventFlags.Get(9) Then
                    Caption = New String() {"Turbines are now active.", Figh(0).IdentificativeLabel.Trim + ": Great, the dam is functional.", "Let's get back to the GSL station."}
                    ' Sets Progress to 5 and night, and starts a looping asynchronous wave that
                    ' keeps playing until another PlaySound call replaces or purges it.
                    Progress = 5
                    IsNight = True
                    EventFlags.Set(8, True)
                    Boombox.PlayQuickWave(Application.StartupPath & "\Big Machine loop.wav", Sonic2.SND_FILENAME Or Sonic2.SND_ASYNC Or Sonic2.SND_LOOP)
                Else
                    Caption = New String() {"The computer says that the turbines cannot turn on because the turbine air conditioner is inactive.", "Oh!  I need to turn on the air conditioner first."}
                End If
                MapScreen(False)
            Case Is = 3
                MapScreen(False)
            Case Is = 4
                ActiveEvent = 0
                EventCounter = 0
        End Select
    End Sub

    ''' <summary>
    ''' Enables the air conditioner; bit 9 is set only at the last step, after the message has been
    ''' shown.
    ''' </summary>
    Private Sub Event17(ByVal Ec As Integer)
        Select Case Ec
            Case Is = 0
                PresentMap()
                ' If it is already enabled, the event ends at once without replaying the sound or
                ' the message.
                If EventFlags.Get(9) Then
                    ActiveEvent = 0
                    EventCounter = 0
                    MapScreen(True)
                End If
            Case Is = 2
                Boombox.PlayQuickWave(Application.StartupPath & "\Switch.wav")
                Caption = New String() {"Turbine air conditioning systems enabled."}
                MapScreen(False)
            Case Is = 3
                MapScreen(False)
            Case Is = 4
                EventFlags.Set(9, True)
                ActiveEvent = 0
                EventCounter = 0
        End Select
    End Sub

    ''' <summary>
    ''' Door check; the key is tested with Remove set to False, so it stays in the inventory.
    ''' </summary>
    Private Sub Event18(ByVal Ec As Integer)
        Select Case Ec
            Case Is = 0
                PresentMap()
            Case Is = 2
                If Mystuff.Has(New InvItemSlot(InvItemTypes.Gaselier_Dam_Key, 1), False) Then
                    ' Replaces the tile at (25, 15) of the loaded map; without the key the map is
                    ' left unchanged.
                    Map(25, 15) = TileBasisFormat.OverworldTileSet.XWind_Outdoors_Locked_Wooden_Door
                    Caption = New String() {"Great, this key unlocks the door!", "Let's go in!"}
                Else
                    Caption = New String() {"Hmph - it's locked.", "I need to find a key."}
                End If
                MapScreen(False)
            Case Is = 3
                MapScreen(False)
            Case Is = 4
                PresentMap()
                ActiveEvent = 0
                EventCounter = 0
        End Select
    End Sub

#End Region

#Region " Map Link Subs: When Player Crosses Over an Edge "

    ''' <summary>
    ''' Picks the neighbouring map from the heading when an edge is crossed, sets MapID to it, and
    ''' returns the tile on the opposite edge, keeping the row or column. Example: heading left at
    ''' (1, 12) gives the west map and tile (33, 12); heading down at (7, 25) gives the south map
    ''' and tile (7, 1). Any other heading leaves MapID unchanged and returns the default
    ''' TileLocation.
    ''' </summary>
    Private Function OverworldMapLink(ByVal Loc As TileBasisFormat.MapCursor, ByVal Wmapid As Integer, ByVal Nmapid As Integer, ByVal Emapid As Integer, ByVal Smapid As Integer) As TileBasisFormat.TileLocation
        If Loc.Heading = TileBasisFormat.Direction.Left_Direction Then
            MapID = Wmapid
            OverworldMapLink.TX = 33
            OverworldMapLink.TY = Loc.YLocation
        ElseIf Loc.Heading = TileBasisFormat.Direction.Up_Direction Then
            MapID = Nmapid
            OverworldMapLink.TX = Loc.XLocation
            OverworldMapLink.TY = 25
        ElseIf Loc.Heading = TileBasisFormat.Direction.Right_Direction Then
            MapID = Emapid
            OverworldMapLink.TX = 1
            OverworldMapLink.TY = Loc.YLocation
        ElseIf Loc.Heading = TileBasisFormat.Direction.Down_Direction Then
            MapID = Smapid
            OverworldMapLink.TX = Loc.XLocation
            OverworldMapLink.TY = 1
        End If
    End Function

    ''' <summary>
    ''' Sets MapID as a side effect and returns tile (X, Y), so a caller sets position and map in
    ''' one expression.
    ''' </summary>
    Private Function SetLoc(ByVal X As Integer, ByVal Y As Integer, ByVal M As Integer) As TileBasisFormat.TileLocation
        MapID = M
        Return New TileBasisFormat.TileLocation(X, Y)
    End Function

#End Region

#Region " Save and Load Procedures "

    ''' <summary>
    ''' Reads position, map, chest bits, event bits, inventory, night, play time, eight colours,
    ''' fighters and four party slots, in the order SaveProgress writes them; FileMode.Open throws
    ''' if Filename.pii does not exist.
    ''' </summary>
    Private Sub LoadProgress(ByVal Filename As String)

        Dim FS As New System.IO.FileStream(Filename & ".pii", IO.FileMode.Open)
        Dim BR As New IO.BinaryReader(FS)
        Dim E(NUMEVENTS - 1) As Byte
        Dim I(31) As Byte

        ' Arguments are evaluated left to right, so X is read before Y, matching the write order.
        Self.MoveTo(New TileBasisFormat.TileLocation(BR.ReadInt32, BR.ReadInt32))
        MapID = BR.ReadInt32
        ' 128 bytes give 1024 chest bits and 32 bytes give 256 event bits; these counts must match
        ' the lengths of Chests and EventFlags at save time, since BitArrayToByteArray writes
        ' Length \ 8 bytes.
        E = BR.ReadBytes(128)
        I = BR.ReadBytes(32)
        Chests = New BitArray(E)
        EventFlags = New BitArray(I)
        Mystuff = New Inventory(BR)
        IsNight = BR.ReadBoolean
        ' The file holds elapsed play seconds, so StartTime is moved back by that amount; 3600
        ' saved puts StartTime one hour before now, and the clock continues from there.
        StartTime = DateTime.Now.AddSeconds(-BR.ReadDouble)
        Progress = BR.ReadInt32
        BorderOne = Color.FromArgb(BR.ReadInt32)
        BorderTwo = Color.FromArgb(BR.ReadInt32)
        WindowOne = Color.FromArgb(BR.ReadInt32)
        WindowTwo = Color.FromArgb(BR.ReadInt32)
        SelBrsh.Color = Color.FromArgb(BR.ReadInt32)
        NABrsh.Color = Color.FromArgb(BR.ReadInt32)
        NASelBrsh.Color = Color.FromArgb(BR.ReadInt32)
        ImptBrsh.Color = Color.FromArgb(BR.ReadInt32)
        ResetGradientBrushes()
        ' The saved count is passed as the capacity, and the loop reads Capacity fighters.
        Friends = New ArrayList(BR.ReadInt32)
        For I32% = 0 To Friends.Capacity - 1
            Friends.Add(New Fighter(BR, False))
        Next
        For I32% = 0 To 3
            Dim Slot As Integer = BR.ReadInt32
            ' -1 marks an empty party slot; any other value, minus one, is used as an index into
            ' Friends.
            If Slot > -1 Then
                Figh(I32%) = Friends(Slot - 1)
            Else
                Figh(I32%) = Nothing
            End If
        Next

        BR.Close()
        FS.Close()

        Figh(0) = Friends(0) 'For now, the main character is locked in my party!

        ' The map is loaded only after MapID and the flags are restored, then SetOccupants runs
        ' for it.
        LoadMap(MapID)
        SetOccupants()
    End Sub

    ''' <summary>
    ''' FileMode.Create replaces any existing file of the same name.
    ''' </summary>
    Private Sub SaveProgress(ByVal Filename As String)
        Dim FS As New System.IO.FileStream(Filename & ".pii", IO.FileMode.Create)
        Dim BW As New IO.BinaryWriter(FS)
        Dim B() As Byte

        BW.Write(Self.XLocation)
        BW.Write(Self.YLocation)
        BW.Write(MapID)

        B = BitArrayToByteArray(Chests)
        BW.Write(B)

        B = BitArrayToByteArray(EventFlags)
        BW.Write(B)

        Mystuff.ToFile(BW)

        BW.Write(IsNight)

        ' Stores elapsed seconds rather than StartTime itself, so loading can rebase the clock on
        ' the current time.
        Dim Temp As Double = DateTime.Now.Subtract(StartTime).TotalSeconds

        BW.Write(Temp)
        BW.Write(Progress)
        BW.Write(BorderOne.ToArgb())
        BW.Write(BorderTwo.ToArgb())
        BW.Write(WindowOne.ToArgb())
        BW.Write(WindowTwo.ToArgb())
        BW.Write(SelBrsh.Color.ToArgb())
        BW.Write(NABrsh.Color.ToArgb())
        BW.Write(NASelBrsh.Color.ToArgb())
        BW.Write(ImptBrsh.Color.ToArgb())

        BW.Write(Friends.Count)
        For Each F As Fighter In Friends
            F.ToFile(BW, False)
        Next

        For I32% = 0 To 3
            If Figh(I32%) Is Nothing Then
                BW.Write(-1)
            Else
                BW.Write(Figh(I32%).IDNumber)
            End If
        Next

        BW.Close()
        FS.Close()
    End Sub

    Private Function BitArrayToByteArray(ByVal BA As BitArray) As Byte()
        ' The new array starts all zero, so only set bits need to be ORed in.
        ReDim BitArrayToByteArray(BA.Length \ 8 - 1)

        Dim ByteCount As Integer = 0
        Dim ByteLength As Integer

        ' Bytes refers to the same array as the return value, so setting bits in it fills the
        ' result.
        Dim Bytes As Byte() = BitArrayToByteArray
        For I32% = 0 To BA.Length - 1
            ' Bit i goes to byte i \ 8 at position i Mod 8, least significant first; bits 0 and 9
            ' set in a 16-bit array give bytes {1, 2}.
            If BA(I32%) Then Bytes(ByteCount) = Bytes(ByteCount) Or Convert.ToByte(1 << ByteLength)
            ByteLength += 1
            If ByteLength = 8 Then
                ByteCount += 1
                ByteLength = 0
            End If
        Next
    End Function

#End Region

    ''' <summary>
    ''' Returns {A, B, C} of y = A*x^2 + B*x + C through the three points, or Nothing when any two X
    ''' values are equal. A is the difference of the two chord slopes over X3 - X1, B follows from
    ''' the second chord and C from the first point. Example: (0,0), (1,1), (2,4) give M12 = 1, M23
    ''' = 3, A = 1, B = 3 - 1*3 = 0, C = 0.
    ''' </summary>
    Private Function GetParabolaParameters(ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal X3 As Integer, ByVal Y3 As Integer) As Double()
        If (X1 = X2 OrElse X2 = X3) OrElse X1 = X3 Then Return Nothing
        Dim M12, M23 As Double
        Dim A, B, C As Double
        ' The / operator yields Double here, so integer points still give fractional slopes.
        M12 = (Y2 - Y1) / (X2 - X1)
        M23 = (Y3 - Y2) / (X3 - X2)
        A = (M23 - M12) / (X3 - X1)
        B = M23 - A * (X3 + X2)
        C = Y1 - A * X1 * X1 - B * X1
        Return New Double() {A, B, C}
    End Function

End Class

End Namespace
