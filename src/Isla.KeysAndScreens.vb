' Handles keyboard input and the frame-by-frame screens of the game form. KeyDown and KeyUp keep a
' held-key flag through the form's default indexer, which MapScreen later reads to decide whether
' to keep walking. While no event is active, KeyDown sends each key to the handler for the current
' MyMode; while one is active, it only answers prompts. SplashScreen and NewGameFade each advance
' one step per call on their own frame counter and must be reset with True before use. MapScreen
' animates walking or running one frame per call and, when a step ends, checks triggers through
' TransfertoAvailableEvent before chaining the next step from held keys.
Imports System.Threading.Thread
Imports System.Drawing.Drawing2D
Imports System.Math
Imports Island.TileBasisFormat
Imports Microsoft.DirectX.AudioVideoPlayback

Namespace Island
Partial Public Class Isla
    Inherits System.Windows.Forms.Form

#Region " Form and Object Declarations "


    Dim a As Integer
    Dim f As Double
    ''' <summary>
    ''' Flips on every idle MapScreen call, and Self.Data advances only on calls where it was set,
    ''' so the idle animation changes frame every second call.
    ''' </summary>
    Dim x As Boolean

#End Region

    'Moves the selection through the shop list and buys the selected item.
    Private Sub ShoppingControls(ByVal ek As Keys)
        ' MnSelIndex runs from 0 to MerchandiseList.Length inclusive; the value Length is one past
        ' the last item and acts as the row that leaves the shop.
        If ek = Keys.Down Then
            ' Pressing Down at the exit row keeps the index there and plays no sound, so the click
            ' sound means the selection moved.
            If MnSelIndex >= MerchandiseList.Length Then
                MnSelIndex = MerchandiseList.Length
            Else
                MnSelIndex += 1
                Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
            End If
        ElseIf ek = Keys.Up Then
            If MnSelIndex <= 0 Then
                MnSelIndex = 0
            Else
                MnSelIndex -= 1
                Boombox.PlayQuickWave(Application.StartupPath & "\Thip.wav")
            End If
        ElseIf ek = Keys.Right OrElse ek = Keys.Enter Then
            ' Choosing the exit row returns to the map like Left or Backspace; the map is
            ' presented before the mode changes so the next frame has a drawn map.
            If MnSelIndex = MerchandiseList.Length Then
                Boombox.PlayQuickWave(Application.StartupPath & "\bootstep.wav")
                PresentMap()
                MyMode = Dispmode.MapScreen
            Else
                Dim cost As Integer = GetItemUnivCost(MerchandiseList(MnSelIndex))
                Dim owned As Integer = Mystuff.Count(MerchandiseList(MnSelIndex))
                ' A purchase needs enough Figh(0).Auxiliary and fewer than 100 of the item owned.
                ' For example, with cost 30 and 50 held, one press buys and leaves 20; a second
                ' press fails and plays walk.wav.
                If cost <= Figh(0).Auxiliary AndAlso owned < 100 Then
                    Mystuff.Add(New InvItemSlot(MerchandiseList(MnSelIndex), 1))
                    Figh(0).Auxiliary -= cost
                    Boombox.PlayQuickWave(Application.StartupPath & "\Button 2.wav")
                Else
                    Boombox.PlayQuickWave(Application.StartupPath & "\walk.wav")
                End If
            End If
        ElseIf ek = Keys.Left OrElse ek = Keys.Back Then
            Boombox.PlayQuickWave(Application.StartupPath & "\bootstep.wav")
            PresentMap()
            MyMode = Dispmode.MapScreen
        End If
    End Sub

    'Responds to all key events that have to do with events and movement.
    Private Sub Isla_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Recorded before any dispatch so that held movement keys stay visible to MapScreen until
        ' KeyUp clears them.
        Me(e.KeyCode) = True

        ' ActiveEvent 0 means no scripted event is running; Self.Data is reset so the idle
        ' animation restarts from frame 0 after any key.
        If ActiveEvent = 0 Then
            Self.Data = 0
            If MyMode = Dispmode.MapScreen Then
                MapScreenControls(e.KeyCode, e.Shift)
            ElseIf MyMode = Dispmode.ItemDisplay Then
                ItemScreenControls(e.KeyCode)
            ElseIf MyMode = Dispmode.BattleScreen Then
                BattleControls(e.KeyCode)
            ElseIf MyMode = Dispmode.ShoppingMenu Then
                ShoppingControls(e.KeyCode)
            ElseIf MyMode = Dispmode.FilenamePrompt Then
                ' Delete clears the whole name; only Delete is handled here, and typed characters
                ' arrive through KeyPress instead.
                If e.KeyCode = Keys.Delete Then
                    Filename = String.Empty
                    Boombox.PlayQuickWave(Application.StartupPath & "\bootstep.wav")
                    ' Resetting PromptScreen drops any pending overwrite confirmation or not-found
                    ' state, so the next Enter is checked afresh.
                    PromptScreen = 0
                End If
            ElseIf MyMode = Dispmode.SplashScreen Then
                ' Any key skips the splash and leaves the same state as splash frame 500: map
                ' mode, town music and ActiveEvent 1.
                Darkener.Color = Color.Black
                GFX.FillRectangle(Darkener, Me.ClientRectangle)
                MyMode = Dispmode.MapScreen
                Boombox.PlayMusic(MusicPath & "\Antemano.mid")
                ActiveEvent = 1
            End If
        Else 'The user is answering a prompt question.
            ' During an event only Y or N answers a yes/no prompt, and other keys are ignored;
            ' without a prompt only Enter does anything, advancing the caption.
            If IsPrompt Then
                If e.KeyCode = Keys.Y Then
                    PromptOK = True
                    IsPrompt = False
                    Caption = Nothing
                ElseIf e.KeyCode = Keys.N Then
                    PromptOK = False
                    IsPrompt = False
                    Caption = Nothing
                End If
            Else
                If e.KeyCode = Keys.Enter Then
                    ProgressCaption()
                End If
            End If
        End If
    End Sub

    Private Sub Isla_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Clearing the flag here is what stops MapScreen from chaining another step once the
        ' current one ends.
        Me(e.KeyCode) = False
    End Sub

    ''' <summary>
    ''' The first KeyPress in prompt mode only sets FirstKeySkipped and is not typed. Every exit
    ''' from the prompt clears it, so each new prompt skips one key again.
    ''' </summary>
    Dim FirstKeySkipped As Boolean
    'Text entry for filename keys
    Private Sub Isla_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress     'Handles only text typing for filenames
        ' Only the filename prompt consumes typed characters; in every other mode KeyPress does
        ' nothing.
        If MyMode = Dispmode.FilenamePrompt Then
            If FirstKeySkipped Then
                Dim CharCode As Integer = Convert.ToInt32(e.KeyChar)
                ' Only ASCII letters A-Z, a-z and digits 0-9 are accepted, and only while the name
                ' is under 16 characters, so a 16-character name silently ignores further letters.
                If CharCode >= 65 AndAlso CharCode <= 90 AndAlso Filename.Length < 16 Then           'Uppercase letters
                    Filename &= e.KeyChar
                    Boombox.PlayQuickWave(Application.StartupPath & "\Button 2.wav")
                    PromptScreen = 0
                ElseIf CharCode >= 97 AndAlso CharCode <= 122 AndAlso Filename.Length < 16 Then          'Lowercase letters
                    Filename &= e.KeyChar
                    Boombox.PlayQuickWave(Application.StartupPath & "\Button 2.wav")
                    PromptScreen = 0
                ElseIf CharCode >= 48 AndAlso CharCode <= 57 AndAlso Filename.Length < 16 Then               'numbers
                    Filename &= e.KeyChar
                    Boombox.PlayQuickWave(Application.StartupPath & "\Button 2.wav")
                    PromptScreen = 0
                ElseIf CharCode = 8 Then     'Backspace
                    If Filename.Length > 0 Then
                        Filename = Filename.Substring(0, Filename.Length - 1)
                        Boombox.PlayQuickWave(Application.StartupPath & "\bootstep.wav")
                    End If
                    PromptScreen = 0
                ElseIf CharCode = 27 Then    'Escape key
                    MyMode = Dispmode.MapScreen
                    PresentMap()
                    FirstKeySkipped = False
                ElseIf CharCode = 13 Then   'Enter key is hit
                    ' LoadPrompt picks between the load and save flows; in both, Enter on an empty
                    ' name simply returns to the map.
                    If LoadPrompt Then       'Is being asked what game to load.
                        If Filename.Length = 0 Then
                            MyMode = Dispmode.MapScreen
                            PresentMap()
                            FirstKeySkipped = False
                        ElseIf Not IO.File.Exists(Application.StartupPath & "\" & Filename & ".pii") Then
                            PromptScreen = 2
                            Boombox.PlayQuickWave(Application.StartupPath & "\walk.wav")
                        Else
                            PromptScreen = 0
                            ' The fade counter is reset before the mode switches to LoadingGame,
                            ' whose frames run NewGameFade and perform the actual load at frame
                            ' 48.
                            NewGameFade(True)
                            MyMode = Dispmode.LoadingGame
                            FirstKeySkipped = False
                        End If
                    Else                    'Is being asked of what file name to save the game.
                        If Filename.Length = 0 Then
                            MyMode = Dispmode.MapScreen
                            PresentMap()
                            FirstKeySkipped = False
                        ElseIf IO.File.Exists(Application.StartupPath & "\" & Filename & ".pii") Then
                            ' An existing save needs Enter twice: the first press only sets
                            ' PromptScreen 1, and the second overwrites. Typing any accepted key
                            ' in between resets PromptScreen to 0, so confirmation starts over.
                            If PromptScreen = 1 Then
                                SaveProgress(Filename)
                                Boombox.PlayQuickWave(Application.StartupPath & "\Power Up 2.wav")
                                MyMode = Dispmode.MapScreen
                                PresentMap()
                                FirstKeySkipped = False
                                PromptScreen = 0
                            Else
                                PromptScreen = 1
                            End If
                        Else
                            ' A new name is saved on the first Enter, with no confirmation.
                            SaveProgress(Filename)
                            Boombox.PlayQuickWave(Application.StartupPath & "\Power Up 2.wav")
                            MyMode = Dispmode.MapScreen
                            PresentMap()
                            FirstKeySkipped = False
                        End If
                    End If
                End If
            Else
                FirstKeySkipped = True
            End If
        End If
    End Sub

    Private Sub Isla_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Stops all audio when the form closes.
        Boombox.Silence()
    End Sub

    '#### Screens ####
    Dim SplashFramesPassed As Integer
    ''' <summary>
    ''' Reset True only zeroes the counter and draws nothing; each later call draws at most one step
    ''' of the sequence.
    ''' </summary>
    Private Sub SplashScreen(ByVal Reset As Boolean)
        If Reset Then
            SplashFramesPassed = 0
        Else
            ' SplashFramesPassed counts the calls. Only the listed frames draw; the rest
            ' just count.
            Select Case SplashFramesPassed
                ' Black turns to cyan: frame 56 gives 0,224,224.
                Case 0, 4, 8, 12, 16, 20, 24, 28, 32, 36, 40, 44, 48, 52, 56
                    Darkener.Color = Color.FromArgb(0, SplashFramesPassed << 2, SplashFramesPassed << 2)
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                ' Frame 64 fills solid cyan and starts the intro music.
                Case 64
                    Darkener.Color = Color.FromArgb(0, 255, 255)
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    Boombox.PlayMusic(MusicPath & "\IP.mid")
                Case 96
                    ' The Guardian image is drawn at twice its size, centred on CenterPoint; the
                    ' logo is placed at the centre's X, just below the bottom edge of the enlarged
                    ' image.
                    GFX.DrawImage(Guardian, New Rectangle(CenterPoint.X - Guardian.Width, CenterPoint.Y - Guardian.Height, Guardian.Width << 1, Guardian.Height << 1), 0, 0, Guardian.Width, Guardian.Height, GraphicsUnit.Pixel)
                    GFX.DrawImage(Logo, CenterPoint.X, CenterPoint.Y + Guardian.Height)
                ' Frame 200 blanks the screen and stops the music before the text scene.
                Case 200
                    Darkener.Color = Color.Black
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    Boombox.StopMusic()
                Case 240
                    GFX.DrawString("August 19, 1989.", Me.Font, Brushes.White, 150, 100)
                Case 280
                    GFX.DrawString("Antemano, a town in the country of Beregen, in the Southern Hemisphere.", Me.Font, Brushes.White, New RectangleF(150, 115, 300, 180))
                Case 296, 300, 304, 308, 312, 316, 320, 324, 328, 332, 336, 340, 344, 348, 352
                    ' Alpha 1439 - 4 * frame falls from 255 at frame 296 to 31 at frame 352, revealing
                    ' the globe. A frame outside this range puts alpha outside 0..255, and
                    ' FromArgb throws.
                    Darkener.Color = Color.FromArgb(1439 - (SplashFramesPassed << 2), Color.Black)
                    ' The globe is drawn first, then the translucent black fill, then the text, so
                    ' the text stays fully white while the globe fades in beneath it.
                    GFX.DrawImageUnscaled(Globepic, 100, 50)
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    GFX.DrawString("August 19, 1989.", Me.Font, Brushes.White, 150, 100)
                    GFX.DrawString("Antemano, a town in the country of Beregen, in the Southern Hemisphere.", Me.Font, Brushes.White, New RectangleF(150, 115, 300, 180))
                Case 356
                    GFX.DrawImageUnscaled(Globepic, 100, 50)
                Case 380
                    ' A small red ring at 255,298 with four short orange lines around it forms a
                    ' crosshair marker centred near 259,302 on the globe.
                    GFX.DrawEllipse(Pens.Red, New Rectangle(255, 298, 8, 8))
                    GFX.DrawLine(Pens.Orange, 259, 295, 259, 300)
                    GFX.DrawLine(Pens.Orange, 259, 304, 259, 309)
                    GFX.DrawLine(Pens.Orange, 252, 302, 257, 302)
                    GFX.DrawLine(Pens.Orange, 261, 302, 266, 302)
                ' Alpha 4 * frame - 1680 rises from 0 at frame 420 to 224 at frame 476, fading the globe
                ' out.
                Case 420, 424, 428, 432, 436, 440, 444, 448, 452, 456, 460, 464, 468, 472, 476
                    Darkener.Color = Color.FromArgb((SplashFramesPassed << 2) - 1680, Color.Black)
                    GFX.DrawImageUnscaled(Globepic, 100, 50)
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    GFX.DrawEllipse(Pens.Red, New Rectangle(255, 298, 8, 8))
                    GFX.DrawLine(Pens.Orange, 259, 295, 259, 300)
                    GFX.DrawLine(Pens.Orange, 259, 304, 259, 309)
                    GFX.DrawLine(Pens.Orange, 252, 302, 257, 302)
                    GFX.DrawLine(Pens.Orange, 261, 302, 266, 302)
                Case 480
                    Darkener.Color = Color.Black
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                ' The last frame gives map mode, town music and ActiveEvent 1, the same state the
                ' KeyDown skip produces.
                Case 500
                    MyMode = Dispmode.MapScreen
                    Boombox.PlayMusic(MusicPath & "\Antemano.mid")
                    ActiveEvent = 1
            End Select
            ' The counter increases after the Select, so frame N is the (N+1)th call since reset.
            SplashFramesPassed += 1
        End If
    End Sub

    Private NewGameFramesPassed As Integer
    ''' <summary>
    ''' Reset True zeroes the counter; each later call advances the darken-load-lighten sequence by
    ''' one frame.
    ''' </summary>
    Private Sub NewGameFade(ByVal Reset As Boolean)
        If Reset Then
            NewGameFramesPassed = 0
        Else
            ' NewGameFramesPassed counts the calls. Loading, starting the thread and joining it must stay in
            ' this order at frames 48, 50 and 56.
            Select Case NewGameFramesPassed
                Case 0, 4, 8, 12, 16, 20, 24, 28
                    ' Alpha 16 + 8 * frame darkens from 16 at frame 0 to 240 at frame 28.
                    Darkener.Color = Color.FromArgb(16 + (NewGameFramesPassed << 3), Color.Black)
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    MapScreen(False)
                Case 32, 36, 40, 44
                    Darkener.Color = Color.Black
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                    ' Frames 32 to 44 keep the screen fully black and show which file is loading.
                    DrawStylizedBox("Loading " & Filename, DfltBrsh, 0, 0, FULLWIDTH, 60)
                Case 48
                    ' The save data is loaded at frame 48, before the map thread starts at 50, so
                    ' the thread works with the loaded state.
                    LoadProgress(Filename)
                Case 50
                    ' th is a form field, so the thread started here is the one joined at frame
                    ' 56; frames 51 to 55 only count while it runs.
                    th = New Threading.Thread(AddressOf DrawMapAndSwitch)
                    th.Name = "P2MapHandler"
                    th.Start()
                Case 56
                    GetMapMusic()
                    ' Music is chosen before the join, and Join blocks until DrawMapAndSwitch
                    ' finishes, so the map is complete before frame 64 presents it.
                    th.Join()
                Case 64, 68, 72, 76, 80, 84, 88, 92
                    PresentMap()
                    ' Alpha 752 - 8 * frame lightens from 240 at frame 64 to 16 at frame 92.
                    Darkener.Color = Color.FromArgb(752 - (NewGameFramesPassed << 3), Color.Black)
                    GFX.FillRectangle(Darkener, Me.ClientRectangle)
                Case 96
                    PresentMap()
                    MapScreen(False)
                    ' Frame 96 leaves the fade by switching back to map mode; later frames never
                    ' run because the mode has changed.
                    MyMode = Dispmode.MapScreen
            End Select
            NewGameFramesPassed += 1
        End If
    End Sub

    ''' <summary>
    ''' Selects which half of the walking frames the next step uses and is flipped after every
    ''' finished step.
    ''' </summary>
    Private OtherFoot As Boolean

    'mapscreen
    Private Sub MapScreen(ByVal charmove As Boolean)
        ' rec is the on-screen spot where the character is drawn, and r is first the area erased
        ' from the map, then the source rectangle in the sprite sheet.
        Dim rec, r As Rectangle
        ' Walk counts a step down from 4 to 1, one frame per call. Self's tile is already updated,
        ' so the offset Walk * 4 places the sprite back toward the old tile. Facing left with Walk
        ' 4, X is X*16+16, which is the previous tile; with Walk 1, it is X*16+4.
        If Walk > 0 Then
            Select Case Self.Heading
                Case Direction.Left_Direction
                    rec = New Rectangle((Self.XLocation << 4) + (Walk << 2), (Self.YLocation << 4) - 8, 16, 24)
                Case Direction.Up_Direction
                    rec = New Rectangle(Self.XLocation << 4, (Self.YLocation << 4) - 8 + (Walk << 2), 16, 24)
                Case Direction.Right_Direction
                    rec = New Rectangle((Self.XLocation << 4) - (Walk << 2), (Self.YLocation << 4) - 8, 16, 24)
                Case Direction.Down_Direction
                    rec = New Rectangle(Self.XLocation << 4, (Self.YLocation << 4) - 8 - (Walk << 2), 16, 24)
            End Select
            ' The 16x24 sprite box is grown by 8 pixels on each side and repainted from MapPic,
            ' which erases the sprite drawn on the previous frame.
            r = rec
            r.X -= 8
            r.Y -= 8
            r.Width += 16
            r.Height += 16
            GFX.DrawImage(MapPic, r, r, GraphicsUnit.Pixel)
            If OtherFoot Then
                ' Shift binds looser than minus, so the column is (4 - Walk) * 16. That gives
                ' frames 0-3 when OtherFoot is set and 4-7 otherwise. Walking rows start 96 below the
                ' idle rows.
                Dim dr As Rectangle = New Rectangle(4 - Walk << 4, 24 * Convert.ToInt32(Self.Heading) + 96, 16, 24)
                r = dr
            Else
                Dim dr As Rectangle = New Rectangle(8 - Walk << 4, 24 * Convert.ToInt32(Self.Heading) + 96, 16, 24)
                r = dr
            End If
            ' When Walk reaches 0 the step is done, and triggers, map exits and the next step are
            ' checked only then.
            Walk -= 1
            If Walk = 0 Then
                TransfertoAvailableEvent()
                ' OtherFoot flips after each completed step, so successive steps use alternate frame
                ' sets.
                OtherFoot = Not OtherFoot
                ' A map exit takes priority over everything else; after that, stepping onto a tile
                ' whose value is 47 starts the Restoring mode.
                If OnMapExiter() Then
                    MyMode = Dispmode.FadeToNextMap
                    FadeMap(True)
                ElseIf Map(Self) = 47 Then
                    MyMode = Dispmode.Restoring
                Else
                    If Occupants.Count > 1 Then Occupants.Sort()
                    ' The step continues while the heading key is still held, no event is active
                    ' and Move returns 1. Otherwise right, then back, then left are tried, and the
                    ' first held free direction wins.
                    If Me(Self.Heading) AndAlso ActiveEvent = 0 AndAlso Self.Move(Self.Heading, Map, Blocked) = 1 Then
                        ' Walk is set to 4 to start a fresh four-frame step, and the occupant
                        ' entry for Self is updated to its new tile.
                        Walk = 4
                        Occupants.UpdateByIndexReassign(Self)
                    Else
                        Dim ld, rd, bd As Direction
                        rd = TileLocation.RightFace(Self.Heading)
                        bd = TileLocation.AboutFace(Self.Heading)
                        ld = TileLocation.LeftFace(Self.Heading)
                        If Me(rd) AndAlso ActiveEvent = 0 AndAlso Self.Move(rd, Map, Blocked) = 1 Then
                            Walk = 4
                            Occupants.UpdateByIndexReassign(Self)
                        ElseIf Me(bd) AndAlso ActiveEvent = 0 AndAlso Self.Move(bd, Map, Blocked) = 1 Then
                            Walk = 4
                            Occupants.UpdateByIndexReassign(Self)
                        ElseIf Me(ld) AndAlso ActiveEvent = 0 AndAlso Self.Move(ld, Map, Blocked) = 1 Then
                            Walk = 4
                            Occupants.UpdateByIndexReassign(Self)
                        End If
                    End If
                End If
            End If
        ElseIf Run > 0 Then
            ' Running covers the same 16 pixels in two frames at 8 pixels each: Run 2 draws at the
            ' previous tile and Run 1 draws halfway.
            Select Case Self.Heading
                Case Direction.Left_Direction
                    rec = New Rectangle((Self.XLocation << 4) + (Run << 3), (Self.YLocation << 4) - 8, 16, 24)
                Case Direction.Up_Direction
                    rec = New Rectangle(Self.XLocation << 4, (Self.YLocation << 4) - 8 + (Run << 3), 16, 24)
                Case Direction.Right_Direction
                    rec = New Rectangle((Self.XLocation << 4) - (Run << 3), (Self.YLocation << 4) - 8, 16, 24)
                Case Direction.Down_Direction
                    rec = New Rectangle(Self.XLocation << 4, (Self.YLocation << 4) - 8 - (Run << 3), 16, 24)
            End Select
            r = rec
            r.X -= 8
            r.Y -= 8
            r.Width += 16
            r.Height += 16
            GFX.DrawImage(MapPic, r, r, GraphicsUnit.Pixel)
            If OtherFoot Then
                ' Run 2 then 1 gives columns 0 and 32 (frames 0 and 2), or 64 and 96 when OtherFoot is
                ' clear.
                Dim dr As Rectangle = New Rectangle(4 - (Run << 1) << 4, 24 * Convert.ToInt32(Self.Heading) + 96, 16, 24)
                r = dr
            Else
                Dim dr As Rectangle = New Rectangle(8 - (Run << 1) << 4, 24 * Convert.ToInt32(Self.Heading) + 96, 16, 24)
                r = dr
            End If
            ' At the end of a run step the same trigger and exit checks run, and the next step is
            ' chosen in the same turn order as walking, with Run reset to 2.
            Run -= 1
            If Run = 0 Then
                TransfertoAvailableEvent()
                OtherFoot = Not OtherFoot
                If OnMapExiter() Then
                    MyMode = Dispmode.FadeToNextMap
                    FadeMap(True)
                Else
                    If Occupants.Count > 1 Then Occupants.Sort()
                    If Me(Self.Heading) AndAlso ActiveEvent = 0 AndAlso Self.Move(Self.Heading, Map, Blocked) = 1 Then
                        Run = 2
                        Occupants.UpdateByIndexReassign(Self)
                    Else
                        Dim ld, rd, bd As Direction
                        rd = TileLocation.RightFace(Self.Heading)
                        bd = TileLocation.AboutFace(Self.Heading)
                        ld = TileLocation.LeftFace(Self.Heading)
                        If Me(rd) AndAlso ActiveEvent = 0 AndAlso Self.Move(rd, Map, Blocked) = 1 Then
                            Run = 2
                            Occupants.UpdateByIndexReassign(Self)
                        ElseIf Me(bd) AndAlso ActiveEvent = 0 AndAlso Self.Move(bd, Map, Blocked) = 1 Then
                            Run = 2
                            Occupants.UpdateByIndexReassign(Self)
                        ElseIf Me(ld) AndAlso ActiveEvent = 0 AndAlso Self.Move(ld, Map, Blocked) = 1 Then
                            Run = 2
                            Occupants.UpdateByIndexReassign(Self)
                        End If
                    End If
                End If
            End If
        Else
            ' When standing still, only the map area close to Self is repainted, and the sprite is
            ' taken from the idle rows, which have no +96 offset.
            r = Map.GetCloseRectangle(Self.Tilelocation)
            GFX.DrawImage(MapPic, r, r, GraphicsUnit.Pixel)
            Dim dr As Rectangle = New Rectangle(Self.XLocation << 4, (Self.YLocation << 4) - 8, 16, 24)
            rec = dr
            dr = New Rectangle(Self.Data << 4, 24 * Convert.ToInt32(Self.Heading), 16, 24)
            r = dr
            ' Self.Data cycles 0 to 7 and wraps through And 7; for example, 7 becomes 8 And 7,
            ' which is 0.
            If x Then Self.Data = Convert.ToInt16((Self.Data + 1) And 7)
            x = Not x
        End If

        ' Every branch ends here, so the character and dialogue are drawn on every MapScreen call
        ' whatever its state.
        DrawMapCharacters(rec, r, charmove)
        DrawDialogue()
    End Sub

    Private Sub TransfertoAvailableEvent()
        ' This is checked only when a step finishes, and the first match wins. Triggers gated by
        ' an EventFlags bit fire only while that bit is clear.
        If MapID = 48 AndAlso Self.XLocation = 3 AndAlso Not EventFlags.Get(1) Then
            ' Setting a nonzero ActiveEvent stops MapScreen from chaining further steps and turns
            ' KeyDown into prompt handling. Checks on only XLocation or YLocation fire anywhere
            ' along that column or row.
            ActiveEvent = 4
        ElseIf MapID = 26 AndAlso Self.XLocation = 12 AndAlso Progress = 0 Then
            ' Event 6 can come from three maps, each with its own Progress limit.
            ActiveEvent = 6
        ElseIf MapID = 22 AndAlso Self.XLocation = 12 AndAlso Progress <= 100 Then
            ActiveEvent = 6
        ElseIf MapID = 40 AndAlso Self.YLocation = 26 AndAlso Progress <= 100 Then
            ActiveEvent = 6
        ElseIf MapID = 57 AndAlso Self.XLocation = 4 AndAlso Self.YLocation < 4 AndAlso Progress = 1 Then
            ActiveEvent = 7
        ElseIf MapID = 96 AndAlso Self.At(7, 1) AndAlso Progress = 3 Then
            ActiveEvent = 11
        ElseIf MapID = 144 AndAlso Self.XLocation = 9 AndAlso Not EventFlags.Get(5) Then
            ActiveEvent = 13
        ElseIf MapID = 144 AndAlso (Self.XLocation = 6 OrElse Self.XLocation = 12) AndAlso Not EventFlags.Get(6) AndAlso EventFlags.Get(5) Then
            ActiveEvent = 14
        ElseIf MapID = 145 AndAlso Self.YLocation = 7 AndAlso Not EventFlags.Get(7) Then 'Should be 99 % of the way working when complete.
            ActiveEvent = 15
        ElseIf MapID = 145 AndAlso Self.At(9, 3) AndAlso Not EventFlags.Get(8) Then
            ActiveEvent = 16
        ElseIf MapID = 140 AndAlso Self.At(17, 9) AndAlso Not EventFlags.Get(9) Then
            ActiveEvent = 17
        ElseIf MapID = 133 AndAlso Self.At(25, 16) Then
            ' This trigger also zeroes both step counters along with setting the event.
            Walk = 0
            Run = 0
            ActiveEvent = 18
        End If
    End Sub

End Class
End Namespace
