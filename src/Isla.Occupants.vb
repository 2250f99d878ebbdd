' Rebuilds the form's occupant list for the current map: it empties the list, puts Self first,
' then adds the fixed MapCursor entries that a Select Case picks by MapID. Every entry gets a pair
' of leading numbers, a numeric code and the shared Self.Boundary, and most entries also get two
' trailing numbers. A few maps further consult IsNight, Progress or the Mystuff inventory, so the
' list reflects their values at the moment SetOccupants is called. With Option Strict Off,
' implicit narrowing conversions and late binding compile without error, so argument type
' mismatches are not caught at build time.
Option Strict Off
Option Explicit On

Namespace Island
  Partial Public Class Isla
    Inherits System.Windows.Forms.Form
#Region "Setups: Occupants"
    ''' <summary>
    ''' Produces a complete, fresh occupant set on each call rather than patching the old one. Set
    ''' MapID, IsNight, Progress and the inventory before calling, because each is read once here
    ''' and the list is not updated if they change later.
    ''' </summary>
    Private Sub SetOccupants()
        ' Clearing first makes the method repeatable; without it, a second call for the same map
        ' would append a duplicate of every entry, Self included.
        Occupants.Clear()
        ' Self is added before any Case runs, so it sits at index 0 on every map, and an ID that
        ' matches no Case ends with a list of exactly one entry.
        Occupants.Add(Self)

        ' There is no Case Else, so unlisted IDs such as 0, 3 or 142 add nothing. Each ID appears
        ' in a single Case, so the unsorted order of the Cases does not change the result; if an
        ' ID were ever repeated, only its first matching Case would run.
        Select Case MapID
            Case 141 'Hummingbird Nest
                ' Entries with code 256 or 32 carry two trailing numbers after Self.Boundary. For
                ' MapID 141, two entries follow Self, so Occupants.Count is 3 afterwards.
                Occupants.Add(New TileBasisFormat.MapCursor(1, 19, 256, Self.Boundary, 18, 46))
                Occupants.Add(New TileBasisFormat.MapCursor(5, 10, 32, Self.Boundary, 31, 11))
            Case 140 'Wasp Nest
                Occupants.Add(New TileBasisFormat.MapCursor(5, 11, 32, Self.Boundary, 30, 10))
                Occupants.Add(New TileBasisFormat.MapCursor(5, 6, 256, Self.Boundary, 17, 41))
                Occupants.Add(New TileBasisFormat.MapCursor(21, 4, 256, Self.Boundary, 16, 39))
            Case 139 'Beetle Nest
                Occupants.Add(New TileBasisFormat.MapCursor(9, 7, 256, Self.Boundary, 14, 42))
                Occupants.Add(New TileBasisFormat.MapCursor(5, 4, 256, Self.Boundary, 17, 47))
            ' A map can have a single extra entry; for 138 the list ends as Self plus one code 32
            ' entry.
            Case 138
                Occupants.Add(New TileBasisFormat.MapCursor(9, 7, 32, Self.Boundary, 29, 98))
            Case 137 'Fox Den
                Occupants.Add(New TileBasisFormat.MapCursor(2, 10, 256, Self.Boundary, 18, 46))
                Occupants.Add(New TileBasisFormat.MapCursor(6, 10, 256, Self.Boundary, 15, 44))
                Occupants.Add(New TileBasisFormat.MapCursor(9, 9, 36, Self.Boundary, 28, 97))
            Case 136
                Occupants.Add(New TileBasisFormat.MapCursor(3, 3, 256, Self.Boundary, 20, 51))
            Case 135
                Occupants.Add(New TileBasisFormat.MapCursor(3, 3, 256, Self.Boundary, 19, 50))
            Case 134
                Occupants.Add(New TileBasisFormat.MapCursor(3, 3, 256, Self.Boundary, 18, 45))
            Case 130
                Occupants.Add(New TileBasisFormat.MapCursor(25, 10, 256, Self.Boundary, 16, 39))
            Case 129
                ' Map 129 mixes both argument forms: a code 32 entry with trailing numbers, then a
                ' code 76 entry that passes nothing after Self.Boundary.
                Occupants.Add(New TileBasisFormat.MapCursor(28, 1, 32, Self.Boundary, 23, 1))
                Occupants.Add(New TileBasisFormat.MapCursor(2, 3, 76, Self.Boundary))
            Case 128
                ' Map 128 holds six entries plus Self, the largest set here, so its Count is 7 and
                ' its entries sit at indexes 1 through 6 in the order written.
                Occupants.Add(New TileBasisFormat.MapCursor(14, 9, 256, Self.Boundary, 15, 38))
                Occupants.Add(New TileBasisFormat.MapCursor(26, 3, 32, Self.Boundary, 27, 85))
                Occupants.Add(New TileBasisFormat.MapCursor(22, 1, 256, Self.Boundary, 9, 14))
                Occupants.Add(New TileBasisFormat.MapCursor(3, 5, 32, Self.Boundary, 22, 33))
                Occupants.Add(New TileBasisFormat.MapCursor(15, 5, 256, Self.Boundary, 11, 26))
                ' This occupant reuses the codes 15 and 38 from the first occupant of
                ' this map, at a different tile. Nothing in this method checks that two occupants
                ' avoid sharing a tile, so positions must be kept distinct by hand.
                Occupants.Add(New TileBasisFormat.MapCursor(6, 9, 256, Self.Boundary, 15, 38))
            Case 127
                Occupants.Add(New TileBasisFormat.MapCursor(2, 5, 65, Self.Boundary))
            Case 126
                Occupants.Add(New TileBasisFormat.MapCursor(5, 5, 67, Self.Boundary))
                Occupants.Add(New TileBasisFormat.MapCursor(18, 11, 76, Self.Boundary))
                Occupants.Add(New TileBasisFormat.MapCursor(24, 9, 65, Self.Boundary))
            Case 124
                Occupants.Add(New TileBasisFormat.MapCursor(31, 22, 256, Self.Boundary, 14, 35))
            Case 123
                Occupants.Add(New TileBasisFormat.MapCursor(21, 6, 256, Self.Boundary, 7, 16))
            Case 121
                Occupants.Add(New TileBasisFormat.MapCursor(19, 16, 32, Self.Boundary, 21, 65))
                Occupants.Add(New TileBasisFormat.MapCursor(20, 7, 32, Self.Boundary, 20, 11))
            Case 120
                Occupants.Add(New TileBasisFormat.MapCursor(15, 10, 256, Self.Boundary, 1, 27))
            Case 119
                Occupants.Add(New TileBasisFormat.MapCursor(29, 13, 32, Self.Boundary, 19, 2))
                Occupants.Add(New TileBasisFormat.MapCursor(28, 19, 256, Self.Boundary, 8, 28))
            Case 117
                Occupants.Add(New TileBasisFormat.MapCursor(17, 7, 67, Self.Boundary))
            Case 114
                Occupants.Add(New TileBasisFormat.MapCursor(20, 12, 32, Self.Boundary, 18, 1))
                Occupants.Add(New TileBasisFormat.MapCursor(15, 7, 256, Self.Boundary, 16, 39))
            Case 112
                Occupants.Add(New TileBasisFormat.MapCursor(27, 8, 32, Self.Boundary, 17, 11))
                ' Only the trailing pair depends on IsNight; the position 16, 13 and code 256 are
                ' identical in both branches, so the entry count for map 112 is 3 either way.
                If IsNight Then
                    Occupants.Add(New TileBasisFormat.MapCursor(16, 13, 256, Self.Boundary, 20, 51))
                Else
                    Occupants.Add(New TileBasisFormat.MapCursor(16, 13, 256, Self.Boundary, 13, 33))
                End If
            Case 111
                Occupants.Add(New TileBasisFormat.MapCursor(9, 19, 256, Self.Boundary, 9, 26))
            Case 110
                Occupants.Add(New TileBasisFormat.MapCursor(7, 7, 256, Self.Boundary, 15, 40))
                Occupants.Add(New TileBasisFormat.MapCursor(16, 18, 256, Self.Boundary, 15, 38))
                Occupants.Add(New TileBasisFormat.MapCursor(25, 13, 32, Self.Boundary, 16, 10))
            Case 109
                Occupants.Add(New TileBasisFormat.MapCursor(14, 9, 256, Self.Boundary, 15, 37))
                Occupants.Add(New TileBasisFormat.MapCursor(22, 8, 32, Self.Boundary, 15, 10))
                Occupants.Add(New TileBasisFormat.MapCursor(23, 14, 256, Self.Boundary, 15, 38))
            Case 108
                Occupants.Add(New TileBasisFormat.MapCursor(30, 8, 256, Self.Boundary, 14, 36))
                Occupants.Add(New TileBasisFormat.MapCursor(13, 15, 32, Self.Boundary, 14, 10))
            Case 107
                Occupants.Add(New TileBasisFormat.MapCursor(18, 8, 67, Self.Boundary))
                ' The 67 occupant added above and the 27, 5 occupant added after are placed by
                ' day and by night. Only the middle occupant depends on IsNight.
                If IsNight Then
                    Occupants.Add(New TileBasisFormat.MapCursor(23, 16, 256, Self.Boundary, 20, 52))
                Else
                    Occupants.Add(New TileBasisFormat.MapCursor(23, 16, 256, Self.Boundary, 13, 34))
                End If
                ' Added after the branch, so it stays at index 3 whichever branch ran.
                Occupants.Add(New TileBasisFormat.MapCursor(27, 5, 32, Self.Boundary, 13, 1))
            Case 106
                Occupants.Add(New TileBasisFormat.MapCursor(14, 11, 256, Self.Boundary, 14, 35))
                Occupants.Add(New TileBasisFormat.MapCursor(18, 17, 256, Self.Boundary, 12, 31))
            Case 105
                ' Map 105 places three code 32 entries side by side at 8, 9 and 10 on row 20,
                ' giving a Count of 5 with Self and the code 67 entry.
                Occupants.Add(New TileBasisFormat.MapCursor(5, 13, 67, Self.Boundary))
                Occupants.Add(New TileBasisFormat.MapCursor(8, 20, 32, Self.Boundary, 24, 64))
                Occupants.Add(New TileBasisFormat.MapCursor(9, 20, 32, Self.Boundary, 25, 41))
                Occupants.Add(New TileBasisFormat.MapCursor(10, 20, 32, Self.Boundary, 26, 64))
            Case 103
                ' The night and day codes here, 20, 52 and 13, 34, match the middle entry of map
                ' 107, but at position 17, 13. The map has no other entry, so its Count is 2
                ' either way.
                If IsNight Then
                    Occupants.Add(New TileBasisFormat.MapCursor(17, 13, 256, Self.Boundary, 20, 52))
                Else
                    Occupants.Add(New TileBasisFormat.MapCursor(17, 13, 256, Self.Boundary, 13, 34))
                End If
            Case 74
                Occupants.Add(New TileBasisFormat.MapCursor(7, 3, 71, Self.Boundary))
                Occupants.Add(New TileBasisFormat.MapCursor(2, 10, 73, Self.Boundary))
            Case 75
                Occupants.Add(New TileBasisFormat.MapCursor(9, 7, 73, Self.Boundary))
            Case 76
                Occupants.Add(New TileBasisFormat.MapCursor(6, 3, 72, Self.Boundary))
            Case 80
                Occupants.Add(New TileBasisFormat.MapCursor(5, 1, 32, Self.Boundary, 8, 2))
            Case 82
                Occupants.Add(New TileBasisFormat.MapCursor(22, 14, 32, Self.Boundary, 9, 1))
                Occupants.Add(New TileBasisFormat.MapCursor(14, 2, 65, Self.Boundary))
            Case 83
                Occupants.Add(New TileBasisFormat.MapCursor(4, 17, 72, Self.Boundary))
            Case 85
                Occupants.Add(New TileBasisFormat.MapCursor(2, 8, 32, Self.Boundary, 10, 1))
            Case 86
                ' Only Progress values 1 and 2 add the code 74 entry; any other value, such as 0
                ' or 3, leaves map 86 with Self alone.
                If Progress = 1 OrElse Progress = 2 Then Occupants.Add(New TileBasisFormat.MapCursor(2, 3, 74, Self.Boundary))
            Case 87
                Occupants.Add(New TileBasisFormat.MapCursor(3, 3, 65, Self.Boundary))
            Case 88
                Occupants.Add(New TileBasisFormat.MapCursor(11, 13, 73, Self.Boundary))
                Occupants.Add(New TileBasisFormat.MapCursor(23, 13, 75, Self.Boundary))
            Case 91
                If IsNight Then
                    ' The position 23, 22 stays fixed and only the trailing pair switches, from 6,
                    ' 30 at night to 10, 22 by day.
                    Occupants.Add(New TileBasisFormat.MapCursor(23, 22, 256, Self.Boundary, 6, 30))
                Else
                    Occupants.Add(New TileBasisFormat.MapCursor(23, 22, 256, Self.Boundary, 10, 22))
                End If
            Case 93
                ' Two entries on map 93 share the trailing pair 7, 16 at different positions, 1, 2
                ' and 10, 21. Nothing here prevents matching pairs, so only the positions tell
                ' them apart.
                Occupants.Add(New TileBasisFormat.MapCursor(1, 2, 256, Self.Boundary, 7, 16))
                Occupants.Add(New TileBasisFormat.MapCursor(7, 10, 256, Self.Boundary, 11, 26))
                Occupants.Add(New TileBasisFormat.MapCursor(10, 21, 256, Self.Boundary, 7, 16))
                Occupants.Add(New TileBasisFormat.MapCursor(2, 18, 256, Self.Boundary, 0, 29))
                Occupants.Add(New TileBasisFormat.MapCursor(9, 5, 256, Self.Boundary, 7, 19))
            Case 94
                ' Expressions such as 0 + 6 are constant sums and pass the plain value, here 6;
                ' the + form changes nothing at run time.
                Occupants.Add(New TileBasisFormat.MapCursor(0 + 6, 8, 256, Self.Boundary, 8, 23))
                Occupants.Add(New TileBasisFormat.MapCursor(0 + 2, 8, 256, Self.Boundary, 12, 27))

            Case 95
                Occupants.Add(New TileBasisFormat.MapCursor(11, 1, 32, Self.Boundary, 11, 1))
                Occupants.Add(New TileBasisFormat.MapCursor(0 + 6, 23, 256, Self.Boundary, 9, 26))
                Occupants.Add(New TileBasisFormat.MapCursor(0 + 2, 12, 256, Self.Boundary, 12, 28))
                Occupants.Add(New TileBasisFormat.MapCursor(0 + 7, 4, 256, Self.Boundary, 11, 29))
            Case 96
                ' With Progress = 3, map 96 gets the extra code 34 entry first, at index 1, and
                ' the two code 256 entries shift to indexes 2 and 3. Otherwise the list is Self
                ' plus the two code 256 entries, a Count of 3 instead of 4.
                If Progress = 3 Then
                    Occupants.Add(New TileBasisFormat.MapCursor(5, 1, 34, Self.Boundary, 12, 135)) 'Light Trap
                End If
                Occupants.Add(New TileBasisFormat.MapCursor(0 + 6, 4, 256, Self.Boundary, 6, 30))
                Occupants.Add(New TileBasisFormat.MapCursor(0 + 2, 4, 256, Self.Boundary, 12, 31))
            Case 1
                ' Codes in the 64 to 76 range mostly pass nothing after Self.Boundary, unlike the
                ' code 32 and 256 entries.
                Occupants.Add(New TileBasisFormat.MapCursor(5, 11, 64, Self.Boundary))
            Case 2
                Occupants.Add(New TileBasisFormat.MapCursor(1, 1, 32, Self.Boundary, 0, 1))
            Case 4
                Occupants.Add(New TileBasisFormat.MapCursor(1, 1, 256, Self.Boundary, 0, 1))

            Case 6
                'Tutorial Laser Puzzle
                Occupants.Add(New TileBasisFormat.MapCursor(28, 18, 256, Self.Boundary, 1, 2))
                Occupants.Add(New TileBasisFormat.MapCursor(12, 17, 256, Self.Boundary, 0, 0)) 'Mirror
            Case 8
                Occupants.Add(New TileBasisFormat.MapCursor(3, 11, 256, Self.Boundary, 2, 3))
            Case 15
                ' Maps 15, 16 and 18 pass an explicit 0, 0 after codes 65 to 67, while maps such
                ' as 127 pass nothing. Whether the two forms behave alike depends on the MapCursor
                ' constructor's defaults, so keep the form already used when adding similar
                ' entries.
                Occupants.Add(New TileBasisFormat.MapCursor(10, 10, 65, Self.Boundary, 0, 0))
            Case 16
                Occupants.Add(New TileBasisFormat.MapCursor(13, 14, 65, Self.Boundary, 0, 0))
            Case 18
                Occupants.Add(New TileBasisFormat.MapCursor(11, 16, 66, Self.Boundary, 0, 0))
                Occupants.Add(New TileBasisFormat.MapCursor(9, 12, 67, Self.Boundary, 0, 0))
            Case 19
                'Bertuss 
                Occupants.Add(New TileBasisFormat.MapCursor(8, 17, 256, Self.Boundary, 1, 8))
            Case 20
                'Jay 
                Occupants.Add(New TileBasisFormat.MapCursor(8, 17, 256, Self.Boundary, 2, 3))
            Case 23
                'Rikway 
                Occupants.Add(New TileBasisFormat.MapCursor(11, 3, 256, Self.Boundary, 1, 2))
            Case 27
                'Bilbo
                Occupants.Add(New TileBasisFormat.MapCursor(12, 10, 256, Self.Boundary, 1, 8))
                'Hector 
                Occupants.Add(New TileBasisFormat.MapCursor(17, 14, 256, Self.Boundary, 2, 4))
            Case 28
                'Ting Ting 
                Occupants.Add(New TileBasisFormat.MapCursor(17, 15, 256, Self.Boundary, 0, 5))
            Case 29
                'Ally 
                Occupants.Add(New TileBasisFormat.MapCursor(22, 6, 256, Self.Boundary, 0, 6))
            Case 30
                'Opal
                Occupants.Add(New TileBasisFormat.MapCursor(13, 17, 256, Self.Boundary, 0, 5))
                'Byrd 
                Occupants.Add(New TileBasisFormat.MapCursor(16, 23, 256, Self.Boundary, 2, 3))
                'Dew 
                Occupants.Add(New TileBasisFormat.MapCursor(17, 11, 256, Self.Boundary, 0, 2))
            Case 33
                'Thumper 
                Occupants.Add(New TileBasisFormat.MapCursor(7, 12, 256, Self.Boundary, 1, 2))
            Case 37
                'Mai 
                Occupants.Add(New TileBasisFormat.MapCursor(22, 11, 256, Self.Boundary, 1, 7))
            Case 39
                'Paradise Cruise Physics
                Occupants.Add(New TileBasisFormat.MapCursor(9, 15, 256, Self.Boundary, 2, 9))
            Case 40
                'Paradise Cruise Cannon
                Occupants.Add(New TileBasisFormat.MapCursor(9, 15, 256, Self.Boundary, 0, 6))
            Case 42
                Occupants.Add(New TileBasisFormat.MapCursor(30, 11, 256, Self.Boundary, 3, 10))
            Case 44
                'Bunny 
                Occupants.Add(New TileBasisFormat.MapCursor(7, 11, 256, Self.Boundary, 3, 10))
                Occupants.Add(New TileBasisFormat.MapCursor(29, 15, 256, Self.Boundary, 2, 9))
            Case 45
                'Fergy 
                Occupants.Add(New TileBasisFormat.MapCursor(13, 6 + 1, 256, Self.Boundary, 3, 12))
                Occupants.Add(New TileBasisFormat.MapCursor(21, 12, 256, Self.Boundary, 1, 7))
                'Chutney 
                Occupants.Add(New TileBasisFormat.MapCursor(13 + 5, 20, 256, Self.Boundary, 3, 11))
            Case 46
                'Cardinal 
                Occupants.Add(New TileBasisFormat.MapCursor(18, 12, 256, Self.Boundary, 3, 12))
            Case 47
                'Rabbitlight 
                Occupants.Add(New TileBasisFormat.MapCursor(20 + 3, 8, 256, Self.Boundary, 2, 9))
            Case 48
                ' The arguments 20 - 1 and 3 + 1 evaluate to 19, 4.
                Occupants.Add(New TileBasisFormat.MapCursor(20 - 1, 3 + 1, 256, Self.Boundary, 3, 11))
                'New Bilbo 
                Occupants.Add(New TileBasisFormat.MapCursor(27, 8, 256, Self.Boundary, 0, 5))
            Case 49
                'Ashu 
                Occupants.Add(New TileBasisFormat.MapCursor(5, 0 + 1, 256, Self.Boundary, 0, 2))
            Case 53
                'Jansley
                Occupants.Add(New TileBasisFormat.MapCursor(6 + 1, 9 + 1, 35, Self.Boundary, 1, 96))
            Case 55
                'Fire Dragon II 
                Occupants.Add(New TileBasisFormat.MapCursor(15, 3, 256, Self.Boundary, 2, 18))
            Case 56
                'Domovik 
                Occupants.Add(New TileBasisFormat.MapCursor(9, 0 + 1, 36, Self.Boundary, 2, 1))
            Case 57
                'Chuck
                Occupants.Add(New TileBasisFormat.MapCursor(11, 8 + 1, 256, Self.Boundary, 0, 19))
            Case 58
                'Domovik 
                Occupants.Add(New TileBasisFormat.MapCursor(11, 9 + 1, 36, Self.Boundary, 3, 128))
                'Bunny in ice 
                Occupants.Add(New TileBasisFormat.MapCursor(7 + 1, 3, 256, Self.Boundary, 2, 9))
            Case 59
                Occupants.Add(New TileBasisFormat.MapCursor(2, 0 + 1, 35, Self.Boundary, 4, 64))
            Case 60
                Occupants.Add(New TileBasisFormat.MapCursor(0 + 1, 0 + 1, 36, Self.Boundary, 5, 2))
            Case 62
                'Piggy 
                Occupants.Add(New TileBasisFormat.MapCursor(20, 12, 256, Self.Boundary, 9, 14))
                ' Both conditions must hold for the extra entry: Progress must be 3, and
                ' Mystuff.Has must report no Metal_Box slot of quantity 1. The Count for map 62 is
                ' therefore 3 when both hold and 2 otherwise.
                If Progress = 3 Then
                    ' The False passed to Has is fixed here, so this check never varies with any
                    ' other state read in this method.
                    If Not Mystuff.Has(New InvItemSlot(InvItemTypes.Metal_Box, 1), False) Then
                        Occupants.Add(New TileBasisFormat.MapCursor(25, 18, 74, Self.Boundary)) 'Box
                    End If
                End If
            Case 63
                'Ol Master with Hat (and sword). 
                Occupants.Add(New TileBasisFormat.MapCursor(25, 13, 256, Self.Boundary, 3, 20))
            Case 64
                'Stoneheart 
                Occupants.Add(New TileBasisFormat.MapCursor(28, 14 - 1, 32, Self.Boundary, 6, 10))
            Case 65
                ' Both branches keep the tile fixed at 12, 21 and change only the
                ' trailing codes.
                If IsNight Then
                    Occupants.Add(New TileBasisFormat.MapCursor(12, 21, 256, Self.Boundary, 6, 15))
                Else
                    Occupants.Add(New TileBasisFormat.MapCursor(12, 21, 256, Self.Boundary, 10, 25))
                End If
            Case 66
                ' Map 66 adds two entries on row 8 whose trailing pairs differ only in the second
                ' number, 23 against 24.
                Occupants.Add(New TileBasisFormat.MapCursor(20, 8, 256, Self.Boundary, 8, 23))
                Occupants.Add(New TileBasisFormat.MapCursor(31, 8, 256, Self.Boundary, 8, 24))
            Case 67
                'Toad 
                Occupants.Add(New TileBasisFormat.MapCursor(16, 10, 256, Self.Boundary, 9, 14))
                ' This code 32 entry is placed between the two code 256 entries, so it is always
                ' at index 2 on map 67.
                Occupants.Add(New TileBasisFormat.MapCursor(15, 16, 32, Self.Boundary, 7, 129))
                'Bilbo 
                If IsNight Then
                    Occupants.Add(New TileBasisFormat.MapCursor(25, 6, 256, Self.Boundary, 6, 21))
                Else
                    Occupants.Add(New TileBasisFormat.MapCursor(25, 6, 256, Self.Boundary, 10, 17))
                End If
        End Select
    End Sub
#End Region

  End Class
End Namespace
