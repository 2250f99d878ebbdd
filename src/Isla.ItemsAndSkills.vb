' Looks up gameplay data from the form's shared state: map music and site names keyed by MapID,
' item use and equipping, item descriptions and prices, skill item costs, and the objective text
' for Progress. UseItem is the entry point for inventory items. Consumables act on the fighter and
' remove one unit from Mystuff, while the weapon, armour and strap enum ranges go to the matching
' Equip method, which does its own inventory bookkeeping. Skill costs are spread over three
' functions that list the same eight skills: a text label, a check, and a consuming call, so a new
' skill has to be added to all three. GetMapMusic reads and writes Mapmusic and CurrentSite, so a
' track restarts only when the new map's range maps to a different file.
Imports VB = Microsoft.VisualBasic
Namespace Island
Partial Public Class Isla
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' MapID is sorted into inclusive ranges, and each range picks a MIDI file under MusicPath and
    ''' a site label. Mapmusic holds the path that was last started. Moving between maps that share
    ''' a track, for example from MapID 45 to 62 where both use the same file, skips the stop and
    ''' play and changes only CurrentSite. A MapID in no range, such as 99 or anything above 145,
    ''' leaves both the music and CurrentSite as they were.
    ''' </summary>
    Private Sub GetMapMusic()
        Select Case MapID
            Case 0 To 42 'Antemano
                If Mapmusic <> MusicPath & "\Antemano.mid" Then
                    ' The old track is stopped before the new one starts, and Mapmusic is updated
                    ' afterwards so the next call compares against the new path.
                    Boombox.StopMusic()
                    Boombox.PlayMusic(MusicPath & "\Antemano.mid")
                    Mapmusic = MusicPath & "\Antemano.mid"
                End If
                ' CurrentSite is written on every call that matches a range, even when the music
                ' does not change.
                CurrentSite = "Antemano, Beregen"
            Case 43 To 48 'Connection to Taylor Cave
                If Mapmusic <> MusicPath & "\Sumrain.mid" Then
                    Boombox.StopMusic()
                    Boombox.PlayMusic(MusicPath & "\Sumrain.mid")
                    Mapmusic = MusicPath & "\Sumrain.mid"
                End If
                CurrentSite = "Route 76: Antemano <-> Taylor Cave, Beregen"
            Case 49 To 60 'Taylor Cave
                If Mapmusic <> MusicPath & "\Kava.mid" Then
                    Boombox.StopMusic()
                    ' This branch sets Mapmusic first and then passes it to PlayMusic; the path
                    ' played and the path stored are the same as in the other branches.
                    Mapmusic = MusicPath & "\Kava.mid"
                    Boombox.PlayMusic(Mapmusic)
                End If
                CurrentSite = "Cave of Route 76"
            Case 61 To 62 'Hub
                If Mapmusic <> MusicPath & "\Sumrain.mid" Then
                    Boombox.StopMusic()
                    Boombox.PlayMusic(MusicPath & "\Sumrain.mid")
                    Mapmusic = MusicPath & "\Sumrain.mid"
                End If
                CurrentSite = "Central Junction, Beregen"
            Case 63 To 67 'Connection to GSL HQ
                If Mapmusic <> MusicPath & "\Sumrain.mid" Then
                    Boombox.StopMusic()
                    Boombox.PlayMusic(MusicPath & "\Sumrain.mid")
                    Mapmusic = MusicPath & "\Sumrain.mid"
                End If
                CurrentSite = "Restricted Route, Beregen"
            Case 68 To 73 'GSL Inner Grounds BEREGEN
                If Mapmusic <> MusicPath & "\Confintro.mid" Then
                    Boombox.StopMusic()
                    Boombox.PlayMusic(MusicPath & "\Confintro.mid")
                    Mapmusic = MusicPath & "\Confintro.mid"
                End If
                CurrentSite = "Global Service League Grounds, Beregen"
            ' MapIDs 97 and 98 come right after the 90 to 96 range but belong to this block, so
            ' they get this track and label.
            Case 74 To 89, 97, 98 'GSL HQ Exterior and Labs
                If Mapmusic <> MusicPath & "\Confidential2.mid" Then
                    Boombox.StopMusic()
                    Boombox.PlayMusic(MusicPath & "\Confidential2.mid")
                    Mapmusic = MusicPath & "\Confidential2.mid"
                End If
                CurrentSite = "Global Service League Headquarters, Beregen"

            Case 90 To 96 'Abandoned Complex
                If Mapmusic <> MusicPath & "\Sand2.mid" Then
                    Boombox.StopMusic()
                    Boombox.PlayMusic(MusicPath & "\Sand2.mid")
                    Mapmusic = MusicPath & "\Sand2.mid"
                End If
                CurrentSite = "Abandoned Complex, Beregen"


            Case 100 To 105 'GSL Annex
                If Mapmusic <> MusicPath & "\Confintro.mid" Then
                    Boombox.StopMusic()
                    Boombox.PlayMusic(MusicPath & "\Confintro.mid")
                    Mapmusic = MusicPath & "\Confintro.mid"
                End If
                CurrentSite = "Global Service League Annex, Emris"
            Case 106 To 111
                If Mapmusic <> MusicPath & "\Emris.mid" Then
                    Boombox.StopMusic()
                    Boombox.PlayMusic(MusicPath & "\Emris.mid")
                    Mapmusic = MusicPath & "\Emris.mid"
                End If
                CurrentSite = "Route 24: Route 3 <-> GSL Annex, Emris"
            ' Two separate ranges share this label. The 115 to 129 maps that lie between them have
            ' their own track.
            Case 112 To 114, 130 To 133 'Alvar River
                If Mapmusic <> MusicPath & "\Emris.mid" Then
                    Boombox.StopMusic()
                    Boombox.PlayMusic(MusicPath & "\Emris.mid")
                    Mapmusic = MusicPath & "\Emris.mid"
                End If
                CurrentSite = "Route 3: Alvar River, Emris"
            Case 115 To 129
                If Mapmusic <> MusicPath & "\Tight.mid" Then
                    Boombox.StopMusic()
                    Boombox.PlayMusic(MusicPath & "\Tight.mid")
                    Mapmusic = MusicPath & "\Tight.mid"
                End If
                CurrentSite = "Alvar, Emris"
            Case 134 To 145 'Gaselier Dam
                If Mapmusic <> MusicPath & "\GasDam.mid" Then
                    Boombox.StopMusic()
                    Boombox.PlayMusic(MusicPath & "\GasDam.mid")
                    Mapmusic = MusicPath & "\GasDam.mid"
                End If
                CurrentSite = "Gaselier Dam, Emris"
        End Select
    End Sub

    ''' <summary>
    ''' Rations add their recovery constant to the fighter's HP. Antidote and wake items call a
    ''' method on the fighter. Each of these removes one unit from Mystuff only after its effect has
    ''' been applied.
    ''' </summary>
    Private Sub UseItem(ByVal Ite As InvItemTypes, ByVal F As Fighter)
        Select Case Ite
            Case InvItemTypes.B_Ration
                F.HP += BRATIONRECOVER
                Mystuff.Remove(New InvItemSlot(Ite, 1))
            Case InvItemTypes.H_Ration
                F.HP += HRATIONRECOVER
                Mystuff.Remove(New InvItemSlot(Ite, 1))
            Case InvItemTypes.M_Ration
                F.HP += MRATIONRECOVER
                Mystuff.Remove(New InvItemSlot(Ite, 1))
            Case InvItemTypes.P_Ration
                F.HP += PRATIONRECOVER
                Mystuff.Remove(New InvItemSlot(Ite, 1))
            Case InvItemTypes.Poison_Antidote
                F.SetAntidote()
                Mystuff.Remove(New InvItemSlot(Ite, 1))
            Case InvItemTypes.Wake_Ball
                F.WakeUp()
                Mystuff.Remove(New InvItemSlot(Ite, 1))
            ' These cases match on the enum's underlying value: 32 to 63 count as weapons, 64 to
            ' 95 as armour and 96 to 127 as straps. Nothing is removed here because each Equip
            ' method handles the inventory itself. A value that matches none of the cases does
            ' nothing.
            Case 32 To 63
                EquipWeapon(Ite, F)
            Case 64 To 95
                EquipArmor(Ite, F)
            Case 96 To 127
                EquipStrap(Ite, F)
        End Select
    End Sub
    ''' <summary>
    ''' Each weapon case checks the fighter's IDNumber, sets Weapon and a Derivector for WeaponAtk,
    ''' then removes one unit. The Derivector numbers match the bracketed figures in
    ''' GetItemDescription. For example, fighter 1 holding Iron_Salgador uses Quartz_Salgador: Iron
    ''' goes into Mystuff, Quartz is set with (11, 3, 1) and removed, and because Weapon now equals
    ''' Ite the last line does nothing. Re-equipping the item already held adds one unit and removes
    ''' one, so the count stays the same.
    ''' </summary>
    Public Sub EquipWeapon(ByVal Ite As InvItemTypes, ByVal F As Fighter)
        ' The current weapon goes back into the inventory before the fighter's ID is checked. The
        ' new item is removed only when that ID matches; otherwise the old weapon is taken back.
        Mystuff.Add(New InvItemSlot(F.Weapon, 1))
        Select Case Ite
            Case InvItemTypes.Iron_Salgador
                If F.IDNumber = 1 Then
                    F.Weapon = InvItemTypes.Iron_Salgador
                    F.WeaponAtk = New Derivector(6, 4, 1)
                    Mystuff.Remove(New InvItemSlot(Ite, 1))
                End If
            Case InvItemTypes.Quartz_Salgador
                If F.IDNumber = 1 Then
                    F.Weapon = InvItemTypes.Quartz_Salgador
                    F.WeaponAtk = New Derivector(11, 3, 1)
                    Mystuff.Remove(New InvItemSlot(Ite, 1))
                End If
            Case InvItemTypes.Tacet_15
                If F.IDNumber = 2 OrElse F.IDNumber = 3 OrElse F.IDNumber = 4 Then
                    F.Weapon = InvItemTypes.Tacet_15
                    ' This Derivector takes two arguments, and the description shows the missing
                    ' third figure as 0.
                    F.WeaponAtk = New Derivector(9, 4)
                    Mystuff.Remove(New InvItemSlot(Ite, 1))
                End If
            Case InvItemTypes.Silencer_15
                If F.IDNumber = 2 OrElse F.IDNumber = 3 OrElse F.IDNumber = 4 Then
                    F.Weapon = Ite
                    F.WeaponAtk = New Derivector(10, 4)
                    Mystuff.Remove(New InvItemSlot(Ite, 1))
                End If
            Case InvItemTypes.Utility_Hammer
                If F.IDNumber = 5 Then
                    F.Weapon = InvItemTypes.Utility_Hammer
                    F.WeaponAtk = New Derivector(4, 8, 3)
                    Mystuff.Remove(New InvItemSlot(Ite, 1))
                End If
        End Select
        ' Weapon must be assigned inside each matching case, because this comparison is the only
        ' sign that the swap happened.
        If F.Weapon <> Ite Then Mystuff.Remove(New InvItemSlot(F.Weapon, 1))
    End Sub

    ''' <summary>
    ''' Armour has no fighter ID check, so any fighter can wear either suit. The ArmorDef figures
    ''' match the description brackets, where 4000 and 5000 appear as 4K and 5K.
    ''' </summary>
    Public Sub EquipArmor(ByVal Ite As InvItemTypes, ByVal F As Fighter)
        ' The current armour returns to the inventory before the new suit is put on. For an item
        ' other than the two suits below, the old armour stays on and is taken back out.
        Mystuff.Add(New InvItemSlot(F.Armor, 1))
        Select Case Ite
            Case InvItemTypes.IPR_Suit
                F.Armor = InvItemTypes.IPR_Suit
                F.ArmorDef = New Derivector(4000, 5)
                Mystuff.Remove(New InvItemSlot(Ite, 1))
            Case InvItemTypes.Jinken_Suit
                F.Armor = Ite
                F.ArmorDef = New Derivector(5000, 8, 1)
                Mystuff.Remove(New InvItemSlot(Ite, 1))
        End Select
        ' This depends on Armor having been set to Ite in a matching case, in the same way as the
        ' weapon check.
        If F.Armor <> Ite Then Mystuff.Remove(New InvItemSlot(F.Armor, 1))
    End Sub
    ''' <summary>
    ''' ResetStrap runs before the new bonus is written, so the reset cannot undo the value set by
    ''' the case. Strap is assigned last in each case, after the bonus field and the removal, and
    ''' the final comparison relies on that assignment.
    ''' </summary>
    Public Sub EquipStrap(ByVal Ite As InvItemTypes, ByVal F As Fighter)
        ' An item other than the three straps below still clears the old strap's bonuses, but the
        ' old strap stays on and is taken back from the inventory.
        Mystuff.Add(New InvItemSlot(F.Strap, 1))
        F.ResetStrap()
        Select Case Ite
            Case InvItemTypes.Accuracy_Strap
                F.StrapHitRatio = &H2710
                Mystuff.Remove(New InvItemSlot(Ite, 1))
                F.Strap = Ite
            Case InvItemTypes.Water_Absorber
                ' Each strap writes a single slot: index 4 of StrapElemDef or index 0 of
                ' StrapStatDef. Every other slot keeps whatever ResetStrap left in it.
                F.StrapElemDef(4) = &H4D
                Mystuff.Remove(New InvItemSlot(Ite, 1))
                F.Strap = Ite
            Case InvItemTypes.Anti_Poison
                F.StrapStatDef(0) = &HE0
                Mystuff.Remove(New InvItemSlot(Ite, 1))
                F.Strap = Ite
        End Select
        If F.Strap <> Ite Then Mystuff.Remove(New InvItemSlot(F.Strap, 1))
    End Sub
    ''' <summary>
    ''' The ration lines are built from the same recovery constants that UseItem adds, so changing a
    ''' constant updates both. The bracketed figures on equipment repeat the Derivector arguments in
    ''' the Equip methods and have to be edited by hand to stay in line with them. Any item not
    ''' listed returns an empty string.
    ''' </summary>
    Function GetItemDescription(ByVal I As InvItemTypes) As String
        Select Case I
            Case InvItemTypes.Accuracy_Strap
                Return "Raises accuracy."
            Case InvItemTypes.Anti_Poison
                Return "A strap that reduces the chance of being poisoned."
            Case InvItemTypes.B_Ration
                Return "Restores " & BRATIONRECOVER.ToString & " HP."
            Case InvItemTypes.Bazooka_Shell
                Return "A steel, cubical bazooka shell used for bazooka launching."
            Case InvItemTypes.Earth_Stone
                Return "A rock that comes from the deep earth."
            Case InvItemTypes.Fire_Stone
                Return "A rock that emanates heat."
            Case InvItemTypes.Gaselier_Dam_Key
                Return "The key to the Gaselier Dam entrance."
            Case InvItemTypes.H_Ration
                Return "Restores " & HRATIONRECOVER.ToString & " HP."
            Case InvItemTypes.Ice_Stone
                Return "A rock that holds its surroundings at a low temperature."
            Case InvItemTypes.IPR_Suit
                Return "Impact and Pierce Resisting Suit raises physical defense. [4K,5,0]"
            Case InvItemTypes.Iron_Salgador
                Return "Iron ball attached to the end of a stretchy spring. [6,4,1]"
            Case InvItemTypes.Jinken_Suit
                Return "A leather Impact/Pierce resistance suit that raises physical defense. [5K,8,1]"
            Case InvItemTypes.M_Ration
                Return "Restores " & MRATIONRECOVER.ToString & " HP."
            Case InvItemTypes.Metal_Box
                Return "A metal box which may somehow raise stamina."
            Case InvItemTypes.P_Ration
                Return "Restores " & PRATIONRECOVER.ToString & " HP."
            Case InvItemTypes.Poison_Antidote
                Return "Use to cure poison.  Takes four turns to fully recover."
            Case InvItemTypes.Quartz_Salgador
                Return "A chunk of quartz attached to the end of a stretchy spring. [11,3,1]"
            Case InvItemTypes.Silencer_15
                Return "A modified handgun that fires plastic bullets and suppresses noise. [10,4,0]"
            Case InvItemTypes.Sledge_Hammer
                Return "A tall hammer with a pounding edge made from quartz."
            Case InvItemTypes.Steel_Salgador
                Return "A large steel ball attached to the end of a stretchy spring."
            Case InvItemTypes.Tacet_15
                Return "A handgun that fires plastic bullets. [9,4,0]"
            Case InvItemTypes.Topaz_Salgador
                Return "A large chunk of topaz attached to the end of a stretchy spring."
            Case InvItemTypes.Utility_Hammer
                Return "A small hammer with a pounding edge made from polished wood. [4,8,3]"
            Case InvItemTypes.Venom
                Return "A vial filled with a deadly poison."
            Case InvItemTypes.Volt_Stone
                Return "A rock that stores its own electrical energy."
            Case InvItemTypes.Wake_Ball
                Return "A ball that you throw against someone and it wakes them up without damaging them."
            Case InvItemTypes.Water_Absorber
                Return "A strap that helps protect against a water attack."
            Case InvItemTypes.Water_Stone
                Return "A rock that flows with moisture from the air."
            Case InvItemTypes.Wind_Stone
                Return "A rock that courses with wind from the stratosphere."
            Case Else
                Return String.Empty
        End Select
    End Function
    ''' <summary>
    ''' The eight skills listed here are the same eight that CheckSkillRequirements and
    ''' ConsumeSkillRequirements test, and each costs one unit of an item. Other skills get an empty
    ''' string, which matches the True those functions return for them.
    ''' </summary>
    Public Function GetSkillRequirements(ByVal S As Skills) As String
        Select Case S
            Case Skills.Bazooka
                GetSkillRequirements = "Bazooka Shell x1"
            Case Skills.Water
                GetSkillRequirements = "Water Stone x1"
            Case Skills.Earth
                GetSkillRequirements = "Earth Stone x1"
            Case Skills.Fire
                GetSkillRequirements = "Fire Stone x1"
            Case Skills.Ice
                GetSkillRequirements = "Ice Stone x1"
            Case Skills.Volt
                GetSkillRequirements = "Volt Stone x1"
            Case Skills.Wind
                GetSkillRequirements = "Wind Stone x1"
            Case Skills.Transmit
                GetSkillRequirements = "Venom x1"
            Case Else
                GetSkillRequirements = String.Empty
        End Select
    End Function
    ''' <summary>
    ''' Each case asks Mystuff.Has about one unit, passing False as the second argument, and a skill
    ''' with no listed item passes. Every branch ends in a Return, so the result always comes from
    ''' one of those Returns.
    ''' </summary>
    Public Function CheckSkillRequirements(ByVal S As Skills) As Boolean
        CheckSkillRequirements = False
        Select Case S
            Case Skills.Bazooka
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Bazooka_Shell, 1), False)
            Case Skills.Water
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Water_Stone, 1), False)
            Case Skills.Fire

                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Fire_Stone, 1), False)
            Case Skills.Ice
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Ice_Stone, 1), False)
            Case Skills.Volt
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Volt_Stone, 1), False)
            Case Skills.Wind
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Wind_Stone, 1), False)
            Case Skills.Earth
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Earth_Stone, 1), False)
            Case Skills.Transmit
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Venom, 1), False)
            Case Else
                Return True
        End Select
    End Function
    ''' <summary>
    ''' This uses the same skill-to-item table as CheckSkillRequirements and differs only in passing
    ''' True to Mystuff.Has. The two functions have to list the same skills, or a skill could pass
    ''' one test and fail the other.
    ''' </summary>
    Public Function ConsumeSkillRequirements(ByVal S As Skills) As Boolean

        Select Case S
            Case Skills.Bazooka
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Bazooka_Shell, 1), True)
            Case Skills.Water
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Water_Stone, 1), True)
            Case Skills.Fire

                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Fire_Stone, 1), True)
            Case Skills.Ice
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Ice_Stone, 1), True)
            Case Skills.Volt
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Volt_Stone, 1), True)
            Case Skills.Wind
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Wind_Stone, 1), True)
            Case Skills.Earth
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Earth_Stone, 1), True)
            Case Skills.Transmit
                Return Mystuff.Has(New InvItemSlot(InvItemTypes.Venom, 1), True)
            Case Else
                Return True
        End Select
    End Function
    ''' <summary>
    ''' The dam key is priced at 0. Any item not listed also falls through to the final Return 0, so
    ''' a result of 0 does not tell the two cases apart.
    ''' </summary>
    Public Function GetItemUnivCost(ByVal I As InvItemTypes) As Integer
        Select Case I
            Case InvItemTypes.Accuracy_Strap
                Return 8000
            Case InvItemTypes.Anti_Poison
                Return 7500
            Case InvItemTypes.B_Ration
                Return 800
            Case InvItemTypes.Bazooka_Shell
                Return 600
            Case InvItemTypes.Earth_Stone
                Return 500
            Case InvItemTypes.Fire_Stone
                Return 500
            Case InvItemTypes.Gaselier_Dam_Key
                Return 0
            Case InvItemTypes.H_Ration
                Return 250
            Case InvItemTypes.Ice_Stone
                Return 500
            Case InvItemTypes.IPR_Suit
                Return 2700
            Case InvItemTypes.Iron_Salgador
                Return 1800
            Case InvItemTypes.Jinken_Suit
                Return 5000
            Case InvItemTypes.M_Ration
                Return 1600
            Case InvItemTypes.Metal_Box
                Return 1000
            Case InvItemTypes.P_Ration
                Return 2400
            Case InvItemTypes.Poison_Antidote
                Return 250
            Case InvItemTypes.Quartz_Salgador
                Return 3500
            Case InvItemTypes.Silencer_15
                Return 4000
            Case InvItemTypes.Sledge_Hammer
                Return 5000
            Case InvItemTypes.Steel_Salgador
                Return 5000
            Case InvItemTypes.Tacet_15
                Return 1500
            Case InvItemTypes.Topaz_Salgador
                Return 9000
            Case InvItemTypes.Utility_Hammer
                Return 2000
            Case InvItemTypes.Venom
                Return 500
            Case InvItemTypes.Volt_Stone
                Return 500
            Case InvItemTypes.Wake_Ball
                Return 100
            Case InvItemTypes.Water_Absorber
                Return 10000
            Case InvItemTypes.Water_Stone
                Return 500
            Case InvItemTypes.Wind_Stone
                Return 500
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Progress selects a fixed objective line for values 0 to 4. Any other value matches no case,
    ''' and the function ends without a Return, so Visual Basic returns Nothing rather than an empty
    ''' string.
    ''' </summary>
    Public Function GetObjectiveDescription() As String
        Select Case Progress
            Case 0
                Return "Meet with sergeant in tradespot building of Antemano, Beregen."
            Case 1
                Return "Head east to Global Service League Headquarters."
            Case 2
                Return "Rest in the dormitories and await further instruction in the morning."
            Case 3
                Return "Raid the ruins to the west and bring the ""hidden item"" back to the HQ Port."
            Case 4
                Return "Reactivate the turbines in the Gaselier Dam, located on the Alvar River, north of the city of Alvar."
        End Select
    End Function
End Class
End Namespace
