' Resolves where the player goes when standing on a map's exit tile, sizes the tile grid for each
' map number, and reacts to critical hits in battle. GetLinkingMap reads the shared MapID field
' and the cursor position and returns a destination built by SetLoc or OverworldMapLink;
' AGameMapWasLoaded replaces the shared Map field with a MapGrid whose dimensions depend on the
' map number. The link coordinates fit inside those grids: an exit on a map's edge sits at index 0
' or at one less than the matching grid dimension. The critical-hit handler plays a sound and
' queues a splash marker at the struck battler.
Imports Microsoft.DirectX.AudioVideoPlayback

Namespace Island
Partial Public Class Isla
    Inherits Form


#Region "Battlers_Event"

    ''' <summary>
    ''' Plays the sound on every critical hit, whatever the display mode; the splash text is queued
    ''' only in the three battle-related modes. The wave path is built from Application.StartupPath,
    ''' so the file has to sit in the same folder as the executable.
    ''' </summary>
    Private Sub Battlers_CriticalHit(ByVal sender As Object, ByVal e As Island.IndexedEventArgs) Handles Battlers.CriticalHit
        Boombox.PlayQuickWave(Application.StartupPath & "\exposion.wav")
        ' The battle and win modes share one test, and the lose mode has its own branch with an
        ' identical call, so the marker appears in all three. It is placed 10 units past the value
        ' Battlers returns for e.Index, at the height Battlers.Yof gives for that index, and is
        ' shown for CRITICALLENGTH.
        If MyMode = Dispmode.BattleScreen OrElse MyMode = Dispmode.WinBattle Then
            SetNextSplashText("!", CRITICALLENGTH, Battlers(e.Index) + 10, Battlers.Yof(e.Index))
        ElseIf MyMode = Dispmode.LoseBattle Then
            SetNextSplashText("!", CRITICALLENGTH, Battlers(e.Index) + 10, Battlers.Yof(e.Index))
        End If
    End Sub

    Private Sub Battlers_HPHigh(ByVal sender As Object, ByVal e As Island.IndexedEventArgs) Handles Battlers.HPHigh
    End Sub

    Private Sub Battlers_HPLow(ByVal sender As Object, ByVal e As Island.IndexedEventArgs) Handles Battlers.HPLow
    End Sub

#End Region

    'Honestly this whole code should be MOVED!
    Private Function GetLinkingMap(ByVal Loc As TileBasisFormat.MapCursor) As TileBasisFormat.TileLocation
        ' NextLoc starts unassigned. Each Case assigns it only when the cursor matches a listed
        ' tile or when it hands off to OverworldMapLink. If no branch assigns it, the function
        ' returns the variable's default value. Callers therefore get a real destination only for
        ' map numbers and tiles named below. Loc.At and SetLoc take their two coordinates in the
        ' same order, and SetLoc's third argument is the destination map number.
        Dim NextLoc As TileBasisFormat.TileLocation

        ' Each map number appears in only one Case, so the order of the Case blocks, which is not
        ' numeric in places, does not change the result.
        Select Case MapID
            Case 146
                ' Map 146 has a single exit. Its arrival point in map 140, (21,1), sits one step
                ' in from 140's exit at (21,0), which leads back here to (9,9), one step in from
                ' (9,10).
                If Loc.At(9, 10) Then
                    NextLoc = SetLoc(21, 1, 140)
                End If
            Case 145
                ' Links come in reciprocal pairs, and the arrival tile is always one step inside
                ' the partner's exit. Map 145's exit (0,24) lands on 144 at (19,2), next to 144's
                ' exit (20,2). That exit lands back on 145 at (1,24). So an arrival never matches
                ' the partner's own At test.
                If Loc.At(0, 24) Then
                    NextLoc = SetLoc(19, 2, 144)
                End If
            Case 144
                ' Map 144's grid is 21 by 5. The exit at first coordinate 20 is therefore the last
                ' index on that side, and 0 is the first.
                If Loc.At(20, 2) Then
                    NextLoc = SetLoc(1, 24, 145)
                ElseIf Loc.At(0, 2) Then
                    NextLoc = SetLoc(17, 14, 143)
                End If
            Case 143
                If Loc.At(18, 14) Then
                    NextLoc = SetLoc(1, 2, 144)
                ElseIf Loc.At(4, 1) Then
                    NextLoc = SetLoc(5, 1, 142)
                End If
            Case 142
                If Loc.At(4, 1) Then
                    NextLoc = SetLoc(3, 1, 143)
                ElseIf Loc.At(3, 9) Then
                    NextLoc = SetLoc(3, 1, 141)
                End If
            Case 141
                If Loc.At(1, 26) Then
                    NextLoc = SetLoc(1, 1, 140)
                ElseIf Loc.At(3, 0) Then
                    NextLoc = SetLoc(3, 8, 142)
                End If
            Case 140
                ' Map 140 has five exits, tested in order. Three on row 12 lead to the same map,
                ' 139, and keep their horizontal spacing there: 13 lands at 1, 17 lands at 5 and
                ' 21 lands at 9, all on row 1. 139's row-0 exits send each one back to the
                ' matching column on 140's row 11.
                If Loc.At(1, 0) Then
                    NextLoc = SetLoc(1, 25, 141)
                ElseIf Loc.At(13, 12) Then
                    NextLoc = SetLoc(1, 1, 139)
                ElseIf Loc.At(21, 12) Then
                    NextLoc = SetLoc(9, 1, 139)
                ElseIf Loc.At(21, 0) Then
                    NextLoc = SetLoc(9, 9, 146)
                ElseIf Loc.At(17, 12) Then
                    NextLoc = SetLoc(5, 1, 139)
                End If
            Case 139
                ' Five passages join maps 139 and 138 column for column. 139 is 15 high, so row 14
                ' is its last row, and each exit there lands on 138's row 1 at the same column.
                ' 138's row-0 exits return to row 13 of 139. For example, (7,14) leads to 138
                ' (7,1), and (7,0) there leads back to 139 (7,13).
                If Loc.At(9, 14) Then
                    NextLoc = SetLoc(9, 1, 138)
                ElseIf Loc.At(7, 14) Then
                    NextLoc = SetLoc(7, 1, 138)
                ElseIf Loc.At(5, 14) Then
                    NextLoc = SetLoc(5, 1, 138)
                ElseIf Loc.At(3, 14) Then
                    NextLoc = SetLoc(3, 1, 138)
                ElseIf Loc.At(1, 14) Then
                    NextLoc = SetLoc(1, 1, 138)

                ElseIf Loc.At(9, 0) Then
                    NextLoc = SetLoc(21, 11, 140)
                ElseIf Loc.At(5, 0) Then
                    NextLoc = SetLoc(17, 11, 140)
                ElseIf Loc.At(1, 0) Then
                    NextLoc = SetLoc(13, 11, 140)
                End If
            Case 138
                ' Map 138 mixes one side exit with five column-matched passages. The (10,4) test
                ' comes first, but it cannot overlap the row-0 tiles, so the order only affects
                ' which comparison runs first.
                If Loc.At(10, 4) Then
                    NextLoc = SetLoc(1, 15, 137)
                ElseIf Loc.At(9, 0) Then
                    NextLoc = SetLoc(9, 13, 139)
                ElseIf Loc.At(7, 0) Then
                    NextLoc = SetLoc(7, 13, 139)
                ElseIf Loc.At(5, 0) Then
                    NextLoc = SetLoc(5, 13, 139)
                ElseIf Loc.At(3, 0) Then
                    NextLoc = SetLoc(3, 13, 139)
                ElseIf Loc.At(1, 0) Then
                    NextLoc = SetLoc(1, 13, 139)
                End If
            Case 137
                If Loc.At(12, 4) Then
                    NextLoc = SetLoc(1, 4, 136)
                ElseIf Loc.At(0, 15) Then
                    NextLoc = SetLoc(9, 4, 138)
                End If
            Case 136
                ' Map 136's grid is 34 wide, so (33,4) is its right-hand edge. It leads to 135 at
                ' (1,4), and 135's (0,4) returns to (32,4) here.
                If Loc.At(33, 4) Then
                    NextLoc = SetLoc(1, 4, 135)
                ElseIf Loc.At(0, 4) Then
                    NextLoc = SetLoc(11, 4, 137)
                End If
            Case 135
                If Loc.At(2, 8) Then
                    NextLoc = SetLoc(2, 1, 134)
                ElseIf Loc.At(0, 4) Then
                    NextLoc = SetLoc(32, 4, 136)
                End If
            Case 134
                If Loc.At(10, 12) Then
                    NextLoc = SetLoc(25, 16, 133)
                ElseIf Loc.At(2, 0) Then
                    NextLoc = SetLoc(2, 7, 135)
                End If
            Case 133
                ' The fixed link tile is tested first. Every other position goes through the Else
                ' to OverworldMapLink, so the hand-off never sees the cursor at (25,15).
                If Loc.At(25, 15) Then
                    NextLoc = SetLoc(10, 11, 134)
                Else
                    NextLoc = OverworldMapLink(Loc, 10, 10, 10, 132)
                End If
            Case 132
                ' Maps that use only OverworldMapLink pass four neighbouring map numbers. In this
                ' table the second and fourth slots name each other as opposites: 132 names 133
                ' second, and 133 names 132 fourth. The same holds for 132 and 131, and for 131
                ' and 130.
                NextLoc = OverworldMapLink(Loc, 10, 133, 10, 131)
            Case 131
                NextLoc = OverworldMapLink(Loc, 10, 132, 10, 130)
            Case 130
                NextLoc = OverworldMapLink(Loc, 10, 131, 10, 124)
            Case 129
                If Loc.At(29, 7) Then
                    NextLoc = SetLoc(13, 22, 125)
                End If
            Case 128
                If Loc.At(17, 10) Then
                    NextLoc = SetLoc(4, 1, 127)
                ElseIf Loc.At(8, 10) Then
                    NextLoc = SetLoc(24, 16, 121)
                End If
            Case 127
                If Loc.At(11, 7) Then
                    NextLoc = SetLoc(23, 1, 126)
                ElseIf Loc.At(4, 0) Then
                    NextLoc = SetLoc(17, 9, 128)
                End If
            Case 126
                If Loc.At(4, 12) Then
                    NextLoc = SetLoc(19, 6, 118)
                ElseIf Loc.At(23, 0) Then
                    NextLoc = SetLoc(11, 6, 127)
                End If
            Case 125
                If Loc.At(13, 21) Then
                    NextLoc = SetLoc(29, 6, 129)
                Else
                    NextLoc = OverworldMapLink(Loc, 124, 10, 10, 122)
                End If
            Case 124
                ' The first and third slots pair up the same way. Map 124 names 125 third, and 125
                ' names 124 first. Likewise 124 names 121 fourth, and 121 names 124 second.
                NextLoc = OverworldMapLink(Loc, 10, 130, 125, 121)
            Case 123
                NextLoc = OverworldMapLink(Loc, 122, 10, 10, 120)
            Case 122
                NextLoc = OverworldMapLink(Loc, 121, 125, 123, 119)
            Case 121
                If Loc.At(24, 15) Then
                    NextLoc = SetLoc(8, 9, 128)
                Else
                    NextLoc = OverworldMapLink(Loc, 10, 124, 122, 118)
                End If
            Case 120
                NextLoc = OverworldMapLink(Loc, 119, 123, 10, 117)
            Case 119
                NextLoc = OverworldMapLink(Loc, 118, 122, 120, 116)
            Case 118
                If Loc.At(19, 5) Then
                    NextLoc = SetLoc(4, 11, 126)
                Else
                    NextLoc = OverworldMapLink(Loc, 10, 121, 119, 115)
                End If
            Case 117
                NextLoc = OverworldMapLink(Loc, 116, 120, 10, 10)
            Case 116
                NextLoc = OverworldMapLink(Loc, 115, 119, 117, 10)
            Case 115
                NextLoc = OverworldMapLink(Loc, 10, 118, 116, 114)
            Case 114
                NextLoc = OverworldMapLink(Loc, 10, 115, 10, 113)
            Case 113
                NextLoc = OverworldMapLink(Loc, 10, 114, 10, 112)
            Case 112
                NextLoc = OverworldMapLink(Loc, 10, 113, 110, 10)
            Case 111
                NextLoc = OverworldMapLink(Loc, 10, 110, 108, 10)
            Case 110
                NextLoc = OverworldMapLink(Loc, 112, 10, 109, 111)
            Case 109
                NextLoc = OverworldMapLink(Loc, 110, 10, 10, 108)
            Case 108
                NextLoc = OverworldMapLink(Loc, 111, 109, 107, 10)
            Case 107
                NextLoc = OverworldMapLink(Loc, 108, 10, 106, 10)
            Case 106
                NextLoc = OverworldMapLink(Loc, 107, 10, 103, 10)
            Case 105
                If Loc.At(12, 5) Then
                    NextLoc = SetLoc(1, 6, 104)
                End If
            Case 104
                If Loc.At(0, 6) Then
                    NextLoc = SetLoc(11, 5, 105)
                ElseIf Loc.At(4, 11) Then
                    NextLoc = SetLoc(6, 5, 100)
                End If
            Case 103
                NextLoc = OverworldMapLink(Loc, 106, 10, 100, 102)

            Case 102
                NextLoc = OverworldMapLink(Loc, 10, 103, 101, 10)
            Case 101
                NextLoc = OverworldMapLink(Loc, 102, 100, 10, 10)
            Case 100
                If Loc.At(6, 4) Then
                    NextLoc = SetLoc(4, 10, 104)
                Else
                    NextLoc = OverworldMapLink(Loc, 103, 10, 10, 101)
                End If
            Case 98
                ' Only (2,8) is tested here. Any other cursor position on map 98, including one
                ' not on an exit, takes the Else and yields map 100 at (15,15).
                If Loc.At(2, 8) Then
                    NextLoc = SetLoc(14, 2, 97)
                Else
                    NextLoc = SetLoc(15, 15, 100)
                End If
            Case 97
                If Loc.At(0, 13) Then
                    NextLoc = SetLoc(22, 13, 82)
                ElseIf Loc.At(15, 2) Then
                    NextLoc = SetLoc(3, 8, 98)
                End If
            Case 96
                If Loc.At(0, 3) Then
                    NextLoc = SetLoc(11, 23, 95)
                End If
            Case 95
                If Loc.At(12, 23) Then
                    NextLoc = SetLoc(1, 3, 96)
                ElseIf Loc.At(0, 10) Then
                    NextLoc = SetLoc(9, 4, 94)
                ElseIf Loc.At(0, 4) Then
                    NextLoc = SetLoc(30, 9, 92)
                End If
            Case 94
                If Loc.At(10, 4) Then
                    NextLoc = SetLoc(1, 10, 95)
                ElseIf Loc.At(0, 4) Then
                    NextLoc = SetLoc(11, 10, 93)
                End If
            Case 93
                If Loc.At(0, 4) Then
                    NextLoc = SetLoc(8, 9, 92)
                ElseIf Loc.At(6, 0) Then
                    NextLoc = SetLoc(15, 4, 92)
                ElseIf Loc.At(12, 4) Then
                    NextLoc = SetLoc(22, 9, 92)
                ElseIf Loc.At(12, 10) Then
                    NextLoc = SetLoc(1, 4, 94)
                End If
            Case 92
                ' Three of map 92's exits lead into different doors of map 93: (9,9) lands at
                ' (1,4), (21,9) at (11,4) and (15,5) at (6,1). 93's matching exits return each one
                ' to the tile beside the door it came from, for example (12,4) returns to (22,9).
                ' Positions matching none of the four tiles fall through to OverworldMapLink.
                If Loc.At(9, 9) Then
                    NextLoc = SetLoc(1, 4, 93)
                ElseIf Loc.At(21, 9) Then
                    NextLoc = SetLoc(11, 4, 93)
                ElseIf Loc.At(15, 5) Then
                    NextLoc = SetLoc(6, 1, 93)
                ElseIf Loc.At(31, 9) Then
                    NextLoc = SetLoc(1, 4, 95)
                Else
                    NextLoc = OverworldMapLink(Loc, 10, 91, 10, 10)
                End If
            Case 90
                NextLoc = OverworldMapLink(Loc, 91, 10, 62, 10)
            Case 91
                NextLoc = OverworldMapLink(Loc, 10, 10, 90, 92)
            Case 89
                If Loc.At(0, 7) Then
                    NextLoc = SetLoc(23, 7, 88)
                End If
            Case 88
                If Loc.At(0, 13) Then
                    NextLoc = SetLoc(18, 5, 75)
                ElseIf Loc.At(24, 7) Then
                    NextLoc = SetLoc(1, 7, 89)
                End If
            Case 87
                If Loc.At(5, 8) Then
                    NextLoc = SetLoc(13, 1, 75)
                End If
            Case 86
                If Loc.At(24, 5) Then
                    NextLoc = SetLoc(1, 21, 83)
                End If
            Case 85
                If Loc.At(24, 4) Then
                    NextLoc = SetLoc(1, 11, 83)
                End If
            Case 84
                If Loc.At(24, 4) Then
                    NextLoc = SetLoc(1, 4, 83)
                End If
            Case 83
                ' Map 83 links to four maps. Exits on column 0 at rows 4, 11 and 21 land on column
                ' 23 or 24 of maps 84, 85 and 86, whose grids are 25 wide. Each of those maps'
                ' exit at column 24 returns to column 1 here on the same row.
                If Loc.At(5, 0) Then
                    NextLoc = SetLoc(5, 7, 75)
                ElseIf Loc.At(0, 4) Then
                    NextLoc = SetLoc(23, 4, 84)
                ElseIf Loc.At(0, 11) Then
                    NextLoc = SetLoc(23, 4, 85)
                ElseIf Loc.At(0, 21) Then
                    NextLoc = SetLoc(23, 5, 86)
                End If
            Case 82
                If Loc.At(3, 0) Then
                    NextLoc = SetLoc(3, 25, 76)
                ElseIf Loc.At(23, 13) Then
                    NextLoc = SetLoc(1, 13, 97)
                End If
            Case 81
                If Loc.At(3, 0) Then
                    NextLoc = SetLoc(11, 6, 79)
                End If
            Case 80
                If Loc.At(3, 0) Then
                    NextLoc = SetLoc(3, 6, 79)
                End If
            Case 79
                If Loc.At(0, 6) Then
                    NextLoc = SetLoc(8, 21, 76)
                ElseIf Loc.At(3, 7) Then
                    NextLoc = SetLoc(3, 1, 80)
                ElseIf Loc.At(11, 7) Then
                    NextLoc = SetLoc(3, 1, 81)
                End If
            Case 78
                If Loc.At(0, 7) Then
                    NextLoc = SetLoc(8, 14, 76)
                End If
            Case 77
                If Loc.At(0, 6) Then
                    NextLoc = SetLoc(8, 6, 76)
                End If
            Case 76
                ' Map 76 is 10 by 27. Its exits sit on column 9, which is the last column, at rows
                ' 6, 14 and 21, plus (3,0) at the top and (3,26) at the bottom. (3,26) lands in 82
                ' at (3,1), and 82's (3,0) returns to (3,25).
                If Loc.At(3, 0) Then
                    NextLoc = SetLoc(13, 7, 75)
                ElseIf Loc.At(9, 6) Then
                    NextLoc = SetLoc(1, 6, 77)
                ElseIf Loc.At(9, 14) Then
                    NextLoc = SetLoc(1, 7, 78)
                ElseIf Loc.At(9, 21) Then
                    NextLoc = SetLoc(1, 6, 79)
                ElseIf Loc.At(3, 26) Then
                    NextLoc = SetLoc(3, 1, 82)
                End If
            Case 75
                If Loc.At(0, 5) Then
                    NextLoc = SetLoc(23, 13, 74)
                ElseIf Loc.At(5, 8) Then
                    NextLoc = SetLoc(5, 1, 83)
                ElseIf Loc.At(13, 8) Then
                    NextLoc = SetLoc(3, 1, 76)
                ElseIf Loc.At(19, 5) Then
                    NextLoc = SetLoc(1, 13, 88)
                ElseIf Loc.At(13, 0) Then
                    NextLoc = SetLoc(5, 7, 87)
                End If
            Case 74
                If Loc.At(0, 8) Then
                    NextLoc = SetLoc(14, 10, 70)
                ElseIf Loc.At(24, 13) Then
                    NextLoc = SetLoc(1, 5, 75)
                End If
            Case 71
                NextLoc = OverworldMapLink(Loc, 68, 70, 10, 73)
            Case 72
                NextLoc = OverworldMapLink(Loc, 10, 68, 73, 10)
            Case 73
                NextLoc = OverworldMapLink(Loc, 72, 71, 10, 10)
            Case 70
                If Loc.At(15, 10) Then
                    NextLoc = SetLoc(1, 8, 74)
                Else
                    NextLoc = OverworldMapLink(Loc, 69, 10, 10, 71)
                End If
            Case 62
                NextLoc = OverworldMapLink(Loc, 90, 61, 63, 10)
            Case 63
                NextLoc = OverworldMapLink(Loc, 62, 10, 64, 10)
            Case 64
                NextLoc = OverworldMapLink(Loc, 63, 10, 65, 10)
            Case 65
                NextLoc = OverworldMapLink(Loc, 64, 10, 66, 10)
            Case 66
                NextLoc = OverworldMapLink(Loc, 65, 10, 67, 10)
            Case 67
                NextLoc = OverworldMapLink(Loc, 66, 10, 68, 10)
            Case 68
                NextLoc = OverworldMapLink(Loc, 67, 69, 71, 72)
            Case 69
                NextLoc = OverworldMapLink(Loc, 10, 10, 70, 68)
            Case 61
                If Loc.At(12, 12) Then
                    NextLoc = SetLoc(31, 9, 60)
                Else
                    NextLoc = OverworldMapLink(Loc, 10, 10, 10, 62)
                End If
            Case 60
                If Loc.At(3, 10) Then
                    NextLoc = SetLoc(4, 1, 58)
                ElseIf Loc.At(31, 10) Then
                    NextLoc = SetLoc(12, 13, 61)
                End If
            Case 59
                If Loc.At(5, 4) Then
                    NextLoc = SetLoc(15, 1, 58)
                End If
            Case 58
                If Loc.At(1, 11) Then
                    NextLoc = SetLoc(19, 1, 57)
                ElseIf Loc.At(4, 0) Then
                    NextLoc = SetLoc(3, 9, 60)
                ElseIf Loc.At(15, 0) Then
                    NextLoc = SetLoc(5, 3, 59)
                End If
            Case 57
                If Loc.At(6, 0) Then
                    NextLoc = SetLoc(25, 9, 55)
                ElseIf Loc.At(19, 0) Then
                    NextLoc = SetLoc(1, 10, 58)
                End If
            Case 56
                If Loc.At(4, 10) Then
                    NextLoc = SetLoc(4, 1, 55)
                End If
            Case 55
                If Loc.At(3, 10) Then
                    NextLoc = SetLoc(22, 1, 54)
                ElseIf Loc.At(25, 10) Then
                    NextLoc = SetLoc(6, 1, 57)
                ElseIf Loc.At(4, 0) Then
                    NextLoc = SetLoc(4, 9, 56)
                End If
            Case 54
                If Loc.At(5, 0) Then
                    NextLoc = SetLoc(13, 13, 52)
                ElseIf Loc.At(22, 0) Then
                    NextLoc = SetLoc(3, 9, 55)
                End If
            Case 53
                If Loc.At(3, 0) Then
                    NextLoc = SetLoc(3, 13, 52)
                End If
            Case 52
                If Loc.At(1, 3) Then
                    NextLoc = SetLoc(22, 12, 51)
                ElseIf Loc.At(3, 14) Then
                    NextLoc = SetLoc(3, 1, 53)
                ElseIf Loc.At(13, 14) Then
                    NextLoc = SetLoc(5, 1, 54)
                End If
            Case 51
                If Loc.At(4, 13) Then
                    NextLoc = SetLoc(4, 1, 50)
                ElseIf Loc.At(22, 13) Then
                    NextLoc = SetLoc(1, 4, 52)
                End If
            Case 50
                If Loc.At(4, 0) Then
                    NextLoc = SetLoc(4, 12, 51)
                ElseIf Loc.At(5, 13) Then
                    NextLoc = SetLoc(5, 1, 49)
                End If
            Case 49
                If Loc.At(5, 0) Then
                    NextLoc = SetLoc(5, 12, 50)
                ElseIf Loc.At(2, 13) Then
                    NextLoc = SetLoc(25, 6, 48)
                End If
            Case 48
                If Loc.At(25, 5) Then
                    NextLoc = SetLoc(2, 12, 49)
                Else
                    NextLoc = OverworldMapLink(Loc, 47, 0, 0, 0)
                End If
            Case 29
                ' Maps 24 to 47 use only OverworldMapLink, apart from 48's special tile. The slots
                ' chain neighbours, for example 29 names 30 first and 28 third, while 30 names 29
                ' third and 28 names 29 first. Some slots hold 0 here where maps above 100 hold
                ' 10.
                NextLoc = OverworldMapLink(Loc, 30, 9, 28, 37)
            Case 30
                NextLoc = OverworldMapLink(Loc, 31, 10, 29, 38)
            Case 31
                NextLoc = OverworldMapLink(Loc, 32, 13, 30, 39)
            Case 32
                NextLoc = OverworldMapLink(Loc, 33, 14, 31, 40)
            Case 33
                NextLoc = OverworldMapLink(Loc, 34, 20, 32, 41)
            Case 34
                NextLoc = OverworldMapLink(Loc, 0, 22, 33, 42)
            Case 35
                NextLoc = OverworldMapLink(Loc, 36, 27, 0, 0)
            Case 36
                NextLoc = OverworldMapLink(Loc, 37, 28, 35, 0)
            Case 37
                NextLoc = OverworldMapLink(Loc, 38, 29, 36, 0)
            Case 38
                NextLoc = OverworldMapLink(Loc, 39, 30, 37, 0)
            Case 39
                NextLoc = OverworldMapLink(Loc, 40, 31, 38, 0)
            Case 40
                NextLoc = OverworldMapLink(Loc, 41, 32, 39, 0)
            Case 41
                NextLoc = OverworldMapLink(Loc, 42, 33, 40, 0)
            Case 42
                NextLoc = OverworldMapLink(Loc, 0, 34, 41, 0)
            Case 43
                NextLoc = OverworldMapLink(Loc, 26, 0, 44, 0)
            Case 44
                NextLoc = OverworldMapLink(Loc, 43, 0, 45, 0)
            Case 45
                NextLoc = OverworldMapLink(Loc, 44, 0, 46, 0)
            Case 46
                NextLoc = OverworldMapLink(Loc, 45, 0, 47, 0)
            Case 47
                NextLoc = OverworldMapLink(Loc, 46, 0, 48, 0)
            Case 28
                NextLoc = OverworldMapLink(Loc, 29, 8, 27, 36)
            Case 27
                NextLoc = OverworldMapLink(Loc, 28, 24, 0, 35)
            Case 26
                NextLoc = OverworldMapLink(Loc, 25, 0, 43, 0)
            Case 25
                NextLoc = OverworldMapLink(Loc, 24, 0, 26, 0)
            Case 24
                NextLoc = OverworldMapLink(Loc, 8, 23, 25, 27)
            Case 23
                NextLoc = OverworldMapLink(Loc, 5, 0, 0, 24)
            Case 22
                NextLoc = OverworldMapLink(Loc, 0, 21, 20, 34)
            Case 21
                NextLoc = OverworldMapLink(Loc, 0, 0, 19, 22)
            Case 20
                NextLoc = OverworldMapLink(Loc, 22, 19, 14, 33)
            Case 19
                NextLoc = OverworldMapLink(Loc, 21, 0, 12, 20)
            Case 18
                ' Maps 15 to 18 are 16 wide, so column 15 is their last. They chain sideways: 17's
                ' (15,8) lands on 18 at (1,8), and 18's (0,8) lands on 17 at (14,8). Their row-18
                ' exits lead out to maps 11 and 12.
                If Loc.At(7, 18) Then
                    NextLoc = SetLoc(25, 22, 11)
                ElseIf Loc.At(0, 8) Then
                    NextLoc = SetLoc(14, 8, 17)
                End If
            Case 17
                If Loc.At(8, 18) Then
                    NextLoc = SetLoc(9, 22, 11)
                ElseIf Loc.At(0, 8) Then
                    NextLoc = SetLoc(14, 8, 16)
                ElseIf Loc.At(15, 8) Then
                    NextLoc = SetLoc(1, 8, 18)
                End If
            Case 16
                If Loc.At(8, 18) Then
                    NextLoc = SetLoc(25, 22, 12)
                ElseIf Loc.At(0, 8) Then
                    NextLoc = SetLoc(14, 8, 15)
                ElseIf Loc.At(15, 8) Then
                    NextLoc = SetLoc(1, 8, 17)
                End If
            Case 15
                If Loc.At(7, 18) Then
                    NextLoc = SetLoc(11, 22, 12)
                ElseIf Loc.At(15, 8) Then
                    NextLoc = SetLoc(1, 8, 16)
                End If
            Case 14
                NextLoc = OverworldMapLink(Loc, 20, 12, 13, 32)
            Case 13
                NextLoc = OverworldMapLink(Loc, 14, 11, 10, 31)
            Case 12
                ' Two fixed tiles on row 21 lead into maps 15 and 16. Arrivals from those maps
                ' land on row 22, one step below, so they do not retrigger these tests. The pairs
                ' are (11,21) with 15's (7,18) and (25,21) with 16's (8,18).
                If Loc.At(11, 21) Then
                    NextLoc = SetLoc(7, 17, 15)
                ElseIf Loc.At(25, 21) Then
                    NextLoc = SetLoc(8, 17, 16)
                Else
                    NextLoc = OverworldMapLink(Loc, 19, 0, 11, 14)
                End If
            Case 11
                If Loc.At(9, 21) Then
                    NextLoc = SetLoc(8, 17, 17)
                ElseIf Loc.At(25, 21) Then
                    NextLoc = SetLoc(7, 17, 18)
                Else
                    NextLoc = OverworldMapLink(Loc, 12, 0, 7, 13)
                End If
            Case 10
                NextLoc = OverworldMapLink(Loc, 13, 7, 9, 30)
            Case 9
                NextLoc = OverworldMapLink(Loc, 10, 6, 8, 29)
            Case 8
                NextLoc = OverworldMapLink(Loc, 9, 5, 24, 28)
            Case 7
                NextLoc = OverworldMapLink(Loc, 11, 0, 6, 10)
            Case 6
                NextLoc = OverworldMapLink(Loc, 7, 0, 5, 9)
            Case 5
                ' Map 5's tile (10,19) lands on map 4 at (4,7). Map 4 is 9 high, so its exit (4,8)
                ' is on the last row and returns here to (10,20), just below the tile.
                If Loc.At(10, 19) Then
                    NextLoc = SetLoc(4, 7, 4)
                Else
                    NextLoc = OverworldMapLink(Loc, 6, 0, 23, 8)
                End If
            Case 4
                ' Map 4 uses two separate If blocks rather than ElseIf. The tiles (8,4) and (4,8)
                ' differ, so at most one assigns NextLoc.
                If Loc.At(8, 4) Then
                    NextLoc = SetLoc(1, 12, 1)
                End If

                If Loc.At(4, 8) Then
                    NextLoc = SetLoc(10, 20, 5)
                End If
            Case 3
                If Loc.At(0, 4) Then
                    NextLoc = SetLoc(7, 12, 1)
                End If
            Case 2
                If Loc.At(0, 4) Then
                    NextLoc = SetLoc(7, 4, 1)
                End If
            Case 1
                ' Four independent If blocks all run. Their tiles are distinct, so at most one of
                ' them assigns NextLoc. Map 1's grid is 9 by 17: column 8 is its last, and the
                ' exits sit at rows 4 and 12 on both sides. (8,4) leads to map 2 at (1,4), and 2's
                ' (0,4) returns to (7,4).
                If Loc.At(0, 4) Then
                    NextLoc = SetLoc(7, 4, 0)
                End If
                If Loc.At(8, 4) Then
                    NextLoc = SetLoc(1, 4, 2)
                End If

                If Loc.At(8, 12) Then
                    NextLoc = SetLoc(1, 4, 3)
                End If

                If Loc.At(0, 12) Then
                    NextLoc = SetLoc(7, 4, 4)
                End If
            Case 0
                ' Map 0's one exit (8,4) lands on map 1 at (1,4), beside 1's (0,4) exit, which
                ' sends the player back to (7,4) here.
                If Loc.At(8, 4) Then
                    NextLoc = SetLoc(1, 4, 1)
                End If

        End Select

        ' Runs after every lookup, whether or not a destination was found and for any map number,
        ' before the result is returned.
        SetOccupants()
        Return NextLoc
    End Function

    ''' <summary>
    ''' Builds a new MapGrid for the given map number and stores it in the shared Map field. The
    ''' first two arguments vary per map, and every case passes 16, 16 for the last two. A number
    ''' matching no Case leaves the previous Map in place. Grid sizes must cover the coordinates
    ''' GetLinkingMap uses: for example, map 136's (33,4) exit needs the 34-wide grid given below.
    ''' </summary>
    Private Sub AGameMapWasLoaded(ByVal Mapnumber As Integer)
        Select Case Mapnumber
            ' Maps 0, 2, 3 and 4 share a 9 by 9 grid, so their side exits at column 0 or column 8,
            ' row 4, are on the first and last columns.
            Case 0, 2, 3, 4
                Map = New TileBasisFormat.MapGrid(9, 9, 16, 16)

            Case 1
                Map = New TileBasisFormat.MapGrid(9, 17, 16, 16)

            ' Every map whose GetLinkingMap case calls OverworldMapLink falls in this 35 by 27
            ' group, along with 98 and 99. Maps 5 and 12 keep their fixed tiles, (10,19) and
            ' (25,21), inside this range.
            Case 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, _
                29, 30, 31, 32, 33, 34, 35, 36, 37, 38, 39, 40, 41, 42, 43, 44, 45, 46, 47, 48, _
                61, 62, 63, 64, 65, 66, 67, 68, 69, 70, 71, 72, 73, _
                90, 91, 92, 98, 99, 100, 101, 102, 103, 106, 107, 108, 109, 110, 111, 112, _
                113, 114, 115, 116, 117, 118, 119, 120, 121, 122, 123, 124, 125, _
                130, 131, 132, 133
                Map = New TileBasisFormat.MapGrid(35, 27, 16, 16)

            Case 15, 16, 17, 18
                ' Maps 15 to 18 share 16 by 19. That makes row 18 the last row, where their exits
                ' to maps 11 and 12 sit, and column 15 the last column used by their sideways
                ' links.
                Map = New TileBasisFormat.MapGrid(16, 19, 16, 16)

            Case 49, 50
                Map = New TileBasisFormat.MapGrid(9, 14, 16, 16)
            Case 51
                Map = New TileBasisFormat.MapGrid(27, 14, 16, 16)
            Case 52
                Map = New TileBasisFormat.MapGrid(17, 15, 16, 16)
            Case 53
                Map = New TileBasisFormat.MapGrid(9, 12, 16, 16)
            Case 54
                Map = New TileBasisFormat.MapGrid(26, 11, 16, 16)
            Case 55
                Map = New TileBasisFormat.MapGrid(30, 11, 16, 16)
            Case 56, 146
                ' Maps 56 and 146 share an 11 by 11 grid. Map 146's exit at (9,10) is on the last
                ' row.
                Map = New TileBasisFormat.MapGrid(11, 11, 16, 16)
            Case 57
                Map = New TileBasisFormat.MapGrid(21, 11, 16, 16)
            Case 58
                Map = New TileBasisFormat.MapGrid(21, 12, 16, 16)
            Case 59
                Map = New TileBasisFormat.MapGrid(10, 5, 16, 16)
            Case 60
                Map = New TileBasisFormat.MapGrid(35, 11, 16, 16)
            Case 74, 88
                ' Maps 74 and 88 share a 25 by 17 grid. Both have an exit on column 24, the last
                ' column: 74 at row 13 and 88 at row 7.
                Map = New TileBasisFormat.MapGrid(25, 17, 16, 16)
            Case 75
                Map = New TileBasisFormat.MapGrid(20, 9, 16, 16)
            Case 76
                Map = New TileBasisFormat.MapGrid(10, 27, 16, 16)
            Case 77, 79
                Map = New TileBasisFormat.MapGrid(15, 8, 16, 16)
            Case 78
                Map = New TileBasisFormat.MapGrid(15, 9, 16, 16)
            Case 80, 81
                Map = New TileBasisFormat.MapGrid(8, 5, 16, 16)
            Case 82
                Map = New TileBasisFormat.MapGrid(24, 16, 16, 16)
            Case 83
                Map = New TileBasisFormat.MapGrid(11, 27, 16, 16)
            Case 84
                Map = New TileBasisFormat.MapGrid(25, 7, 16, 16)
            Case 85
                Map = New TileBasisFormat.MapGrid(25, 10, 16, 16)
            Case 86
                Map = New TileBasisFormat.MapGrid(25, 11, 16, 16)
            Case 87
                Map = New TileBasisFormat.MapGrid(12, 9, 16, 16)
            Case 89
                Map = New TileBasisFormat.MapGrid(5, 9, 16, 16)
            Case 93, 95
                Map = New TileBasisFormat.MapGrid(13, 27, 16, 16)
            Case 94
                Map = New TileBasisFormat.MapGrid(11, 10, 16, 16)
            Case 96
                Map = New TileBasisFormat.MapGrid(11, 7, 16, 16)
            Case 97
                Map = New TileBasisFormat.MapGrid(16, 16, 16, 16)
            Case 104
                Map = New TileBasisFormat.MapGrid(15, 12, 16, 16)
            Case 105
                Map = New TileBasisFormat.MapGrid(13, 22, 16, 16)
            Case 126
                Map = New TileBasisFormat.MapGrid(28, 13, 16, 16)
            Case 127
                Map = New TileBasisFormat.MapGrid(16, 8, 16, 16)
            Case 128
                Map = New TileBasisFormat.MapGrid(28, 11, 16, 16)
            Case 129
                Map = New TileBasisFormat.MapGrid(32, 8, 16, 16)
            Case 134
                Map = New TileBasisFormat.MapGrid(15, 13, 16, 16)
            Case 135
                Map = New TileBasisFormat.MapGrid(9, 9, 16, 16)
            Case 136
                Map = New TileBasisFormat.MapGrid(34, 9, 16, 16)
            Case 137
                Map = New TileBasisFormat.MapGrid(13, 20, 16, 16)
            Case 138
                Map = New TileBasisFormat.MapGrid(11, 9, 16, 16)
            Case 139
                Map = New TileBasisFormat.MapGrid(11, 15, 16, 16)
            Case 140
                Map = New TileBasisFormat.MapGrid(23, 13, 16, 16)
            Case 141
                Map = New TileBasisFormat.MapGrid(7, 27, 16, 16)
            Case 142
                Map = New TileBasisFormat.MapGrid(9, 10, 16, 16)
            Case 143
                Map = New TileBasisFormat.MapGrid(19, 17, 16, 16)
            Case 144
                ' Map 144 is only 5 high, so its exits at row 2 sit midway between its top and
                ' bottom rows, and 20 is its last column.
                Map = New TileBasisFormat.MapGrid(21, 5, 16, 16)
            Case 145
                ' Map 145 is 19 by 27. Its one exit, (0,24), lies on column 0 near the bottom row.
                Map = New TileBasisFormat.MapGrid(19, 27, 16, 16)
        End Select
    End Sub

End Class
End Namespace
