' Draws the in-game menu screen and the two transitions around it on the form's GFX surface.
' GoToItemScreen and Restoration are step sequences driven by Static counters: each call advances
' one step, drawing only on even steps, and the last step resets the counter and changes MyMode,
' so the caller must keep calling until the mode changes. GoToItemScreen fades the map picture
' away over the menu layout and then switches to ItemDisplay. ShowItemScreen redraws the whole
' menu in one call from the cursor state in MnSelIndex, RightPanelActive, ItemWindowRightPanel,
' ItemToUse and Invoffset. Restoration lays fading light blue overlays, redraws the map, restores
' the party and returns to MapScreen.
Imports Island.StaticItems
Imports Island.OtherStatics
Imports System.Drawing.Imaging

Namespace Island
Partial Public Class Isla
    Inherits System.Windows.Forms.Form





    ''' <summary>
    ''' Runs as a 20-call sequence on the Static Times counter: call 0 builds the drawing objects,
    ''' even calls 2 to 18 draw one fade frame each, odd calls only advance the counter, and call 19
    ''' cleans up and switches mode.
    ''' </summary>
    Private Sub GoToItemScreen()
        ' Static locals keep their values between calls, so all calls share one fade sequence and
        ' its ImageAttributes and ColorMatrix.
        Static Times As Integer
        Static ReverseGrey As ColorMatrix
        Static ARS As ImageAttributes
        ' Play time since StartTime; only its Hours and Minutes fields are printed, each padded to
        ' two digits.
        Dim Elapsed As TimeSpan = Date.Now.Subtract(StartTime)
        Select Case Times
            Case 0
                ARS = New ImageAttributes
                ' An identity colour matrix except Matrix33, the alpha scale; that entry is set
                ' again on every drawing step before the matrix is used.
                ReverseGrey = New ColorMatrix(New Single()() _
                    {New Single() {1, 0, 0, 0, 0}, _
                     New Single() {0, 1, 0, 0, 0}, _
                     New Single() {0, 0, 1, 0, 0}, _
                     New Single() {0, 0, 0, 0.1F, 0}, _
                     New Single() {0, 0, 0, 0, 1}})
            Case 2, 4, 6, 8, 10, 12, 14, 16, 18
                ' The alpha scale drops by 0.1 per drawing step: Times 2 gives 0.9, Times 10 gives
                ' 0.5 and Times 18 gives 0.1. The map therefore covers less each step, and the
                ' menu drawn below it shows through more.
                ReverseGrey.Matrix33 = 1 - Times * 0.05F
                ' Same boxes and labels that ShowItemScreen draws, with no highlight, so the fade
                ' ends on a frame close to the menu that follows.
                DrawStylizedBox(0, 0, HALFWIDTH, FULLHEIGHT)
                DrawStylizedBox(HALFWIDTH, 0, FULLWIDTH, 362)
                DrawStylizedBox(HALFWIDTH, 362, FULLWIDTH, FULLHEIGHT)
                GFX.DrawString("Play Time: " & Elapsed.Hours.ToString("00") & ":" & Elapsed.Minutes.ToString("00"), Me.Font, DfltBrsh, 295, 372)
                GFX.DrawString("Location: " & CurrentSite, Me.Font, DfltBrsh, 295, 387)
                ' Figh(0) is read without a null check, so the first party slot must be filled
                ' whenever this runs, here and in ShowItemScreen.
                GFX.DrawString("UI: " & Figh(0).Auxiliary.ToString, Me.Font, DfltBrsh, 295, 402)

                GFX.DrawString("Inventory", Me.Font, DfltBrsh, 15, 10)
                GFX.DrawString("Skills", Me.Font, DfltBrsh, 15, 25)
                GFX.DrawString("Status", Me.Font, DfltBrsh, 15, 40)
                GFX.DrawString("Configure", Me.Font, DfltBrsh, 15, 55)
                GFX.DrawString("Objective", Me.Font, DfltBrsh, 15, 70)
                GFX.DrawString("Exit", Me.Font, DfltBrsh, 15, 85)
                ' The matrix is applied again on each step so the draw below uses this step's
                ' alpha.
                ARS.ClearColorMatrix()
                ARS.SetColorMatrix(ReverseGrey)
                ' The whole map picture is stretched over the client area on top of the menu just
                ' drawn, using the alpha-scaled attributes.
                GFX.DrawImage(MapPic, Me.ClientRectangle, 0, 0, Me.ClientSize.Width, Me.ClientSize.Height, GraphicsUnit.Pixel, ARS)
            ' Last step: Times is set to -1 so the increment below brings it back to 0. The next
            ' entry then starts a fresh sequence and recreates ARS, which is disposed here.
            Case 19
                Times = -1
                ARS.Dispose() : ARS = Nothing
                MyMode = Dispmode.ItemDisplay
        End Select
        ' Runs on every call, including the idle odd steps and the reset step.
        Times += 1
    End Sub

    ''' <summary>
    ''' Runs as a 17-call sequence on its own Static Times counter: even calls 2 to 14 draw a
    ''' translucent overlay, call 16 finishes, and all other calls only advance the counter.
    ''' </summary>
    Private Sub Restoration()
        Static Times As Integer
        Select Case Times
            Case 2, 4, 6, 8, 10, 12, 14
                ' Alpha is 255 minus Times*16 (the shift by 4): Times 2 gives 223, Times 8 gives
                ' 127 and Times 14 gives 31, so each overlay is fainter than the last. FromArgb
                ' keeps LightBlue's RGB and applies this alpha.
                Darkener.Color = Color.FromArgb(255 - (Times << 4), Color.LightBlue)
                ' Fills the whole client area over whatever GFX already holds, so the overlays
                ' build on each other.
                GFX.FillRectangle(Darkener, Me.ClientRectangle)
            ' Final step: redraws the map, returns to MapScreen and resets the counter to 0
            ' through -1 plus the increment. It then calls Restore on each of the four party slots
            ' that is filled.
            Case 16
                PresentMap()
                MyMode = Dispmode.MapScreen
                Times = -1
                ' Empty party slots hold Nothing and are skipped.
                If Not Figh(0) Is Nothing Then Figh(0).Restore()
                If Not Figh(1) Is Nothing Then Figh(1).Restore()
                If Not Figh(2) Is Nothing Then Figh(2).Restore()
                If Not Figh(3) Is Nothing Then Figh(3).Restore()
        End Select
        Times += 1
    End Sub

    ''' <summary>
    ''' Redraws the full menu in one call from the current cursor state: the frame and status lines
    ''' first, then the right panel if it has focus, then the left menu list on top.
    ''' </summary>
    Private Sub ShowItemScreen()
        Dim Elapsed As TimeSpan = Date.Now.Subtract(StartTime)
        Dim Z As Integer
        ' Three boxes are drawn. The left half at full height holds the menu, and the right half
        ' is split at y 362 into a content panel and a status panel.
        DrawStylizedBox(0, 0, HALFWIDTH, FULLHEIGHT)
        DrawStylizedBox(HALFWIDTH, 0, FULLWIDTH, 362)
        DrawStylizedBox(HALFWIDTH, 362, FULLWIDTH, FULLHEIGHT)
        GFX.DrawString("Play Time: " & Elapsed.Hours.ToString("00") & ":" & Elapsed.Minutes.ToString("00"), Me.Font, DfltBrsh, 295, 372)
        GFX.DrawString("Location: " & CurrentSite, Me.Font, DfltBrsh, 295, 387)
        GFX.DrawString("UI: " & Figh(0).Auxiliary.ToString, Me.Font, DfltBrsh, 295, 402)
        ' RightPanelActive means the cursor is inside the chosen section. Otherwise only the left
        ' list is live, and the right side keeps its empty boxes, except for Objective below.
        If RightPanelActive Then
            Select Case ItemWindowRightPanel
                Case MnSelStates.Inventory
                    ' Eleven rows, 15 px apart from y 10, show a window of the inventory starting
                    ' at Invoffset. Row Z shows slot Z + Invoffset; for example, with Invoffset
                    ' 11, row 0 is slot 11. Mystuff must hold at least Invoffset + 11 entries.
                    For Z = 0 To 10
                        With Mystuff(Z + Invoffset)
                            ' A slot with zero or negative quantity is drawn as a single "-". A
                            ' filled slot shows its name from ItemNames and its quantity padded to
                            ' two digits.
                            If .Quantity > 0 Then
                                ' The inventory cursor is highlighted only while no item is
                                ' waiting for a target. Once ItemToUse is set, MnSelIndex points
                                ' at a party member instead.
                                If MnSelIndex = Z AndAlso ItemToUse = InvItemTypes.NoItem Then
                                    GFX.DrawString(ItemNames(.Item), Me.Font, SelBrsh, 295, 10 + 15 * Z)
                                    GFX.DrawString(.Quantity.ToString("00"), Me.Font, SelBrsh, 395, 10 + 15 * Z)
                                Else
                                    GFX.DrawString(ItemNames(.Item), Me.Font, DfltBrsh, 295, 10 + 15 * Z)
                                    GFX.DrawString(.Quantity.ToString("00"), Me.Font, DfltBrsh, 395, 10 + 15 * Z)
                                End If
                            Else
                                If MnSelIndex = Z AndAlso ItemToUse = InvItemTypes.NoItem Then
                                    GFX.DrawString("-", Me.Font, SelBrsh, 295, 10 + 15 * Z)
                                Else
                                    GFX.DrawString("-", Me.Font, DfltBrsh, 295, 10 + 15 * Z)
                                End If
                            End If
                        End With
                    Next
                    ' An item has been picked and needs a target. A box covers the left panel
                    ' below y 120 and lists the four party slots at 80 px steps, with the slot at
                    ' MnSelIndex in the selection brush.
                    If ItemToUse <> InvItemTypes.NoItem Then
                        DrawStylizedBox(0, 120, HALFWIDTH, FULLHEIGHT)
                        For Z = 0 To 3
                            If Not Figh(Z) Is Nothing Then
                                With Figh(Z)
                                    If MnSelIndex = Z Then
                                        ' The label always uses the important brush; only the
                                        ' other lines follow the selection.
                                        GFX.DrawString(.IdentificativeLabel, Me.Font, ImptBrsh, 15, 130 + 80 * Z)
                                        GFX.DrawString("Level " & .Level.ToString, Me.Font, SelBrsh, 100, 130 + 80 * Z)
                                        GFX.DrawString("HP " & .HP & "/" & .MaxHP, Me.Font, SelBrsh, 15, 145 + 80 * Z)
                                        GFX.DrawString("Attack: " & .Attack.X.ToString & " (B=" & .Attack.V.ToString & ", D=" & .Attack.A.ToString & ")", Me.Font, SelBrsh, 15, 160 + 80 * Z)
                                        GFX.DrawString("Defense: " & .Defense.X.ToString & " (B=" & .Defense.V.ToString & ", D=" & .Defense.A.ToString & ")", Me.Font, SelBrsh, 15, 175 + 80 * Z)
                                        GFX.DrawString("Exp. Pts. " & .MyExperience.ToString, Me.Font, SelBrsh, 120, 145 + 80 * Z)
                                    Else
                                        GFX.DrawString(.IdentificativeLabel, Me.Font, ImptBrsh, 15, 130 + 80 * Z)
                                        GFX.DrawString("Level " & .Level.ToString, Me.Font, DfltBrsh, 100, 130 + 80 * Z)
                                        GFX.DrawString("HP " & .HP & "/" & .MaxHP, Me.Font, DfltBrsh, 15, 145 + 80 * Z)
                                        GFX.DrawString("Attack: " & .Attack.X.ToString & " (B=" & .Attack.V.ToString & ", D=" & .Attack.A.ToString & ")", Me.Font, DfltBrsh, 15, 160 + 80 * Z)
                                        GFX.DrawString("Defense: " & .Defense.X.ToString & " (B=" & .Defense.V.ToString & ", D=" & .Defense.A.ToString & ")", Me.Font, DfltBrsh, 15, 175 + 80 * Z)
                                        GFX.DrawString("Exp. Pts. " & .MyExperience.ToString, Me.Font, DfltBrsh, 120, 145 + 80 * Z)
                                    End If
                                End With
                            Else
                                ' An empty party slot is shown as "o", highlighted if the cursor
                                ' is on it, so a target can still be pointed at.
                                If MnSelIndex = Z Then
                                    GFX.DrawString("o", Me.Font, SelBrsh, 15, 130 + 80 * Z)
                                Else
                                    GFX.DrawString("o", Me.Font, DfltBrsh, 15, 130 + 80 * Z)
                                End If
                            End If
                        Next
                    Else
                        ' With no item pending, the left panel shows the description of the item
                        ' under the cursor, at slot MnSelIndex + Invoffset. MnSelIndex must
                        ' therefore stay within the 11 visible rows.
                        DrawStylizedBox(GetItemDescription(Me.Mystuff(Me.MnSelIndex + Me.Invoffset).Item), DfltBrsh, 0, Isla.HALFWIDTH, Isla.HALFWIDTH, Isla.FULLHEIGHT)
                    End If
                Case MnSelStates.Skills
                    ' Each party slot takes 60 px and six skill entries, laid out as two columns
                    ' (x 295 and 445) by three rows. A skill value of 0 or less prints "---".
                    For Z = 0 To 3
                        If Not Figh(Z) Is Nothing Then
                            With Figh(Z)
                                If .SkillList(0) > 0 Then GFX.DrawString(.SkillList(0).ToString, Me.Font, DfltBrsh, 295, 10 + 60 * Z) Else GFX.DrawString("---", Me.Font, DfltBrsh, 295, 10 + 60 * Z)
                                If .SkillList(1) > 0 Then GFX.DrawString(.SkillList(1).ToString, Me.Font, DfltBrsh, 445, 10 + 60 * Z) Else GFX.DrawString("---", Me.Font, DfltBrsh, 445, 10 + 60 * Z)
                                If .SkillList(2) > 0 Then GFX.DrawString(.SkillList(2).ToString, Me.Font, DfltBrsh, 295, 25 + 60 * Z) Else GFX.DrawString("---", Me.Font, DfltBrsh, 295, 25 + 60 * Z)
                                If .SkillList(3) > 0 Then GFX.DrawString(.SkillList(3).ToString, Me.Font, DfltBrsh, 445, 25 + 60 * Z) Else GFX.DrawString("---", Me.Font, DfltBrsh, 445, 25 + 60 * Z)
                                If .SkillList(4) > 0 Then GFX.DrawString(.SkillList(4).ToString, Me.Font, DfltBrsh, 295, 40 + 60 * Z) Else GFX.DrawString("---", Me.Font, DfltBrsh, 295, 40 + 60 * Z)
                                If .SkillList(5) > 0 Then GFX.DrawString(.SkillList(5).ToString, Me.Font, DfltBrsh, 445, 40 + 60 * Z) Else GFX.DrawString("---", Me.Font, DfltBrsh, 445, 40 + 60 * Z)
                            End With
                        Else
                            GFX.DrawString("o", Me.Font, DfltBrsh, 295, 10 + 60 * Z)
                        End If
                    Next
                Case MnSelStates.Status
                    ' Each party slot takes 80 px. Label, level and HP share the first line,
                    ' experience and points to the next level the second, attack and defense with
                    ' their B and D parts the fourth, and equipment the fifth and sixth.
                    For Z = 0 To 3
                        If Not Figh(Z) Is Nothing Then
                            With Figh(Z)
                                GFX.DrawString(.IdentificativeLabel, Me.Font, ImptBrsh, 290, 10 + 80 * Z)
                                GFX.DrawString("Level " & .Level.ToString, Me.Font, DfltBrsh, 375, 10 + 80 * Z)
                                GFX.DrawString("HP " & .HP & "/" & .MaxHP, Me.Font, DfltBrsh, 420, 10 + 80 * Z)
                                GFX.DrawString("Attack: " & .Attack.X.ToString & " (B=" & .Attack.V.ToString & ", D=" & .Attack.A.ToString & ") Defense: " & .Defense.X.ToString & " (B=" & .Defense.V.ToString & ", D=" & .Defense.A.ToString & ")", Me.Font, DfltBrsh, 290, 40 + 80 * Z)
                                GFX.DrawString("Exp. Pts. " & .MyExperience.ToString & "    Next Level " & .ToNextLevel.ToString, Me.Font, DfltBrsh, 290, 25 + 80 * Z)
                                ' Equipment is printed from the enum member name with underscores
                                ' turned into spaces; NoItem slots print nothing.
                                If .Weapon <> InvItemTypes.NoItem Then GFX.DrawString("Weapon: " & .Weapon.ToString.Replace("_"c, " "c), Me.Font, DfltBrsh, 290, 55 + 80 * Z)
                                If .Armor <> InvItemTypes.NoItem Then GFX.DrawString("Armor: " & .Armor.ToString.Replace("_"c, " "c), Me.Font, DfltBrsh, 410, 55 + 80 * Z)
                                If .Strap <> InvItemTypes.NoItem Then GFX.DrawString("Strap: " & .Strap.ToString.Replace("_"c, " "c), Me.Font, DfltBrsh, 290, 70 + 80 * Z)
                            End With
                        Else
                            GFX.DrawString("o", Me.Font, DfltBrsh, 295, 10 + 80 * Z)
                        End If
                    Next
                ' Shows key help for colour editing, then eight colour entries. The entry at
                ' MnSelIndex 0 to 7 is drawn in the selection brush, and any other index
                ' highlights none.
                Case MnSelStates.Configure
                    GFX.DrawString("R: Red increase in color.", Me.Font, DfltBrsh, 295, 10)
                    GFX.DrawString("T: Red decrease in color.", Me.Font, DfltBrsh, 295, 25)
                    GFX.DrawString("G: Green increase in color.", Me.Font, DfltBrsh, 295, 40)
                    GFX.DrawString("H: Green decrease in color.", Me.Font, DfltBrsh, 295, 55)
                    GFX.DrawString("B: Blue increase in color.", Me.Font, DfltBrsh, 295, 70)
                    GFX.DrawString("N: Blue decrease in color.", Me.Font, DfltBrsh, 295, 85)
                    If MnSelIndex = 0 Then
                        GFX.DrawString("Border: Upper Color", Me.Font, SelBrsh, 295, 110)
                        GFX.DrawString("Border: Lower Color", Me.Font, DfltBrsh, 295, 135)
                        GFX.DrawString("Window: Upper Color", Me.Font, DfltBrsh, 295, 160)
                        GFX.DrawString("Window: Lower Color", Me.Font, DfltBrsh, 295, 185)
                        GFX.DrawString("Selected Item Color", Me.Font, DfltBrsh, 295, 210)
                        GFX.DrawString("Not Available Item Color", Me.Font, DfltBrsh, 295, 225)
                        GFX.DrawString("Not Available Selected Item Color", Me.Font, DfltBrsh, 295, 240)
                        GFX.DrawString("Important Text Color", Me.Font, DfltBrsh, 295, 255)
                    ElseIf MnSelIndex = 1 Then
                        GFX.DrawString("Border: Upper Color", Me.Font, DfltBrsh, 295, 110)
                        GFX.DrawString("Border: Lower Color", Me.Font, SelBrsh, 295, 135)
                        GFX.DrawString("Window: Upper Color", Me.Font, DfltBrsh, 295, 160)
                        GFX.DrawString("Window: Lower Color", Me.Font, DfltBrsh, 295, 185)
                        GFX.DrawString("Selected Item Color", Me.Font, DfltBrsh, 295, 210)
                        GFX.DrawString("Not Available Item Color", Me.Font, DfltBrsh, 295, 225)
                        GFX.DrawString("Not Available Selected Item Color", Me.Font, DfltBrsh, 295, 240)
                        GFX.DrawString("Important Text Color", Me.Font, DfltBrsh, 295, 255)
                    ElseIf MnSelIndex = 2 Then
                        GFX.DrawString("Border: Upper Color", Me.Font, DfltBrsh, 295, 110)
                        GFX.DrawString("Border: Lower Color", Me.Font, DfltBrsh, 295, 135)
                        GFX.DrawString("Window: Upper Color", Me.Font, SelBrsh, 295, 160)
                        GFX.DrawString("Window: Lower Color", Me.Font, DfltBrsh, 295, 185)
                        GFX.DrawString("Selected Item Color", Me.Font, DfltBrsh, 295, 210)
                        GFX.DrawString("Not Available Item Color", Me.Font, DfltBrsh, 295, 225)
                        GFX.DrawString("Not Available Selected Item Color", Me.Font, DfltBrsh, 295, 240)
                        GFX.DrawString("Important Text Color", Me.Font, DfltBrsh, 295, 255)
                    ElseIf MnSelIndex = 3 Then
                        GFX.DrawString("Border: Upper Color", Me.Font, DfltBrsh, 295, 110)
                        GFX.DrawString("Border: Lower Color", Me.Font, DfltBrsh, 295, 135)
                        GFX.DrawString("Window: Upper Color", Me.Font, DfltBrsh, 295, 160)
                        GFX.DrawString("Window: Lower Color", Me.Font, SelBrsh, 295, 185)
                        GFX.DrawString("Selected Item Color", Me.Font, DfltBrsh, 295, 210)
                        GFX.DrawString("Not Available Item Color", Me.Font, DfltBrsh, 295, 225)
                        GFX.DrawString("Not Available Selected Item Color", Me.Font, DfltBrsh, 295, 240)
                        GFX.DrawString("Important Text Color", Me.Font, DfltBrsh, 295, 255)
                    ElseIf MnSelIndex = 4 Then
                        GFX.DrawString("Border: Upper Color", Me.Font, DfltBrsh, 295, 110)
                        GFX.DrawString("Border: Lower Color", Me.Font, DfltBrsh, 295, 135)
                        GFX.DrawString("Window: Upper Color", Me.Font, DfltBrsh, 295, 160)
                        GFX.DrawString("Window: Lower Color", Me.Font, DfltBrsh, 295, 185)
                        GFX.DrawString("Selected Item Color", Me.Font, SelBrsh, 295, 210)
                        GFX.DrawString("Not Available Item Color", Me.Font, DfltBrsh, 295, 225)
                        GFX.DrawString("Not Available Selected Item Color", Me.Font, DfltBrsh, 295, 240)
                        GFX.DrawString("Important Text Color", Me.Font, DfltBrsh, 295, 255)
                    ElseIf MnSelIndex = 5 Then
                        GFX.DrawString("Border: Upper Color", Me.Font, DfltBrsh, 295, 110)
                        GFX.DrawString("Border: Lower Color", Me.Font, DfltBrsh, 295, 135)
                        GFX.DrawString("Window: Upper Color", Me.Font, DfltBrsh, 295, 160)
                        GFX.DrawString("Window: Lower Color", Me.Font, DfltBrsh, 295, 185)
                        GFX.DrawString("Selected Item Color", Me.Font, DfltBrsh, 295, 210)
                        GFX.DrawString("Not Available Item Color", Me.Font, SelBrsh, 295, 225)
                        GFX.DrawString("Not Available Selected Item Color", Me.Font, DfltBrsh, 295, 240)
                        GFX.DrawString("Important Text Color", Me.Font, DfltBrsh, 295, 255)
                    ElseIf MnSelIndex = 6 Then
                        GFX.DrawString("Border: Upper Color", Me.Font, DfltBrsh, 295, 110)
                        GFX.DrawString("Border: Lower Color", Me.Font, DfltBrsh, 295, 135)
                        GFX.DrawString("Window: Upper Color", Me.Font, DfltBrsh, 295, 160)
                        GFX.DrawString("Window: Lower Color", Me.Font, DfltBrsh, 295, 185)
                        GFX.DrawString("Selected Item Color", Me.Font, DfltBrsh, 295, 210)
                        GFX.DrawString("Not Available Item Color", Me.Font, DfltBrsh, 295, 225)
                        GFX.DrawString("Not Available Selected Item Color", Me.Font, SelBrsh, 295, 240)
                        GFX.DrawString("Important Text Color", Me.Font, DfltBrsh, 295, 255)
                    ElseIf MnSelIndex = 7 Then
                        GFX.DrawString("Border: Upper Color", Me.Font, DfltBrsh, 295, 110)
                        GFX.DrawString("Border: Lower Color", Me.Font, DfltBrsh, 295, 135)
                        GFX.DrawString("Window: Upper Color", Me.Font, DfltBrsh, 295, 160)
                        GFX.DrawString("Window: Lower Color", Me.Font, DfltBrsh, 295, 185)
                        GFX.DrawString("Selected Item Color", Me.Font, DfltBrsh, 295, 210)
                        GFX.DrawString("Not Available Item Color", Me.Font, DfltBrsh, 295, 225)
                        GFX.DrawString("Not Available Selected Item Color", Me.Font, DfltBrsh, 295, 240)
                        GFX.DrawString("Important Text Color", Me.Font, SelBrsh, 295, 255)
                    End If
                    ' Sample text is drawn with the not-available, N/A-selected and important
                    ' brushes, so their current colours show on this page.
                    GFX.DrawString("Not Available", Me.Font, NABrsh, 295, 280)
                    GFX.DrawString("N/A Selected", Me.Font, NASelBrsh, 295, 295)
                    GFX.DrawString("Important", Me.Font, ImptBrsh, 295, 310)
            End Select
        End If
        ' In the left list, an entry is highlighted only when MnSelIndex equals its MnSelStates
        ' value and the left panel has focus, so the same index serves as the section cursor.
        If MnSelIndex = MnSelStates.Inventory AndAlso Not RightPanelActive Then GFX.DrawString("Inventory", Me.Font, SelBrsh, 15, 10) Else GFX.DrawString("Inventory", Me.Font, DfltBrsh, 15, 10)
        If MnSelIndex = MnSelStates.Skills AndAlso Not RightPanelActive Then GFX.DrawString("Skills", Me.Font, SelBrsh, 15, 25) Else GFX.DrawString("Skills", Me.Font, DfltBrsh, 15, 25)
        If MnSelIndex = MnSelStates.Status AndAlso Not RightPanelActive Then GFX.DrawString("Status", Me.Font, SelBrsh, 15, 40) Else GFX.DrawString("Status", Me.Font, DfltBrsh, 15, 40)
        If MnSelIndex = MnSelStates.Configure AndAlso Not RightPanelActive Then GFX.DrawString("Configure", Me.Font, SelBrsh, 15, 55) Else GFX.DrawString("Configure", Me.Font, DfltBrsh, 15, 55)
        ' Objective has no right-panel page. Its text appears as soon as the cursor rests on it,
        ' wrapped inside the rectangle from (295, 10) to (560, 200).
        If MnSelIndex = MnSelStates.Objective AndAlso Not RightPanelActive Then
            GFX.DrawString("Objective", Me.Font, SelBrsh, 15, 70)
            GFX.DrawString(GetObjectiveDescription(), Me.Font, DfltBrsh, RectangleF.FromLTRB(295, 10, 560, 200))
        Else
            GFX.DrawString("Objective", Me.Font, DfltBrsh, 15, 70)
        End If

        If MnSelIndex = MnSelStates.Exit AndAlso Not RightPanelActive Then GFX.DrawString("Exit", Me.Font, SelBrsh, 15, 85) Else GFX.DrawString("Exit", Me.Font, DfltBrsh, 15, 85)
    End Sub


End Class
End Namespace
