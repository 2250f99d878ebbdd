' Holds a rectangular grid of tile objects, each carrying a Short tile index, and renders it with
' GDI+ by copying cells out of a tileset bitmap. In the general drawing methods, tile indices map
' to tileset cells row by row: the tileset's column count is its width divided by TileSize.Width,
' so index n sits at column n Mod cols and row n \ cols. These cells are scaled from TileSize to
' FinalTileSize. The "16" variants instead take the row from the index shifted right by 4 and the
' column from its low 4 bits, and place every tile in a fixed 16-pixel cell. The shared Indicator
' cursor drives the move-based partial redraws, supplies the value PlaceCursorData writes and is
' the fill value for ShiftToCleanMap. Grid contents enter through FillMap and leave through
' MapToFile, both as 16-bit values in row-major order.
Option Strict On
Imports System.IO, System.Drawing

Namespace Island.TileBasisFormat
Public Class MapGrid
    ''' <summary>
    ''' These size mTiles, so the array always has exactly Wide columns and High rows.
    ''' </summary>
    Private Wide, High As Integer 'Dimensions - won't change once initialized
    ''' <summary>
    ''' Size of one cell in the tileset bitmap; used to find source rectangles, and by the DrawOnMap
    ''' Bitmap overloads as the on-screen step between tiles.
    ''' </summary>
    Friend TileSize As Size 'Size of each tile, in pixels
    ''' <summary>
    ''' Destination cell size that tiles are scaled to in the general draw methods. It is also the
    ''' unit for every pixel-to-tile conversion (TileFromPoint, GetTilesOfLine, GetCloseRectangle,
    ''' GetTLMidPoint).
    ''' </summary>
    Friend FinalTileSize As Size 'As above, except final size
    ''' <summary>
    ''' Used as inclusive upper bounds of mTiles in every loop; e.g. a Width of 20 gives WidthE 19
    ''' and columns 0..19.
    ''' </summary>
    Private WidthE, HeightE As Integer 'Width and Height end points (Width-1, Height-1)
    Public ReadOnly Property Width() As Integer
        Get
            Return Wide
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            Return High
        End Get
    End Property
    ''' <summary>
    ''' Last valid column index, always Width - 1.
    ''' </summary>
    Public ReadOnly Property FinalColumn() As Integer
        Get
            Return WidthE
        End Get
    End Property
    ''' <summary>
    ''' Last valid row index, always Height - 1.
    ''' </summary>
    Public ReadOnly Property FinalRow() As Integer
        Get
            Return HeightE
        End Get
    End Property
    ''' <summary>
    ''' Column comes first, then row, matching the mTiles(x, y) layout. Indices outside
    ''' 0..FinalColumn or 0..FinalRow raise the array's IndexOutOfRangeException.
    ''' </summary>
    Default Public Property TileData(ByVal Col As Integer, ByVal Row As Integer) As Short
        Get
            Return mTiles(Col, Row).Data
        End Get
        Set(ByVal Value As Short)
            mTiles(Col, Row).Data = Value
        End Set
    End Property
    ''' <summary>
    ''' Same lookup as the indexer, with X as the column and Y as the row.
    ''' </summary>
    Public Function At(ByVal X As Integer, ByVal Y As Integer) As Short
        Return TileData(X, Y)
    End Function
    ''' <summary>
    ''' Reads the tile value under the given cursor's current location.
    ''' </summary>
    Public Function Obstacle(ByVal Cursor As MapCursor) As Short
        Return TileData(Cursor.XLocation, Cursor.YLocation)
    End Function
    ''' <summary>
    ''' Shared cursor read by the move-based DrawMap/DrawMap16 overloads, DrawCursor,
    ''' PlaceCursorData and ShiftToCleanMap.
    ''' </summary>
    Public Indicator As MapCursor
    ''' <summary>
    ''' Reused by both DrawCursor overloads. The colour overload changes this pen's colour
    ''' permanently, so the parameterless overload then draws in the last colour set.
    ''' </summary>
    Friend Curspen As Pen
    ''' <summary>
    ''' Indexed (column, row); each element is created once in a constructor, and only its Data is
    ''' changed afterwards.
    ''' </summary>
    Protected mTiles(,) As BackgroundTile
    ''' <summary>
    ''' Takes separate source and destination tile sizes, so tiles can be drawn scaled. Each
    ''' BackgroundTile is given its own column and row, and the cursor starts at (0, 0) with a
    ''' rectangle spanning the grid in tile units, not pixels.
    ''' </summary>
    Public Sub New(ByVal Width As Integer, ByVal Height As Integer, ByVal TileWidth As Integer, ByVal TileHeight As Integer, ByVal FinalTileWidth As Integer, ByVal FinalTileHeight As Integer)
        Dim x, y As Integer 'XCounter and YCounter
        Wide = Width : High = Height
        TileSize = New Size(TileWidth, TileHeight)
        FinalTileSize = New Size(FinalTileWidth, FinalTileHeight)
        WidthE = Width - 1 : HeightE = Height - 1
        ' ReDim takes upper bounds, so Width 10 and Height 8 give indices 0..9 by 0..7, exactly
        ' Width by Height tiles.
        ReDim mTiles(WidthE, HeightE)
        For y = 0 To HeightE
            For x = 0 To WidthE
                mTiles(x, y) = New BackgroundTile(x, y)
            Next x
        Next y
        Indicator = New MapCursor(0, 0, (New Rectangle(0, 0, Width, Height)))
        Curspen = New Pen(Color.Black, 3)
    End Sub
    ''' <summary>
    ''' Destination size equals source size here, so the general draw methods copy tiles unscaled.
    ''' </summary>
    Public Sub New(ByVal Width As Integer, ByVal Height As Integer, ByVal TileWidth As Integer, ByVal TileHeight As Integer)
        Dim x, y As Integer 'XCounter and YCounter
        Wide = Width : High = Height
        TileSize = New Size(TileWidth, TileHeight)
        FinalTileSize = TileSize
        WidthE = Width - 1 : HeightE = Height - 1
        ReDim mTiles(WidthE, HeightE)
        For y = 0 To HeightE
            For x = 0 To WidthE
                mTiles(x, y) = New BackgroundTile(x, y)
            Next x
        Next y
        Indicator = New MapCursor(0, 0, (New Rectangle(0, 0, Width, Height)))
        Curspen = New Pen(Color.Black, 3)
    End Sub
    ''' <summary>
    ''' Same set-up as the integer overloads, taking both sizes as Size values.
    ''' </summary>
    Public Sub New(ByVal Width As Integer, ByVal Height As Integer, ByVal TileSize As Size, ByVal FinalTileSize As Size)
        Dim x, y As Integer 'XCounter and YCounter
        Wide = Width : High = Height
        Me.TileSize = TileSize
        Me.FinalTileSize = FinalTileSize
        WidthE = Width - 1 : HeightE = Height - 1
        ReDim mTiles(WidthE, HeightE)
        For y = 0 To HeightE
            For x = 0 To WidthE
                mTiles(x, y) = New BackgroundTile(x, y)
            Next x
        Next y
        Indicator = New MapCursor(0, 0, (New Rectangle(0, 0, Width, Height)))
        Curspen = New Pen(Color.Black, 3)
    End Sub
    ''' <summary>
    ''' Single size for both source and destination, so drawing is unscaled.
    ''' </summary>
    Public Sub New(ByVal Width As Integer, ByVal Height As Integer, ByVal TileSize As Size)
        Dim x, y As Integer 'XCounter and YCounter
        Wide = Width : High = Height
        Me.TileSize = TileSize : Me.FinalTileSize = TileSize
        WidthE = Width - 1 : HeightE = Height - 1
        ReDim mTiles(WidthE, HeightE)
        For y = 0 To HeightE
            For x = 0 To WidthE
                mTiles(x, y) = New BackgroundTile(x, y)
            Next x
        Next y
        Indicator = New MapCursor(0, 0, (New Rectangle(0, 0, Width, Height)))
        Curspen = New Pen(Color.Black, 3)
    End Sub
    ''' <summary>
    ''' Reads exactly Wide*High 16-bit values, row by row and left to right within a row, which is
    ''' the order MapToFile writes. BinaryReader reads little-endian, so the file must be
    ''' 2*Wide*High bytes or longer: a shorter file throws EndOfStreamException partway, leaving
    ''' earlier tiles already changed, and extra bytes are ignored. FileMode.Open throws if the file
    ''' does not exist.
    ''' </summary>
    Public Sub FillMap(ByVal Filename As String)
        Dim x, y As Integer
        Dim Value As Short
        Using FILE As New FileStream(Filename, FileMode.Open), reader As New BinaryReader(FILE)
            For y = 0 To HeightE
                For x = 0 To WidthE
                    Value = reader.ReadInt16()
                    mTiles(x, y).Data = Value
                Next x
            Next y
        End Using
    End Sub
    ''' <summary>
    ''' Consumes the array in the same row-major order as the file overload. The upper-bound check
    ''' requires at least Wide*High elements; e.g. a 20x15 map needs an upper bound of 299 or more
    ''' (300 elements). Any extra elements are ignored.
    ''' </summary>
    Public Sub FillMap(ByVal Shorts() As Short)
        Dim ShortsMarker As Integer = 0
        If Shorts.GetUpperBound(0) >= (Wide * High - 1) Then
            For y As Integer = 0 To HeightE
                For x As Integer = 0 To WidthE
                    mTiles(x, y).Data = Shorts(ShortsMarker)
                    ShortsMarker += 1
                Next x
            Next y
        Else
            ' The reported actual value is the array's upper bound, not its length.
            Throw New ArgumentOutOfRangeException("Shorts", Shorts.GetUpperBound(0), "Not enough elements in array to fill map.")
        End If
    End Sub
#Region "Drawing 8-bit tiles"
    ''' <summary>Draws the entire map when only a default instruction is to be done</summary>
    ''' <param name="GFX">The graphics object upon which this method is drawing.</param>
    ''' <param name="Tileset">The bitmap which contains the tiles to be used.</param>
    Public Sub DrawMap(ByRef GFX As Graphics, ByRef Tileset As Bitmap)
        ' Redraws every tile of the map at its scaled destination cell. It is the full-map
        ' counterpart of the partial overloads below, which share the same source-cell arithmetic.
        Dim x, y As Integer 'Location counters and markers
        Dim ym, xm As Integer 'x and y multipliers
        Dim tiley, tilex As Integer 'Locations on Tileset to draw from
        ' Number of tile columns in the tileset. For example, a 256-pixel-wide tileset with
        ' 16-pixel tiles gives 16, so index 37 maps to row 2 and column 5, at source pixel (80,
        ' 32). A tileset narrower than one tile gives 0, and the \ and Mod below then throw
        ' DivideByZeroException.
        Dim tiley_base As Integer = Tileset.Width \ TileSize.Width 'in tiles
        Dim TileData As Short
        Dim destrect As Rectangle
        For y = 0 To HeightE
            For x = 0 To WidthE
                TileData = mTiles(x, y).Data
                ym = TileData \ tiley_base
                tiley = TileSize.Height * ym 'Height of each tile
                xm = TileData Mod tiley_base
                tilex = TileSize.Width * xm
                ' Destination position comes from FinalTileSize, while the source rectangle below
                ' uses TileSize; DrawImage scales between the two.
                destrect = New Rectangle(New Point(FinalTileSize.Width * x, FinalTileSize.Height * y), FinalTileSize)
                'Drawing the area
                GFX.DrawImage(Tileset, destrect, tilex, tiley, TileSize.Width, TileSize.Height, GraphicsUnit.Pixel)
            Next x
        Next y
    End Sub
    ''' <summary>Draws only a section of the map</summary>
    ''' <param name="GFX">The graphics object upon which this method is drawing.</param>
    ''' <param name="Tileset">The bitmap which contains the tiles to be used.</param>
    ''' <param name="RedrawZone">The rectangle which represents which tiles in the map to redraw.</param>
    Public Sub DrawMap(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal RedrawZone As Rectangle)
        ' RedrawZone is in destination pixels. Here p..x are the column range and y..q the row
        ' range, both inclusive.
        Dim x, y, p, q As Integer
        Dim ym, xm As Integer
        Dim tiley, tilex As Integer
        Dim tiley_base As Integer = Tileset.Width \ TileSize.Width
        Dim TileData As Short
        ' Left and top edges are floored to tile indices, while right and bottom are rounded up
        ' with floating-point division. For example, with 32-pixel tiles, Left 40 and Right 100
        ' give columns 1..4. Nothing is clamped, so the rounded-up edges must stay within
        ' FinalColumn and FinalRow or the mTiles lookup throws.
        p = RedrawZone.Left \ FinalTileSize.Width
        y = RedrawZone.Top \ FinalTileSize.Height
        x = CInt(Math.Ceiling(RedrawZone.Right / FinalTileSize.Width))
        q = CInt(Math.Ceiling(RedrawZone.Bottom / FinalTileSize.Height))
        Dim destrect As Rectangle
        For j As Integer = y To q
            For i As Integer = p To x
                TileData = mTiles(i, j).Data
                ym = TileData \ tiley_base
                tiley = TileSize.Height * ym
                xm = TileData Mod tiley_base
                tilex = TileSize.Width * xm
                destrect = New Rectangle(New Point(FinalTileSize.Width * i, FinalTileSize.Height * j), FinalTileSize)
                GFX.DrawImage(Tileset, destrect, tilex, tiley, TileSize.Width, TileSize.Height, GraphicsUnit.Pixel)
            Next i
        Next j
    End Sub
    ''' <summary>
    ''' Redraws the clamped 3x3 block around the cursor, plus one more row or column on the side
    ''' opposite the move, which is where the cursor came from if it moved one tile. For example, a
    ''' cursor at (0, 5) that moved left redraws columns 0..2 and rows 4..6.
    ''' </summary>
    Public Sub DrawMap(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal CursorMoved As Direction)
        Dim x, y, p, q As Integer
        Dim ym, xm As Integer
        Dim tiley, tilex As Integer
        Dim tiley_base As Integer = Tileset.Width \ TileSize.Width
        Dim TileData As Short
        ' Any Direction value other than these four leaves p, x, y and q at 0, so only tile (0, 0)
        ' is redrawn.
        Select Case CursorMoved
            Case Direction.Left_Direction
                p = Math.Max((Indicator.XLocation - 1), 0)
                y = Math.Max((Indicator.YLocation - 1), 0)
                x = Math.Min((Indicator.XLocation + 2), WidthE)
                q = Math.Min((Indicator.YLocation + 1), HeightE)
            Case Direction.Up_Direction
                p = Math.Max((Indicator.XLocation - 1), 0)
                y = Math.Max((Indicator.YLocation - 1), 0)
                x = Math.Min((Indicator.XLocation + 1), WidthE)
                q = Math.Min((Indicator.YLocation + 2), HeightE)
            Case Direction.Right_Direction
                p = Math.Max((Indicator.XLocation - 2), 0)
                y = Math.Max((Indicator.YLocation - 1), 0)
                x = Math.Min((Indicator.XLocation + 1), WidthE)
                q = Math.Min((Indicator.YLocation + 1), HeightE)
            Case Direction.Down_Direction
                p = Math.Max((Indicator.XLocation - 1), 0)
                y = Math.Max((Indicator.YLocation - 2), 0)
                x = Math.Min((Indicator.XLocation + 1), WidthE)
                q = Math.Min((Indicator.YLocation + 1), HeightE)
        End Select
        Dim DestRect As Rectangle
        For j As Integer = y To q
            For i As Integer = p To x
                TileData = mTiles(i, j).Data
                ym = TileData \ tiley_base
                tiley = TileSize.Height * ym
                xm = TileData Mod tiley_base
                tilex = TileSize.Width * xm
                DestRect = New Rectangle(New Point(FinalTileSize.Width * i, FinalTileSize.Height * j), FinalTileSize)
                GFX.DrawImage(Tileset, DestRect, tilex, tiley, TileSize.Width, TileSize.Height, GraphicsUnit.Pixel)
            Next i
        Next j
    End Sub
    ''' <summary>
    ''' Draws the whole map first, then each character on top in array order, so later characters
    ''' cover earlier ones. Each character's frame is cut from a horizontal strip: it starts at
    ''' FramesToSkip(False) pixels, is MyPicFrWidth wide and uses the picture's full height, and it
    ''' is scaled into one destination cell. With no characters passed, the ParamArray is empty
    ''' (bounds 0 and -1), so only the map is drawn.
    ''' </summary>
    Public Sub DrawMap(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal ParamArray MapObjects() As MapCharacter)
        Dim x, y As Integer
        Dim ym, xm As Integer
        Dim tiley, tilex As Integer
        Dim tiley_base As Integer = Tileset.Width \ TileSize.Width
        Dim TileData As Short
        For y = 0 To HeightE
            For x = 0 To WidthE
                TileData = mTiles(x, y).Data
                ym = TileData \ tiley_base
                tiley = TileSize.Height * ym
                xm = TileData Mod tiley_base
                tilex = TileSize.Width * xm
                GFX.DrawImage(Tileset, New Rectangle(New Point(FinalTileSize.Width * x, FinalTileSize.Height * y), FinalTileSize), tilex, tiley, TileSize.Width, TileSize.Height, GraphicsUnit.Pixel)
            Next x
        Next y
        Dim lb, ub As Integer
        Dim Mob As MapCharacter
        With MapObjects
            lb = .GetLowerBound(0) : ub = .GetUpperBound(0)
            For i As Integer = lb To ub
                Mob = MapObjects(i)
                GFX.DrawImage( _
                Mob.MyPic, _
                    New Rectangle( _
                        (Mob.XLocation * FinalTileSize.Width), _
                            (Mob.YLocation * FinalTileSize.Height), _
                                FinalTileSize.Width, FinalTileSize.Height _
                       ), _
                            Mob.FramesToSkip(False), 0, _
                                    Mob.MyPicFrWidth, Mob.MyPic.Height, _
                                        GraphicsUnit.Pixel _
                )
                ' This only clears the local variable; the caller's objects are untouched.
                Mob = Nothing
            Next i
        End With
    End Sub
    ''' <summary>
    ''' Redraws the 3x3 block centred on the given tile, clamped to the grid. For example, tile (0,
    ''' 0) redraws only columns 0..1 and rows 0..1.
    ''' </summary>
    Public Sub DrawMap(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal RedrawAtTile As TileLocation)
        Dim x, y, p, q As Integer
        Dim ym, xm As Integer
        Dim tiley, tilex As Integer
        Dim tiley_base As Integer = Tileset.Width \ TileSize.Width
        Dim TileData As Short
        p = Math.Max((RedrawAtTile.TX - 1), 0)
        y = Math.Max((RedrawAtTile.TY - 1), 0)
        x = Math.Min((RedrawAtTile.TX + 1), Me.FinalColumn)
        q = Math.Min((RedrawAtTile.TY + 1), Me.FinalRow)
        For j As Integer = y To q
            For i As Integer = p To x
                TileData = mTiles(i, j).Data
                ym = TileData \ tiley_base
                tiley = TileSize.Height * ym
                xm = TileData Mod tiley_base
                tilex = TileSize.Width * xm
                GFX.DrawImage(Tileset, New Rectangle(New Point(FinalTileSize.Width * i, FinalTileSize.Height * j), FinalTileSize), tilex, tiley, TileSize.Width, TileSize.Height, GraphicsUnit.Pixel)
            Next i
        Next j
    End Sub
    ''' <summary>
    ''' Returns a destination-pixel rectangle covering columns TX-1..TX+1 and rows TY-2..TY+1.
    ''' FromLTRB's right and bottom are exclusive edges, which is why they clamp to FinalColumn+1
    ''' and FinalRow+1. For example, with 16-pixel tiles, (5, 5) gives left 64, top 48, right 112
    ''' and bottom 112.
    ''' </summary>
    Public Function GetCloseRectangle(ByVal TL As TileLocation) As Rectangle
        Return Rectangle.FromLTRB( _
        Math.Max((TL.TX - 1), 0) * FinalTileSize.Width, Math.Max((TL.TY - 2), 0) * FinalTileSize.Height, _
        Math.Min((TL.TX + 2), Me.FinalColumn + 1) * FinalTileSize.Width, Math.Min((TL.TY + 2), Me.FinalRow + 1) * FinalTileSize.Height)
    End Function
    ''' <summary>
    ''' Each rectangle covers the tile at TL, its neighbour on the side opposite the move, and the
    ''' row just above both. For example, Down at (5, 5) with 16-pixel tiles gives column 5 and rows
    ''' 3..5, from (80, 48) to (96, 96). An unmatched Direction leaves all four edges at 0, which
    ''' gives an empty rectangle.
    ''' </summary>
    Public Function GetCloseRectangle(ByVal TL As TileLocation, ByVal Moved As Direction) As Rectangle
        Dim x, y, p, q As Integer
        If Moved = Direction.Down_Direction Then
            p = Math.Max(TL.TX, 0) * FinalTileSize.Width
            y = Math.Max(TL.TY - 2, 0) * FinalTileSize.Height
            x = Math.Min(TL.TX + 1, Me.FinalColumn + 1) * FinalTileSize.Width
            q = Math.Min(TL.TY + 1, Me.FinalRow + 1) * FinalTileSize.Height
        ElseIf Moved = Direction.Left_Direction Then
            p = Math.Max(TL.TX, 0) * FinalTileSize.Width
            y = Math.Max(TL.TY - 1, 0) * FinalTileSize.Height
            x = Math.Min(TL.TX + 2, Me.FinalColumn + 1) * FinalTileSize.Width
            q = Math.Min(TL.TY + 1, Me.FinalRow + 1) * FinalTileSize.Height
        ElseIf Moved = Direction.Right_Direction Then
            p = Math.Max(TL.TX - 1, 0) * FinalTileSize.Width
            y = Math.Max(TL.TY - 1, 0) * FinalTileSize.Height
            x = Math.Min(TL.TX + 1, Me.FinalColumn + 1) * FinalTileSize.Width
            q = Math.Min(TL.TY + 1, Me.FinalRow + 1) * FinalTileSize.Height
        ElseIf Moved = Direction.Up_Direction Then
            p = Math.Max(TL.TX, 0) * FinalTileSize.Width
            y = Math.Max(TL.TY - 1, 0) * FinalTileSize.Height
            x = Math.Min(TL.TX + 1, Me.FinalColumn + 1) * FinalTileSize.Width
            q = Math.Min(TL.TY + 2, Me.FinalRow + 1) * FinalTileSize.Height
        End If
        Return Rectangle.FromLTRB(p, y, x, q)
    End Function
    ''' <summary>
    ''' The colour assignment stays on Curspen after this call. The outline is drawn on the cursor's
    ''' destination cell, and the 3-pixel pen straddles the cell border.
    ''' </summary>
    Public Sub DrawCursor(ByRef GFX As Graphics, ByVal Color As Color)
        Curspen.Color = Color
        GFX.DrawRectangle(Curspen, New Rectangle(New Point(FinalTileSize.Width * Indicator.XLocation, FinalTileSize.Height * Indicator.YLocation), FinalTileSize))
    End Sub
    Public Sub DrawCursor(ByRef GFX As Graphics)
        GFX.DrawRectangle(Curspen, New Rectangle(New Point(FinalTileSize.Width * Indicator.XLocation, FinalTileSize.Height * Indicator.YLocation), FinalTileSize))
    End Sub
#End Region
#Region "Drawing 16-bit tiles"
    ''' <summary>
    ''' Places tiles in fixed 16-pixel cells at x&lt;&lt;4, y&lt;&lt;4 (x*16), ignoring
    ''' FinalTileSize. The index's bits above the low four select the tileset row and the low four
    ''' select the column, so the tileset is read as 16 tiles wide. For example, index 37 is row 2,
    ''' column 5, at source (80, 32) when TileSize is 16. The source rectangle is always 16x16 and
    ''' is drawn unscaled.
    ''' </summary>
    Public Sub DrawMap16(ByRef GFX As Graphics, ByRef Tileset As Bitmap)
        Dim x, y As Integer
        Dim ym, xm As Integer
        Dim tiley, tilex As Integer
        Dim TileData As Short
        For y = 0 To HeightE
            For x = 0 To WidthE
                TileData = mTiles(x, y).Data
                ym = (TileData >> 4)
                tiley = TileSize.Height * ym 'Height of each tile
                xm = TileData And 15
                tilex = TileSize.Width * xm
                'Drawing the area
                GFX.DrawImage(Tileset, (x << 4), (y << 4), New Rectangle(tilex, tiley, 16, 16), GraphicsUnit.Pixel)
            Next x
        Next y
    End Sub
    ''' <summary>
    ''' Converts a pixel zone to inclusive tile ranges using 16-pixel cells. For example, Left 20
    ''' gives column 1; Right 40 is not a multiple of 16, so (40+1)&gt;&gt;4 gives 2; Right 32 gives
    ''' 2. Nothing is clamped, so the zone must keep these indices within the grid.
    ''' </summary>
    Public Sub DrawMap16(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal RedrawZone As Rectangle)
        Dim x, y, p, q As Integer
        Dim ym, xm As Integer
        Dim tiley, tilex As Integer
        Dim TileData As Short
        p = (RedrawZone.Left >> 4)
        y = (RedrawZone.Top >> 4)
        If ((RedrawZone.Right And 15) = 0) Then
            x = (RedrawZone.Right >> 4)
        Else
            x = ((RedrawZone.Right + 1) >> 4)
        End If
        If ((RedrawZone.Bottom And 15) = 0) Then
            q = (RedrawZone.Bottom >> 4)
        Else
            q = ((RedrawZone.Bottom + 1) >> 4)
        End If
        For j As Integer = y To q
            For i As Integer = p To x
                TileData = mTiles(i, j).Data
                ym = (TileData >> 4)
                tiley = TileSize.Height * ym
                xm = TileData And 15
                tilex = TileSize.Width * xm
                GFX.DrawImage(Tileset, (i << 4), (j << 4), New Rectangle(tilex, tiley, 16, 16), GraphicsUnit.Pixel)
            Next i
        Next j
    End Sub
    ''' <summary>
    ''' Uses the same block selection as the move-based DrawMap overload, drawn into 16-pixel cells;
    ''' an unmatched Direction redraws only tile (0, 0).
    ''' </summary>
    Public Sub DrawMap16(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal CursorMoved As Direction)
        Dim x, y, p, q As Integer
        Dim ym, xm As Integer
        Dim tiley, tilex As Integer
        Dim TileData As Short
        Select Case CursorMoved
            Case Direction.Left_Direction
                p = Math.Max((Indicator.XLocation - 1), 0)
                y = Math.Max((Indicator.YLocation - 1), 0)
                x = Math.Min((Indicator.XLocation + 2), WidthE)
                q = Math.Min((Indicator.YLocation + 1), HeightE)
            Case Direction.Up_Direction
                p = Math.Max((Indicator.XLocation - 1), 0)
                y = Math.Max((Indicator.YLocation - 1), 0)
                x = Math.Min((Indicator.XLocation + 1), WidthE)
                q = Math.Min((Indicator.YLocation + 2), HeightE)
            Case Direction.Right_Direction
                p = Math.Max((Indicator.XLocation - 2), 0)
                y = Math.Max((Indicator.YLocation - 1), 0)
                x = Math.Min((Indicator.XLocation + 1), WidthE)
                q = Math.Min((Indicator.YLocation + 1), HeightE)
            Case Direction.Down_Direction
                p = Math.Max((Indicator.XLocation - 1), 0)
                y = Math.Max((Indicator.YLocation - 2), 0)
                x = Math.Min((Indicator.XLocation + 1), WidthE)
                q = Math.Min((Indicator.YLocation + 1), HeightE)
        End Select
        For j As Integer = y To q
            For i As Integer = p To x
                TileData = mTiles(i, j).Data
                ym = (TileData >> 4)
                tiley = TileSize.Height * ym
                xm = TileData And 15
                tilex = TileSize.Width * xm
                GFX.DrawImage(Tileset, (i << 4), (j << 4), New Rectangle(tilex, tiley, 16, 16), GraphicsUnit.Pixel)
            Next i
        Next j
    End Sub
    ''' <summary>
    ''' Draws the full map in 16-pixel cells, then overlays each character's frame into its 16x16
    ''' cell in array order.
    ''' </summary>
    Public Sub DrawMap16(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal ParamArray MapObjects() As MapCharacter)
        Dim x, y As Integer
        Dim ym, xm As Integer
        Dim tiley, tilex As Integer
        Dim TileData As Short
        For y = 0 To HeightE
            For x = 0 To WidthE
                TileData = mTiles(x, y).Data
                ym = (TileData >> 4)
                tiley = TileSize.Height * ym
                xm = TileData And 15
                tilex = TileSize.Width * xm
                GFX.DrawImage(Tileset, (x << 4), (y << 4), New Rectangle(tilex, tiley, 16, 16), GraphicsUnit.Pixel)
            Next x
        Next y
        Dim lb, ub As Integer
        Dim Mob As MapCharacter
        With MapObjects
            lb = .GetLowerBound(0) : ub = .GetUpperBound(0)
            For i As Integer = lb To ub
                Mob = MapObjects(i)
                GFX.DrawImage(Mob.MyPic, New Rectangle((Mob.XLocation << 4), (Mob.YLocation << 4), 16, 16), Mob.FramesToSkip(False), 0, Mob.MyPicFrWidth, Mob.MyPic.Height, GraphicsUnit.Pixel)
                Mob = Nothing
            Next i
        End With
    End Sub
    ''' <summary>
    ''' Redraws the clamped 3x3 block around the tile in 16-pixel cells.
    ''' </summary>
    Public Sub DrawMap16(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal RedrawAtTile As TileLocation)
        Dim x, y, p, q As Integer
        Dim ym, xm As Integer
        Dim tiley, tilex As Integer
        Dim TileData As Short
        p = Math.Max((RedrawAtTile.TX - 1), 0)
        y = Math.Max((RedrawAtTile.TY - 1), 0)
        x = Math.Min((RedrawAtTile.TX + 1), Me.FinalColumn)
        q = Math.Min((RedrawAtTile.TY + 1), Me.FinalRow)
        For j As Integer = y To q
            For i As Integer = p To x
                TileData = mTiles(i, j).Data
                ym = (TileData >> 4)
                tiley = TileSize.Height * ym
                xm = TileData And 15
                tilex = TileSize.Width * xm
                GFX.DrawImage(Tileset, (i << 4), (j << 4), New Rectangle(tilex, tiley, 16, 16), GraphicsUnit.Pixel)
            Next i
        Next j
    End Sub
    ''' <summary>
    ''' Redraws, in tiles, the same area that GetCloseRectangle(TL, Moved) returns in pixels: the
    ''' tile, its neighbour opposite the move, and the row above both. For example, Down at (5, 5)
    ''' redraws column 5 and rows 3..5. An unmatched Direction redraws only tile (0, 0).
    ''' </summary>
    Public Sub DrawMap16(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal RedrawAtTile As TileLocation, ByVal CursorMoved As Direction)
        Dim x, y, p, q As Integer
        Dim ym, xm As Integer
        Dim tiley, tilex As Integer
        Dim TileData As Short
        If CursorMoved = Direction.Down_Direction Then
            p = Math.Max(RedrawAtTile.TX, 0)
            y = Math.Max(RedrawAtTile.TY - 2, 0)
            x = Math.Min(RedrawAtTile.TX, Me.FinalColumn)
            q = Math.Min(RedrawAtTile.TY, Me.FinalRow)
        ElseIf CursorMoved = Direction.Left_Direction Then
            p = Math.Max(RedrawAtTile.TX, 0)
            y = Math.Max(RedrawAtTile.TY - 1, 0)
            x = Math.Min(RedrawAtTile.TX + 1, Me.FinalColumn)
            q = Math.Min(RedrawAtTile.TY, Me.FinalRow)
        ElseIf CursorMoved = Direction.Right_Direction Then
            p = Math.Max(RedrawAtTile.TX - 1, 0)
            y = Math.Max(RedrawAtTile.TY - 1, 0)
            x = Math.Min(RedrawAtTile.TX, Me.FinalColumn)
            q = Math.Min(RedrawAtTile.TY, Me.FinalRow)
        ElseIf CursorMoved = Direction.Up_Direction Then
            p = Math.Max(RedrawAtTile.TX, 0)
            y = Math.Max(RedrawAtTile.TY - 1, 0)
            x = Math.Min(RedrawAtTile.TX, Me.FinalColumn)
            q = Math.Min(RedrawAtTile.TY + 1, Me.FinalRow)
        End If
        For j As Integer = y To q
            For i As Integer = p To x
                TileData = mTiles(i, j).Data
                ym = (TileData >> 4)
                tiley = TileSize.Height * ym
                xm = TileData And 15
                tilex = TileSize.Width * xm
                GFX.DrawImage(Tileset, (i << 4), (j << 4), New Rectangle(tilex, tiley, 16, 16), GraphicsUnit.Pixel)
            Next i
        Next j
    End Sub
    ''' <summary>
    ''' Copies the cursor's Data into the grid at the cursor's location. Nothing is redrawn, so that
    ''' tile shows the old value until one of the draw methods covers it.
    ''' </summary>
    Public Sub PlaceCursorData()
        mTiles(Indicator.XLocation, Indicator.YLocation).Data = Indicator.Data
    End Sub
#End Region
#Region "Drawing Graphics on Map"
    ''' <summary>Draws a bitmap upon the graphics according to the tile location</summary>
    ''' <param name="GFX">The graphics object upon which this method is drawing. The bitmap will be drawn on it</param>
    ''' <param name="Bmp">The bitmap to be drawn on the graphics object.</param>
    ''' <param name="TileLoc">The tile location at which the bitmap will be drawn (represented by the point).</param>
    Public Sub DrawOnMap(ByRef GFX As Graphics, ByRef Bmp As Bitmap, ByVal TileLoc As TileLocation)
        ' Positions the bitmap by TileSize rather than FinalTileSize, so it lines up with
        ' DrawMap's cells only when the two sizes are equal.
        Dim XLoc As Integer = TileLoc.TX * TileSize.Width
        Dim YLoc As Integer = TileLoc.TY * TileSize.Height
        GFX.DrawImage(Bmp, XLoc, YLoc)
    End Sub
    Public Sub DrawOnMap(ByRef GFX As Graphics, ByRef Bmp As Bitmap, ByVal TileLoc As TileLocation, ByVal InSet As Size)
        ' The inset shifts the bitmap up and left. For example, with 16-pixel tiles, tile (3, 4)
        ' and InSet (0, 8), the bitmap is placed at (48, 56), so a 24-pixel-tall image ends at y
        ' 80, the bottom of row 4.
        Dim XLoc As Integer = (TileLoc.TX * TileSize.Width) - InSet.Width
        Dim YLoc As Integer = (TileLoc.TY * TileSize.Height) - InSet.Height
        GFX.DrawImage(Bmp, XLoc, YLoc)
    End Sub
    Public Sub DrawOnMap(ByRef GFX As Graphics, ByRef Bmp As Bitmap, ByVal TileLoc As TileLocation, ByVal VerticalInset As Integer)
        ' Shifts upward only; the horizontal position is the tile's left edge.
        Dim XLoc As Integer = (TileLoc.TX * TileSize.Width)
        Dim YLoc As Integer = (TileLoc.TY * TileSize.Height) - VerticalInset
        GFX.DrawImage(Bmp, XLoc, YLoc)
    End Sub
    ''' <summary>
    ''' Draws the tileset cell for the cursor's Data at the cursor's location, using the same
    ''' index-to-cell mapping and scaling as DrawMap.
    ''' </summary>
    Public Sub DrawOnMap(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal Emblem As MapCursor)
        Dim tilex, tiley As Integer
        Dim xpix, ypix As Integer
        Dim tiley_base As Integer = Tileset.Width \ TileSize.Width
        xpix = Emblem.XLocation * TileSize.Width
        ypix = Emblem.YLocation * TileSize.Height
        Dim ym As Integer = Emblem.Data \ tiley_base
        tiley = TileSize.Height * ym
        Dim xm As Integer = Emblem.Data Mod tiley_base
        tilex = TileSize.Width * xm
        GFX.DrawImage(Tileset, New Rectangle(New Point(FinalTileSize.Width * Emblem.XLocation, FinalTileSize.Height * Emblem.YLocation), FinalTileSize), tilex, tiley, TileSize.Width, TileSize.Height, GraphicsUnit.Pixel)
    End Sub
    ''' <summary>Draws a set of cursors upon the map.</summary>
    ''' <param name="GFX">The graphics object upon which this method is drawing.</param>
    ''' <param name="Tileset">The bitmap representing the tileset of tiles and which tile to draw.</param>
    ''' <param name="Emblems">The collection of cursors to be drawn.</param>
    ''' <remarks>If you only one to draw twenty tiles for a frame, this is suitable.  If you want to draw two hundred, consider putting the tiles on a matrix and drawing that (after you draw the original map).</remarks>
    Public Sub DrawOnMap(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal Emblems As MapCursorSet)
        ' Draws the cursors in index order, so later entries cover earlier ones where they share a
        ' tile.
        Dim tilex, tiley As Integer
        Dim xpix, ypix As Integer
        Dim tiley_base As Integer = Tileset.Width \ TileSize.Width
        Dim Emblem As MapCursor
        For i As Integer = 0 To Emblems.Count - 1
            Emblem = Emblems(i, False)
            xpix = Emblem.XLocation * TileSize.Width
            ypix = Emblem.YLocation * TileSize.Height
            Dim ym As Integer = Emblem.Data \ tiley_base
            tiley = TileSize.Height * ym
            Dim xm As Integer = Emblem.Data Mod tiley_base
            tilex = TileSize.Width * xm
            GFX.DrawImage(Tileset, New Rectangle(New Point(FinalTileSize.Width * Emblem.XLocation, FinalTileSize.Height * Emblem.YLocation), FinalTileSize), tilex, tiley, TileSize.Width, TileSize.Height, GraphicsUnit.Pixel)
        Next i
    End Sub
    Public Sub DrawOnMap16(ByRef GFX As Graphics, ByRef Bmp As Bitmap, ByVal TileLoc As TileLocation)
        ' The 16-pixel counterpart of DrawOnMap: a shift by 4 multiplies by 16.
        Dim XLoc As Integer = (TileLoc.TX << 4)
        Dim YLoc As Integer = (TileLoc.TY << 4)
        GFX.DrawImage(Bmp, XLoc, YLoc)
    End Sub
    Public Sub DrawOnMap16(ByRef GFX As Graphics, ByRef Bmp As Bitmap, ByVal TileLoc As TileLocation, ByVal InSet As Size)
        ' Subtracts the inset after converting to 16-pixel cells, shifting the bitmap up and left.
        Dim XLoc As Integer = (TileLoc.TX << 4) - InSet.Width
        Dim YLoc As Integer = (TileLoc.TY << 4) - InSet.Height
        GFX.DrawImage(Bmp, XLoc, YLoc)
    End Sub
    Public Sub DrawOnMap16(ByRef GFX As Graphics, ByRef Bmp As Bitmap, ByVal TileLoc As TileLocation, ByVal VerticalInset As Integer)
        ' Moves the bitmap upward by VerticalInset from the 16-pixel cell's top edge.
        Dim XLoc As Integer = (TileLoc.TX << 4)
        Dim YLoc As Integer = (TileLoc.TY << 4) - VerticalInset
        GFX.DrawImage(Bmp, XLoc, YLoc)
    End Sub
    ''' <summary>
    ''' Draws the cursor's Data as a 16x16 tileset cell into the cursor's 16-pixel cell, using the
    ''' high bits for the row and the low four for the column.
    ''' </summary>
    Public Sub DrawOnMap16(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal Emblem As MapCursor)
        Dim tilex, tiley As Integer
        Dim xpix, ypix As Integer
        xpix = (Emblem.XLocation << 4)
        ypix = (Emblem.YLocation << 4)
        ' Data >> 4 selects the tileset row and Data And 15 the column, as in DrawMap16.
        tiley = TileSize.Height * CShort(Emblem.Data >> 4)
        tilex = TileSize.Width * (Emblem.Data And 15)
        GFX.DrawImage(Tileset, (Emblem.XLocation << 4), (Emblem.YLocation << 4), New Rectangle(tilex, tiley, 16, 16), GraphicsUnit.Pixel)
    End Sub
    ''' <summary>Draws a set of cursors upon the map.</summary>
    ''' <param name="GFX">The graphics object upon which this method is drawing.</param>
    ''' <param name="Tileset">The bitmap representing the tileset of tiles and which tile to draw.</param>
    ''' <param name="Emblems">The collection of cursors to be drawn.</param>
    ''' <remarks>If you only one to draw twenty tiles for a frame, this is suitable.  If you want to draw two hundred, consider putting the tiles on a matrix and drawing that (after you draw the original map).</remarks>
    Public Sub DrawOnMap16(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal Emblems As MapCursorSet)
        Dim tilex, tiley As Integer
        Dim xpix, ypix As Integer
        Dim Emblem As MapCursor
        ' Draws every cursor in the set in index order into 16-pixel cells.
        For i As Integer = 0 To Emblems.Count - 1
            Emblem = Emblems(i, False)
            xpix = (Emblem.XLocation << 4)
            ypix = (Emblem.YLocation << 4)
            tiley = TileSize.Height * CShort(Emblem.Data >> 4)
            tilex = TileSize.Width * (Emblem.Data And 15)
            GFX.DrawImage(Tileset, (Emblem.XLocation << 4), (Emblem.YLocation << 4), New Rectangle(tilex, tiley, 16, 16), GraphicsUnit.Pixel)
        Next i
    End Sub
    ''' <summary>
    ''' Scans the whole grid and redraws only the cells whose value equals TData; all other cells
    ''' are left as they are on the surface.
    ''' </summary>
    Public Sub DrawSpecificTileOfMap16(ByRef GFX As Graphics, ByRef Tileset As Bitmap, ByVal TData As Short)
        Dim x, y As Integer
        Dim ym, xm As Integer
        Dim tiley, tilex As Integer
        Dim TileData As Short
        For y = 0 To HeightE
            For x = 0 To WidthE
                TileData = mTiles(x, y).Data
                If TileData = TData Then
                    ym = (TileData >> 4)
                    tiley = TileSize.Height * ym 'Height of each tile
                    xm = TileData And 15
                    tilex = TileSize.Width * xm
                    'Drawing the area
                    GFX.DrawImage(Tileset, (x << 4), (y << 4), New Rectangle(tilex, tiley, 16, 16), GraphicsUnit.Pixel)
                End If
            Next x
        Next y
    End Sub
#End Region
#Region "Shifting of the Map"
    ''' <summary>
    ''' For Left, each row's last cell receives the value from column 0 before columns 0..WidthE-1
    ''' are filled with the cursor's Data. This order matters, because filling first would overwrite
    ''' column 0 before it is copied. For example, row [a,b,c,d] with fill f becomes [f,f,f,a];
    ''' Right gives [d,f,f,f]. Up and Down do the same along columns. A one-column grid is left
    ''' unchanged by Left and Right.
    ''' </summary>
    Public Sub ShiftToCleanMap(ByVal F As Direction)
        Dim x, y As Integer
        If F = Direction.Left_Direction Then
            For y = 0 To HeightE
                mTiles(WidthE, y).Data = mTiles(0, y).Data
                For x = 0 To (WidthE - 1)
                    mTiles(x, y).Data = Indicator.Data
                Next x
            Next y
        ElseIf F = Direction.Up_Direction Then
            For x = 0 To WidthE
                mTiles(x, HeightE).Data = mTiles(x, 0).Data
                For y = 0 To (HeightE - 1)
                    mTiles(x, y).Data = Indicator.Data
                Next y
            Next x
        ElseIf F = Direction.Right_Direction Then
            For y = 0 To HeightE
                mTiles(0, y).Data = Me.mTiles(WidthE, y).Data
                For x = 1 To WidthE
                    mTiles(x, y).Data = Indicator.Data
                Next x
            Next y
        ElseIf F = Direction.Down_Direction Then
            For x = 0 To WidthE
                mTiles(x, 0).Data = mTiles(x, HeightE).Data
                For y = 1 To HeightE
                    mTiles(x, y).Data = Indicator.Data
                Next y
            Next x
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Writes Wide*High Int16 values row by row, little-endian, giving a file of 2*Wide*High bytes.
    ''' FileMode.Create replaces any existing file. No dimensions are stored, so FillMap must be
    ''' called on a grid of the same size to read the file back.
    ''' </summary>
    Public Sub MapToFile(ByVal Filename As String)
        Dim x, y As Integer
        Dim FILE As New FileStream(Filename, FileMode.Create)
        Dim mWriter As New BinaryWriter(FILE)
        For y = 0 To HeightE
            For x = 0 To WidthE
                mWriter.Write(mTiles(x, y).Data)
            Next x
        Next y
        ' Closing the writer flushes buffered data and also closes the stream, so the FileStream's
        ' own Close has nothing left to do.
        mWriter.Close()
        FILE.Close()
    End Sub
    Public Function TileFromPoint(ByVal X1 As Integer, ByVal Y1 As Integer) As BackgroundTile
        ' Integer division truncates toward zero, so small negative coordinates such as -5 still
        ' give index 0 and return tile 0. Points past the last column or row return Nothing.
        Dim x As Integer = X1 \ FinalTileSize.Width
        Dim y As Integer = Y1 \ FinalTileSize.Height
        If x >= 0 AndAlso x <= FinalColumn AndAlso y >= 0 AndAlso y <= FinalRow Then
            Return mTiles(x, y)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Steps from the tile under (X1, Y1) toward the tile under (X2, Y2), crossing one grid line
    ''' per step and collecting each tile it leaves. Both points must be on the map, because a
    ''' Nothing from TileFromPoint makes the loop's Tilelocation access throw. For example, with
    ''' 16-pixel tiles, (4, 4) to (40, 10) has slope 1/6: the first step reaches x 16 (y 6), the
    ''' next reaches x 32 (y 8.67), which is in the destination tile, so the list is tiles (0, 0)
    ''' and (1, 0).
    ''' </summary>
    Public Function GetTilesOfLine(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single, ByVal RemoveEndPoints As Boolean) As BackgroundTile()
        Dim L As New Collections.ArrayList(40)
        Dim Tempx, Tempy As Single
        Dim lineCurr As BackgroundTile = TileFromPoint(CInt(X1), CInt(Y1))
        Dim LnDest As BackgroundTile = TileFromPoint(CInt(X2), CInt(Y2))
        ' A vertical line gives an infinite slope. The comparison below then always picks the
        ' horizontal-grid-line step, and X changes by Tempy/slope, which is 0. Identical points
        ' give the same start and end tile, so the loop never runs.
        Dim slope As Single = (Y2 - Y1) / (X2 - X1)
        Dim TmpX As Single = X1 : Dim TmpY As Single = Y1
        If X2 >= X1 Then
            While Not (lineCurr.Tilelocation.Equals(LnDest.Tilelocation))
                L.Add(lineCurr)
                ' Tempx is the distance to the next vertical grid line to the right, and Tempy the
                ' signed distance to the next horizontal line in the direction of travel. When a
                ' point sits exactly on a line, moving upward goes a full tile height.
                Tempx = FinalTileSize.Width - FloatMod(TmpX, FinalTileSize.Width)
                If slope < 0 Then
                    Tempy = -FloatMod(TmpY, FinalTileSize.Height)
                    If Tempy = 0 Then Tempy = -FinalTileSize.Height
                Else
                    Tempy = FinalTileSize.Height - FloatMod(TmpY, FinalTileSize.Height)
                End If
                ' Whichever grid line the line reaches first decides the step: it lands on that
                ' line and the other coordinate moves along the slope.
                If (Math.Abs(slope * Tempx) > Math.Abs(Tempy)) Then
                    TmpY += Tempy : TmpX += Tempy / slope
                Else
                    TmpX += Tempx : TmpY += Tempx * slope
                End If
                ' A point exactly on a horizontal line belongs to the tile below by integer
                ' division. When moving upward, the point is sampled half a tile higher so that
                ' the tile just entered is picked.
                If slope < 0 AndAlso FloatMod(TmpY, FinalTileSize.Height) = 0 Then
                    lineCurr = TileFromPoint(CInt(TmpX), CInt(TmpY - FinalTileSize.Height / 2))
                Else
                    lineCurr = TileFromPoint(CInt(TmpX), CInt(TmpY))
                End If
            End While
        Else
            While Not (lineCurr.Tilelocation.Equals(LnDest.Tilelocation))
                L.Add(lineCurr)
                ' Moving left, Tempx is the distance back to the previous vertical line. A point
                ' already on a line moves a full tile width.
                Tempx = FloatMod(TmpX, FinalTileSize.Width)
                If Tempx = 0 Then Tempx = FinalTileSize.Width
                If slope > 0 Then
                    Tempy = -FloatMod(TmpY, FinalTileSize.Height)
                    If Tempy = 0 Then Tempy = -FinalTileSize.Height
                Else
                    Tempy = FinalTileSize.Height - FloatMod(TmpY, FinalTileSize.Height)
                End If
                If (Math.Abs(slope * Tempx) > Math.Abs(Tempy)) Then
                    TmpY += Tempy : TmpX += Tempy / slope
                Else
                    ' Subtracted because X decreases in this branch; Y follows the slope by the
                    ' same horizontal distance.
                    TmpX -= Tempx : TmpY -= Tempx * slope
                End If
                If slope > 0 AndAlso FloatMod(TmpY, FinalTileSize.Height) = 0 Then
                    ' When sitting exactly on a vertical or horizontal line while moving left or
                    ' up, the sample point is pulled half a tile back so that the tile just
                    ' entered is picked, not the one just left.
                    If FloatMod(TmpX, FinalTileSize.Width) = 0 Then
                        lineCurr = TileFromPoint(CInt(TmpX - FinalTileSize.Width / 2), CInt(TmpY - FinalTileSize.Height / 2))
                    Else
                        lineCurr = TileFromPoint(CInt(TmpX), CInt(TmpY - FinalTileSize.Height / 2))
                    End If
                Else
                    If FloatMod(TmpX, FinalTileSize.Width) = 0 Then
                        lineCurr = TileFromPoint(CInt(TmpX - FinalTileSize.Width / 2), CInt(TmpY))
                    Else
                        lineCurr = TileFromPoint(CInt(TmpX), CInt(TmpY))
                    End If
                End If
            End While
        End If
        ' The destination is never added, so only the start tile, the first entry, is left to drop.
        If RemoveEndPoints AndAlso L.Count > 0 Then L.RemoveAt(0)
        ' lineCurr is the destination tile here, so its runtime type becomes the element type.
        ' When the start and end share a tile, the result is an empty array.
        Dim arr As Array = L.ToArray(lineCurr.GetType)
        Return CType(arr, BackgroundTile())
    End Function
    Public Function GetTLMidPoint(ByVal TL As TileLocation) As Drawing.Point
        ' Centre of the tile in destination pixels; >>1 halves the size. For example, with
        ' 16-pixel tiles, tile (3, 4) gives (56, 72).
        Dim pt As New Point( _
        CInt((TL.TX * FinalTileSize.Width) + (FinalTileSize.Width >> 1)), _
            CInt((TL.TY * FinalTileSize.Height) + (FinalTileSize.Height >> 1)))
        Return pt
    End Function
    ''' <summary>
    ''' Second default overload: indexing with a cursor reads the tile under that cursor.
    ''' </summary>
    Default Public ReadOnly Property TileData(ByVal MC As MapCursor) As Short
        Get
            Return mTiles(MC.XLocation, MC.YLocation).Data
        End Get
    End Property
    ''' <summary>
    ''' Floor-based remainder that stays in [0, Divisor) for a positive divisor even when the
    ''' dividend is negative, unlike VB's Mod. For example, -4 with divisor 16 gives (-0.25 + 1) *
    ''' 16 = 12.
    ''' </summary>
    Private Function FloatMod(ByVal Dividend As Single, ByVal Divisor As Single) As Single
        Return CSng((((Dividend / Divisor) - (Math.Floor(Dividend / Divisor))) * Divisor))
    End Function
End Class
End Namespace
