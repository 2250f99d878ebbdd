' Draws the overworld layer of the form: the player, wandering characters, chests and scripted
' movers on the map, plus the dialogue box and the filename prompt. DrawMapCharacters runs over
' Occupants on each call. It copies patches of the prerendered MapPic back before drawing sprites
' over them, and it reads each cursor's Setting1 as a countdown, a chest index or a sheet row
' depending on its Data. FadeMap is a tick-driven map transition. It loads the next map and hands
' the rendering to DrawMapAndSwitch on a second thread, slides the player to the linked tile, then
' checks for events. The Battlers lock keeps that background render and the tick-26 redraw from
' overlapping.
Imports System.IO, System.Media, System.Math, System.Drawing.Drawing2D
Imports System.Threading, System.Drawing.Text, System.Drawing.Imaging

Namespace Island
Partial Public Class Isla
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Dest and Src give where the player is drawn and which part of Sprites it comes from. The
    ''' player is drawn again after every MapPic patch because a patch can cover it. It is drawn
    ''' before the character sprite, so characters overlap the player.
    ''' </summary>
    Private Sub DrawMapCharacters(ByVal Dest As Rectangle, ByVal Src As Rectangle, ByVal Charmove As Boolean)
        Dim cycle As Integer
        Dim mape As TileBasisFormat.MapCursor
        Dim CharID As Integer
        Dim MapPicRect As Rectangle

        Dim SoundNeeded As Boolean

        If Occupants.Count = 1 Then
            GFX.DrawImage(Sprites, Dest, Src, GraphicsUnit.Pixel)
            Return 'No need to draw characters when the player is alone.
        End If

        ' Each cursor is read out, changed and written back at the end of the pass. Data picks the
        ' kind: below 32 draws the player, 32 to 37 are chests, 64 to 255 are sheet characters,
        ' and 256 and up are scripted movers. Values 38 to 63 draw nothing.
        For cycle = 0 To Occupants.Count - 1 'If it is 0, let the player walk over where the character's tile is supposed to be, use a movementspeed of 0 on the event.  Make sure not to let the character walk over the player
            mape = Occupants(cycle, True)
            If mape.Data < 32 Then 'Otherwise, ignore it (its for equipping special shields or something)
                GFX.DrawImage(Sprites, Dest, Src, GraphicsUnit.Pixel)
            ElseIf mape.Data >= 64 And mape.Data <= 255 Then   'Animated Characters (Monsters, Non-monsters)
                MapPicRect = Map.GetCloseRectangle(mape.Tilelocation)
                ' Each character has a 24-px-high row in NPCs, since (CharID << 4) + (CharID << 3)
                ' is CharID * 24. Data 66 gives CharID 2 and a source Y of 48.
                CharID = mape.Data - 64
                ' Setting1 works as a countdown. A positive value means waiting and 0 means try a
                ' step. The value -1 is set only after a Move returns 1, and it sends the
                ' character through the in-between frame below.
                If mape.Setting1 > -1 Then 'It's an invading monster
                    'Make the tile that the monster is picked up from normal again
                    MapPicRect = New Rectangle((mape.XLocation << 4) - 8, (mape.YLocation << 4) - 16, 32, 40)
                    GFX.DrawImage(MapPic, MapPicRect, MapPicRect, GraphicsUnit.Pixel)
                    'Draw player
                    GFX.DrawImage(Sprites, Dest, Src, GraphicsUnit.Pixel)
                    ' The standing frame sits at column Heading * 32. It is drawn 8 px higher so
                    ' the 24-px-tall sprite rests on its 16-px tile.
                    GFX.DrawImage(NPCs, mape.XLocation << 4, (mape.YLocation << 4) - 8, New Rectangle(Convert.ToInt32(mape.Heading) << 5, (CharID << 4) + (CharID << 3), 16, 24), GraphicsUnit.Pixel)
                Else
                    'Redraw the square that the monster occupies 
                    If mape.Heading = TileBasisFormat.Direction.Left_Direction Then
                        ' Each heading branch restores a patch spanning the old and new tiles. It
                        ' then draws the odd 16-px frame of that heading's block, at source X 16,
                        ' 48, 80 or 112, half a tile back toward the tile just left. Moving left
                        ' from X 6 to 5, the sprite lands at 5*16+8 = 88 px, midway between the
                        ' two tiles.
                        MapPicRect = New Rectangle((mape.XLocation << 4) + 8, (mape.YLocation << 4) - 8, 24, 24)
                        GFX.DrawImage(MapPic, MapPicRect, MapPicRect, GraphicsUnit.Pixel)
                        'Draw player
                        GFX.DrawImage(Sprites, Dest, Src, GraphicsUnit.Pixel)
                        GFX.DrawImage(NPCs, (mape.XLocation << 4) + 8, (mape.YLocation << 4) - 8, New Rectangle(1 << 4, (CharID << 4) + (CharID << 3), 16, 24), GraphicsUnit.Pixel)
                        ' Ri.Next(1, 64) gives a wait of 1 to 63 before the next step. It also
                        ' takes the cursor out of the -1 state, so the in-between frame is drawn
                        ' only once per step.
                        mape.Setting1 = Convert.ToInt16(Ri.Next(1, 64)) 'Angle choice
                    ElseIf mape.Heading = TileBasisFormat.Direction.Up_Direction Then
                        MapPicRect = New Rectangle(mape.XLocation << 4, mape.YLocation << 4, 16, 32)
                        GFX.DrawImage(MapPic, MapPicRect, MapPicRect, GraphicsUnit.Pixel)
                        'Draw player
                        GFX.DrawImage(Sprites, Dest, Src, GraphicsUnit.Pixel)
                        ' Going up, Y*16 is 8 px lower than the usual -8 offset, which puts the
                        ' sprite half a tile toward the tile below.
                        GFX.DrawImage(NPCs, mape.XLocation << 4, mape.YLocation << 4, New Rectangle(3 << 4, (CharID << 4) + (CharID << 3), 16, 24), GraphicsUnit.Pixel)
                        mape.Setting1 = Convert.ToInt16(Ri.Next(1, 64))
                    ElseIf mape.Heading = TileBasisFormat.Direction.Right_Direction Then
                        MapPicRect = New Rectangle((mape.XLocation << 4) - 16, (mape.YLocation << 4) - 8, 32, 24)
                        GFX.DrawImage(MapPic, MapPicRect, MapPicRect, GraphicsUnit.Pixel)
                        'Draw player
                        GFX.DrawImage(Sprites, Dest, Src, GraphicsUnit.Pixel)
                        GFX.DrawImage(NPCs, (mape.XLocation << 4) - 8, (mape.YLocation << 4) - 8, New Rectangle(5 << 4, (CharID << 4) + (CharID << 3), 16, 24), GraphicsUnit.Pixel)
                        mape.Setting1 = Convert.ToInt16(Ri.Next(1, 64))
                    ElseIf mape.Heading = TileBasisFormat.Direction.Down_Direction Then
                        MapPicRect = New Rectangle((mape.XLocation << 4) - 8, (mape.YLocation << 4) - 24, 24, 40)
                        GFX.DrawImage(MapPic, MapPicRect, MapPicRect, GraphicsUnit.Pixel)
                        'Draw player
                        GFX.DrawImage(Sprites, Dest, Src, GraphicsUnit.Pixel)
                        ' Going down, -16 is half a tile above the usual -8 offset.
                        GFX.DrawImage(NPCs, mape.XLocation << 4, (mape.YLocation << 4) - 16, New Rectangle(7 << 4, (CharID << 4) + (CharID << 3), 16, 24), GraphicsUnit.Pixel)
                        mape.Setting1 = Convert.ToInt16(Ri.Next(1, 64))
                    Else
                        ' A heading outside the four tested ones gets no patch restore and is
                        ' drawn with its standing frame.
                        mape.Setting1 = Convert.ToInt16(Ri.Next(1, 64))
                        GFX.DrawImage(NPCs, mape.XLocation << 4, (mape.YLocation << 4) - 8, New Rectangle(Convert.ToInt32(mape.Heading) << 5, (CharID << 4) + (CharID << 3), 16, 24), GraphicsUnit.Pixel)
                    End If
                    ' Any character that takes the in-between frame in this pass makes the method
                    ' sort Occupants once the loop ends.
                    SoundNeeded = True 'Hearing a monster popping in the blink of an eye might be a hazard to your hearing
                End If
                ' Redraws with Charmove False move nothing. The branch above has already replaced
                ' -1 with 1 to 63, so this decrement works on that new value in the same pass. At
                ' 0 a random step is tried, and only a Move result of 1 arms the in-between frame
                ' for the next pass.
                If Charmove = True Then
                    If mape.Setting1 = 0 Then
                        If mape.Move(CType(Ri.Next(4), TileBasisFormat.Direction), Map, BlockedforNPCs) = 1 Then
                            mape.Setting1 = -1
                        End If
                    ElseIf mape.Setting1 > 0 Then
                        mape.Setting1 -= 1
                    End If
                End If
            ElseIf mape.Data = 32 Then 'Chest
                ' For chests, Setting1 indexes Chests, and the flag picks between two tiles of
                ' Tileset. Data 32 uses (64, 32) when the flag is True and (96, 32) when it is
                ' not.
                If Chests(mape.Setting1) = True Then
                    GFX.DrawImage(Tileset, mape.XLocation << 4, mape.YLocation << 4, New Rectangle(4 * 16, 2 * 16, 16, 16), GraphicsUnit.Pixel)
                Else
                    GFX.DrawImage(Tileset, mape.XLocation << 4, mape.YLocation << 4, New Rectangle(6 * 16, 2 * 16, 16, 16), GraphicsUnit.Pixel)
                End If
            ElseIf mape.Data = 33 Then 'Chest
                If Chests(mape.Setting1) = True Then
                    GFX.DrawImage(Tileset, mape.XLocation << 4, mape.YLocation << 4, New Rectangle(5 * 16, 2 * 16, 16, 16), GraphicsUnit.Pixel)
                Else
                    GFX.DrawImage(Tileset, mape.XLocation << 4, mape.YLocation << 4, New Rectangle(7 * 16, 2 * 16, 16, 16), GraphicsUnit.Pixel)
                End If
            ElseIf mape.Data = 34 Then 'Chest
                ' Data 34 to 37 take their pairs from tile row 13 (Y 208) rather than row 2.
                If Chests(mape.Setting1) = True Then
                    GFX.DrawImage(Tileset, mape.XLocation << 4, mape.YLocation << 4, New Rectangle(5 * 16, 13 * 16, 16, 16), GraphicsUnit.Pixel)
                Else
                    GFX.DrawImage(Tileset, mape.XLocation << 4, mape.YLocation << 4, New Rectangle(6 * 16, 13 * 16, 16, 16), GraphicsUnit.Pixel)
                End If
            ElseIf mape.Data = 35 Then 'Chest
                If Chests(mape.Setting1) = True Then
                    GFX.DrawImage(Tileset, mape.XLocation << 4, mape.YLocation << 4, New Rectangle(7 * 16, 13 * 16, 16, 16), GraphicsUnit.Pixel)
                Else
                    GFX.DrawImage(Tileset, mape.XLocation << 4, mape.YLocation << 4, New Rectangle(8 * 16, 13 * 16, 16, 16), GraphicsUnit.Pixel)
                End If
            ElseIf mape.Data = 36 Then 'Chest
                If Chests(mape.Setting1) = True Then
                    GFX.DrawImage(Tileset, mape.XLocation << 4, mape.YLocation << 4, New Rectangle(9 * 16, 13 * 16, 16, 16), GraphicsUnit.Pixel)
                Else
                    GFX.DrawImage(Tileset, mape.XLocation << 4, mape.YLocation << 4, New Rectangle(10 * 16, 13 * 16, 16, 16), GraphicsUnit.Pixel)
                End If
            ElseIf mape.Data = 37 Then 'Chest
                If Chests(mape.Setting1) = True Then
                    GFX.DrawImage(Tileset, mape.XLocation << 4, mape.YLocation << 4, New Rectangle(11 * 16, 13 * 16, 16, 16), GraphicsUnit.Pixel)
                Else
                    GFX.DrawImage(Tileset, mape.XLocation << 4, mape.YLocation << 4, New Rectangle(12 * 16, 13 * 16, 16, 16), GraphicsUnit.Pixel)
                End If
            ElseIf mape.Data >= 256 Then 'Custom Event 
                ' GenerateMove returns 0 to 3 for a step, or 4 and above for standing still.
                ' Without Charmove the value is forced to 4. Setting1 picks the Monsters row with
                ' the same 24-px stride as NPCs, and a value of 16 also makes GenerateMove chase
                ' Self's tile.
                If Charmove = True Then
                    CharID = GenerateMove(mape, Self.Tilelocation) 'Another arbitrary number.
                Else
                    CharID = 4 'Stand still
                End If
                If CharID >= 4 Then
                    GFX.DrawImage(Monsters, mape.XLocation << 4, (mape.YLocation << 4) - 8, New Rectangle(Convert.ToInt32(mape.Heading) << 5, ((mape.Setting1 << 4) + (mape.Setting1 << 3)), 16, 24), GraphicsUnit.Pixel)
                ElseIf CharID = 0 Then 'Going left
                    ' The 16x24 patch at the current tile is restored before Move. The stepping
                    ' frame, at Heading * 32 + 16, is then drawn wherever the cursor stands after
                    ' Move.
                    MapPicRect = New Rectangle(mape.XLocation << 4, (mape.YLocation << 4) - 8, 16, 24)
                    GFX.DrawImage(MapPic, MapPicRect, MapPicRect, GraphicsUnit.Pixel)

                    mape.Move(TileBasisFormat.Direction.Left_Direction, Map, BlockedforNPCs)
                    GFX.DrawImage(Monsters, mape.XLocation << 4, (mape.YLocation << 4) - 8, New Rectangle((Convert.ToInt32(mape.Heading) << 5) + 16, ((mape.Setting1 << 4) + (mape.Setting1 << 3)), 16, 24), GraphicsUnit.Pixel)
                ElseIf CharID = 1 Then 'Going up
                    MapPicRect = New Rectangle(mape.XLocation << 4, (mape.YLocation << 4) - 8, 16, 24)
                    GFX.DrawImage(MapPic, MapPicRect, MapPicRect, GraphicsUnit.Pixel)

                    mape.Move(TileBasisFormat.Direction.Up_Direction, Map, BlockedforNPCs)
                    GFX.DrawImage(Monsters, mape.XLocation << 4, (mape.YLocation << 4) - 8, New Rectangle((Convert.ToInt32(mape.Heading) << 5) + 16, ((mape.Setting1 << 4) + (mape.Setting1 << 3)), 16, 24), GraphicsUnit.Pixel)
                ElseIf CharID = 2 Then 'Going right
                    MapPicRect = New Rectangle(mape.XLocation << 4, (mape.YLocation << 4) - 8, 16, 24)
                    GFX.DrawImage(MapPic, MapPicRect, MapPicRect, GraphicsUnit.Pixel)

                    mape.Move(TileBasisFormat.Direction.Right_Direction, Map, BlockedforNPCs)
                    GFX.DrawImage(Monsters, mape.XLocation << 4, (mape.YLocation << 4) - 8, New Rectangle((Convert.ToInt32(mape.Heading) << 5) + 16, ((mape.Setting1 << 4) + (mape.Setting1 << 3)), 16, 24), GraphicsUnit.Pixel)
                ElseIf CharID = 3 Then 'Going down
                    MapPicRect = New Rectangle(mape.XLocation << 4, (mape.YLocation << 4) - 8, 16, 24)
                    GFX.DrawImage(MapPic, MapPicRect, MapPicRect, GraphicsUnit.Pixel)

                    mape.Move(TileBasisFormat.Direction.Down_Direction, Map, BlockedforNPCs)
                    GFX.DrawImage(Monsters, mape.XLocation << 4, (mape.YLocation << 4) - 8, New Rectangle((Convert.ToInt32(mape.Heading) << 5) + 16, ((mape.Setting1 << 4) + (mape.Setting1 << 3)), 16, 24), GraphicsUnit.Pixel)
                End If
            End If
            ' Writing the cursor back keeps this pass's changes to Setting1 and position in
            ' Occupants for the next call.
            Occupants(cycle, True) = mape
        Next
        ' The sort runs only on passes where some character took the in-between frame.
        If SoundNeeded Then Occupants.Sort()
    End Sub
    ''' <summary>
    ''' Reveals Caption(0) one word per call. LastCharacterShown jumps to the next space after its
    ''' current position, or to the full length when no space remains. For "Hi there you" the box
    ''' shows "Hi", then "Hi there", then all 12 characters, and holds there.
    ''' </summary>
    Private Sub DrawDialogue()
        If Caption IsNot Nothing Then
            If LastCharacterShown < Caption(0).Length Then
                LastCharacterShown = Caption(0).IndexOf(" "c, LastCharacterShown + 1)
                If LastCharacterShown = -1 Then LastCharacterShown = Caption(0).Length
            ElseIf LastCharacterShown > Caption(0).Length Then
                LastCharacterShown = 0
            End If
            ' The box is redrawn at Y 382 on every call, even when no new word was added.
            DrawStylizedBox(Caption(0).Substring(0, LastCharacterShown), DfltBrsh, 0, 382, FULLWIDTH, FULLHEIGHT)
        Else : LastCharacterShown = 0
        End If
    End Sub

    ''' <summary>
    ''' Returns a step code for a scripted mover. Values 0 to 3 line up with the left, up, right and
    ''' down branches in DrawMapCharacters, and anything from 4 up means stand still.
    ''' </summary>
    Private Function GenerateMove(ByVal Mover As TileBasisFormat.MapCursor, ByVal Destination As TileBasisFormat.TileLocation) As Integer
        ' Setting1 16 is the only value that chases. One call in eight returns 4 to pause.
        ' Otherwise, comparing dy with dx and -dy with dx splits the plane along both diagonals.
        ' From (5,5) toward (2,6), dy 1 > dx -3 and -dy -1 > -3, so the result is Left. Toward
        ' (5,9) it is Down, toward (9,5) Right and toward (5,1) Up.
        If Mover.Setting1 = 16 Then
            If Ri.Next(8) = 0 Then Return 4
            Dim StartLoc As TileBasisFormat.TileLocation = Mover.Tilelocation
            If Destination.TY - StartLoc.TY > Destination.TX - StartLoc.TX Then
                If StartLoc.TY - Destination.TY > Destination.TX - StartLoc.TX Then
                    Return TileBasisFormat.Direction.Left_Direction
                Else : Return TileBasisFormat.Direction.Down_Direction
                End If
            Else
                If StartLoc.TY - Destination.TY > Destination.TX - StartLoc.TX Then
                    Return TileBasisFormat.Direction.Up_Direction
                Else : Return TileBasisFormat.Direction.Right_Direction
                End If
            End If
        End If

        ' Any other mover gets 0 to 63. Only 0 to 3 make DrawMapCharacters step, so a wanderer
        ' moves on about one call in sixteen.
        Return Ri.Next(64)
    End Function

    ''' <summary>
    ''' Reset True only sets the counter. After tick 28 no case matches, so later calls just count
    ''' up until the next reset.
    ''' </summary>
    Private Sub FadeMap(ByVal Reset As Boolean)
        ' The count becomes 0 after the increment at the end, so the next call draws tick 0. Only even
        ' ticks draw; the others just advance the count.
        If Reset Then
            FadeFramesPassed = -1
        Else
            Select Case FadeFramesPassed
                Case 0
                    PresentMap() 'Don't cheat by using the graphics card
                    ' The standing frame comes from source X Self.Data * 16 and Y Heading * 24.
                    GFX.DrawImage(Sprites, New Rectangle(Self.XLocation << 4, (Self.YLocation << 4) - 8, 16, 24), New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24), GraphicsUnit.Pixel)
                Case 4
                    ' Half-alpha black dims the old map. Tick 8 switches Darkener to opaque black,
                    ' and ticks 10 to 24 reuse it to blank the screen on each drawn tick.
                    Darkener.Color = Color.FromArgb(128, Color.Black)
                    PresentMap() 'Don't cheat by using the graphics card
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    GFX.DrawImage(Sprites, New Rectangle(Self.XLocation << 4, (Self.YLocation << 4) - 8, 16, 24), New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24), GraphicsUnit.Pixel)
                Case 8
                    Darkener.Color = Color.Black
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    GFX.DrawImage(Sprites, New Rectangle(Self.XLocation << 4, (Self.YLocation << 4) - 8, 16, 24), New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24), GraphicsUnit.Pixel)
                    ' LinkedTile is read here and used later by the slide and by MoveTo. The new
                    ' map is drawn into MapGFX by DrawMapAndSwitch on a separate thread, so this
                    ' tick does not wait for the render.
                    LinkedTile = GetLinkingMap(Self)
                    LoadMap(MapID)
                    th = New Thread(AddressOf DrawMapAndSwitch)
                    th.Name = "P2MapHandler"
                    th.Start()
                Case 10
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    ' The player slides toward LinkedTile in eighths of the distance per two ticks. Going
                    ' from X 5 to 8, the offset is 6 px here, 24 px at tick 16, and 48 px (3
                    ' tiles) once MoveTo runs at tick 24.
                    GFX.DrawImage(Sprites, (Self.XLocation << 4) + ((LinkedTile.TX - Self.XLocation) << 1), (Self.YLocation << 4) + ((LinkedTile.TY - Self.YLocation) << 1) - 8, New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24), GraphicsUnit.Pixel)
                Case 12
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    GFX.DrawImage(Sprites, (Self.XLocation << 4) + ((LinkedTile.TX - Self.XLocation) << 2), (Self.YLocation << 4) + ((LinkedTile.TY - Self.YLocation) << 2) - 8, New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24), GraphicsUnit.Pixel)
                Case 14
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    GFX.DrawImage(Sprites, (Self.XLocation << 4) + (LinkedTile.TX - Self.XLocation) * 6, (Self.YLocation << 4) + (LinkedTile.TY - Self.YLocation) * 6 - 8, New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24), GraphicsUnit.Pixel)
                Case 16
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    GFX.DrawImage(Sprites, (Self.XLocation << 4) + ((LinkedTile.TX - Self.XLocation) << 3), (Self.YLocation << 4) + ((LinkedTile.TY - Self.YLocation) << 3) - 8, New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24), GraphicsUnit.Pixel)
                Case 18
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    GFX.DrawImage(Sprites, (Self.XLocation << 4) + (LinkedTile.TX - Self.XLocation) * 10, (Self.YLocation << 4) + (LinkedTile.TY - Self.YLocation) * 10 - 8, New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24), GraphicsUnit.Pixel)
                Case 20
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    GFX.DrawImage(Sprites, (Self.XLocation << 4) + (LinkedTile.TX - Self.XLocation) * 12, (Self.YLocation << 4) + (LinkedTile.TY - Self.YLocation) * 12 - 8, New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24), GraphicsUnit.Pixel)
                Case 22
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    GFX.DrawImage(Sprites, (Self.XLocation << 4) + (LinkedTile.TX - Self.XLocation) * 14, (Self.YLocation << 4) + (LinkedTile.TY - Self.YLocation) * 14 - 8, New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24), GraphicsUnit.Pixel)
                Case 24
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    ' MoveTo puts Self on LinkedTile. This draw therefore lands a full tile offset
                    ' from the old spot, where the tick-22 slide was heading.
                    Self.MoveTo(LinkedTile)
                    GFX.DrawImage(Sprites, New Rectangle(Self.XLocation << 4, (Self.YLocation << 4) - 8, 16, 24), New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24), GraphicsUnit.Pixel)
                Case 25 'Preserve
                Case 26
                    GetMapMusic()
                    ' If DrawMapAndSwitch still holds the Battlers lock, this tick waits for it.
                    ' PresentMap then runs only after the new map has been drawn into MapGFX.
                    SyncLock Battlers
                        Darkener.Color = Color.FromArgb(128, Color.Black)
                        PresentMap() 'Don't cheat by using the graphics card
                        GFX.FillRectangle(Darkener, Me.ClientRectangle)
                        GFX.DrawImage(Sprites, New Rectangle(Self.XLocation << 4, (Self.YLocation << 4) - 8, 16, 24), New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24), GraphicsUnit.Pixel)
                    End SyncLock
                Case 28
                    ' Darkener is set back to opaque black without a fill, so the map appears
                    ' undimmed.
                    Darkener.Color = Color.Black
                    PresentMap() 'Don't cheat by using the graphics card
                    GFX.DrawImage(Sprites, New Rectangle(Self.XLocation << 4, (Self.YLocation << 4) - 8, 16, 24), New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24), GraphicsUnit.Pixel)
                    MyMode = Dispmode.MapScreen
                    ' The first matching map and progress pair wins. The EventFlags bits keep the
                    ' events for maps 44 and 51 from starting again.
                    If Progress = 0 AndAlso MapID = 16 Then
                        ActiveEvent = 2
                    ElseIf Progress = 1 AndAlso Not EventFlags.Get(0) AndAlso MapID = 44 Then
                        ActiveEvent = 3
                    ElseIf Progress = 1 AndAlso Not EventFlags.Get(2) AndAlso MapID = 51 Then
                        ActiveEvent = 5
                    ElseIf MapID = 86 AndAlso Progress = 1 Then
                        ActiveEvent = 8
                    ElseIf MapID = 88 AndAlso Progress = 2 Then
                        ActiveEvent = 9
                    ElseIf MapID = 61 AndAlso Progress = 1 Then
                        ActiveEvent = 10
                    ElseIf MapID = 98 AndAlso Progress = 3 AndAlso Mystuff.Has(New InvItemSlot(InvItemTypes.Metal_Box, 1), False) Then
                        ActiveEvent = 12
                    End If
            End Select
        End If
        ' Every call advances exactly one tick, whichever case ran.
        FadeFramesPassed += 1
    End Sub

    ''' <summary>
    ''' Runs on the P2MapHandler thread started at tick 8. It draws the freshly loaded map into
    ''' MapGFX behind the black screen.
    ''' </summary>
    Private Sub DrawMapAndSwitch()
        SyncLock Battlers
            MapGFX.FillRectangle(Brushes.Black, Me.ClientRectangle)
            Map.DrawMap16(MapGFX, Tileset)
            ' The night tint is laid only on maps exactly TILESX by TILESY.
            ' DrawSpecificTileOfMap16 then draws tile 35 over the tint.
            If IsNight AndAlso Map.Width = TILESX AndAlso Map.Height = TILESY Then
                MapGFX.FillRectangle(NightBrush, New Rectangle(New Point(0, 0), MapPic.Size))
                Map.DrawSpecificTileOfMap16(MapGFX, Tileset, 35)
            ElseIf MapID >= 124 AndAlso MapID <= 130 AndAlso Map.Width < TILESX AndAlso Progress = 4 Then 'Volcano apparently greases each map in the game with darkness but when it comes to cutscenes on small platforms it fails because the maps are so small.
                MapGFX.FillRectangle(NightBrush, New Rectangle(New Point(0, 0), MapPic.Size))
                Map.DrawSpecificTileOfMap16(MapGFX, Tileset, 35)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' AGameMapWasLoaded runs before the file is read. MapID changes only after FillMap returns, so
    ''' an exception in FillMap leaves MapID on the old map. Map 7 reads m007.map from the startup
    ''' folder.
    ''' </summary>
    Private Sub LoadMap(ByVal Num As Integer)
        AGameMapWasLoaded(Num)
        Map.FillMap(Application.StartupPath + "\m" & Num.ToString("000") & ".map")
        MapID = Num
    End Sub

    ''' <summary>
    ''' Draws the map as background, then the prompt box. PromptScreen 1 and 2 each add a warning
    ''' line in SelBrsh, and any other value adds none. The typed Filename is drawn at Y 150 on
    ''' every call.
    ''' </summary>
    Private Sub FilenamePromptScreen()
        MapScreen(False)
        DrawStylizedBox(100, 100, 460, 200)
        GFX.DrawString("Please specify your filename.", Me.Font, DfltBrsh, 115.0F, 110.0F)
        GFX.DrawString("Backspace to clear last letter, Delete to clear entire filename.", Me.Font, DfltBrsh, 115.0F, 125.0F)
        If PromptScreen = 1 Then
            GFX.DrawString("This filename exists.  Press Enter to overwrite.", Me.Font, SelBrsh, 115.0F, 140.0F)
        ElseIf PromptScreen = 2 Then
            GFX.DrawString("This file does not exist.  Please specify a new one.", Me.Font, SelBrsh, 115.0F, 140.0F)
        End If
        GFX.DrawString(Filename, Me.Font, DfltBrsh, 115.0F, 150.0F)
    End Sub

End Class
End Namespace
