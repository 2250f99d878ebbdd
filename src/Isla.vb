Option Explicit On 

Imports Microsoft.DirectX.AudioVideoPlayback
Imports System.Threading
Namespace Island
Partial Public Class Isla
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment on the UI thread.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        ' Blocks until the form closes.
        System.Windows.Forms.Application.Run(New Isla)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only on an explicit Dispose. The base class is always disposed.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' An interval of 55 ms is about 18 ticks a second.
    ''' </summary>
    Friend WithEvents Clock As System.Windows.Forms.Timer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.Clock = New System.Windows.Forms.Timer(components)
        '
        'Clock
        '
        Me.Clock.Interval = 55
        '
        'Isla
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(200, 197)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Isla"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen

    End Sub

#End Region

#Region "Drawing Buffers, Colors, Brushes, and Pens"

    ' Non Map-scrolling buffers
    Dim Backup As Bitmap, GFX As Graphics, FormGFX As Graphics
    ' Map-scrolling buffers
    Dim MapPic As Bitmap, MapGFX As Graphics
    Dim Ia As System.Drawing.Imaging.ImageAttributes
    Dim Wkptmatrix As System.Drawing.Imaging.ColorMatrix, _
      Defmatrix As System.Drawing.Imaging.ColorMatrix, _
      Blockmatrix As System.Drawing.Imaging.ColorMatrix, _
      Quickmatrix As System.Drawing.Imaging.ColorMatrix
    Dim Darkener As System.Drawing.SolidBrush
    Dim MetallicBrush As System.Drawing.Drawing2D.LinearGradientBrush, _
    SkyBrush As System.Drawing.Drawing2D.LinearGradientBrush
    Dim HighlightPen As System.Drawing.Pen
    Dim SelBrsh As System.Drawing.SolidBrush, _
        NABrsh As System.Drawing.SolidBrush, _
        NASelBrsh As System.Drawing.SolidBrush, _
        ImptBrsh As System.Drawing.SolidBrush
    Dim DfltBrsh As System.Drawing.SolidBrush
    Dim BorderOne As System.Drawing.Color
    Dim BorderTwo As System.Drawing.Color, _
        WindowOne As System.Drawing.Color, _
        WindowTwo As System.Drawing.Color
#End Region

#Region "Image Bitmap Objects & System-Wide Basic Objects"

    ' Respective frame
    Dim Guardian As Bitmap, Logo As Bitmap, Globepic As Bitmap
    ' Respective sprites
    Dim Tileset As Bitmap, Sprites As Bitmap, NPCs As Bitmap, Monsters As Bitmap
    ' Fighting figures
    Dim FightMonsters As Bitmap, AttackPicture As Bitmap
    ' Fighting status
    Dim Arrow As Bitmap, Numerals As Bitmap, Animations As Bitmap, Stati As Bitmap
    Dim ExclamationMark As Bitmap
    ' Path with path info
    Dim SoundPath As String, MusicPath As String
    ' Center point
    Dim CenterPoint As Point
    ' Dice holder
    Dim Ri As System.Random
    ' Sound and music player
    Dim Boombox As Sonic2

#End Region

#Region "Screen Dimensions and Limits"

    ' Size of non-map-scrolling screen VGA-style
    Private Const TILESX As Integer = 35, TILESY As Integer = 27
    ''' <summary>
    ''' 35 by 27 tiles of 16 pixels each gives 560 by 432 pixels. The half sizes below are 280 by
    ''' 216.
    ''' </summary>
    Private Const FULLWIDTH As Integer = 560, FULLHEIGHT As Integer = 432
    ' Size of map-scrolling screen VGA-style
    Private Const HALFWIDTH As Integer = FULLWIDTH \ 2, HALFHEIGHT As Integer = FULLHEIGHT \ 2
    Private Const ITEMWINDEXIT As Integer = 5
    ' Designation of team sizes
    Private Const GOODTEAMMAXSIZE As Integer = 4, GOODTEAMMAXSIZEEX As Integer = GOODTEAMMAXSIZE - 1, ENEMYTEAMBEGIN As Integer = 5
    ' Max battle team size
    Private Const BATTLESIZE As Integer = 10, BATTLESIZEEX As Integer = BATTLESIZE - 1

#End Region

#Region "Critical Game Constants"

    ' Base recoveries of food items
    Private Const HRATIONRECOVER As Integer = 200, _
            BRATIONRECOVER As Integer = 500, _
            MRATIONRECOVER As Integer = 1200, _
            PRATIONRECOVER As Integer = 5000
    ' Retreat modifiers
    Private Const RUNSUCCESS As Integer = 1, RUNFAILED As Integer = 2, RUNCANNOT As Integer = 3, _
                  RUNPROMPTSPEED As Integer = 30
    ' Number of chests
    Private Const NUMCHESTS As Integer = 1024, _
            NUMEVENTS As Integer = 256, _
            FIRSTENEMYIDNUM As Integer = 15, _
            LASTENEMYIDNUM As Integer = 37
    Private Const SAVEPT As Short = 42

#End Region

#Region "Parameters Determining Item Length (pixels) and Animation Length"

    ' Number of items are displayed at any one time
    Private Const INVDISPSIZE As Integer = 10
    ' Animation cycle indices
    Private Const ATKANIMLENGTH As Integer = 12, _
          SKLANIMLENGTH As Integer = 100
    ' Critical cycle indices
    Private Const DCL As Integer = 5, CRITICALLENGTH As Integer = 20

#End Region

#Region "Battle Essentials"

#Region "System-Wide Global Variables"

#Region "Enumeration of Mode of Display and Draw"

    Private MyMode As Dispmode
    ' Color the screen at night
    Private NightBrush As System.Drawing.SolidBrush

#End Region

#Region "Long-Term System Variables"

    ' ** Message Globals
    Private Caption As String()
    Private LastCharacterShown As Integer
    ' Message Flag
    Private IsPrompt As Boolean
    ' Win\lose Condition or Accept\decline Condition
    Private PromptOK As Boolean

#End Region

#Region "Global Navigation Command Variables"

    ' ** User-Defined Keys
    ' Up, Down, Left, Right, Program-Defined Control Key
    Private DirKeys As Boolean()
    ' ** Pick Mode Globals
    ' Entire-Menu condition index
    Private MnSelIndex As Integer
    ' Submenu condition index
    Private SubMnSelIndex As Integer
    Private AttackSelMenu As Integer

#End Region

#Region "Global Array Definitions and Packaging"

    Private SkillToUse As Skills
    Private ItemWindowRightPanel As Integer
    ' Item to use
    Private ItemToUse As InvItemTypes
    Private RightPanelActive As Boolean
    Private Invoffset As Integer
    ' Item names and merchandise to sell
    Private ItemNames As String(), MerchandiseList As InvItemTypes()
    ' Currently visiting site
    Private CurrentSite As String
    Private Enemies As ArrayList
    ' Rectangular position of enemies
    Private Monstrects As Rectangle(), Damages(9) As SplashText
    ' Animation cycle and cycle type
    Private AnimCycle As Integer, AnimType As Skills
    ' Battlers array for speed
    Private Speedlist As Integer()

#End Region

#Region "Fighter Creation and Watch-over Variables"

    Private WithEvents Battlers As FighterArray

#End Region

#Region "Victory Condition Status"

    ' Victory condition
    Private Victory As Boolean
    ' Team sizes
    Private GoodTeamSize As Integer, EnemyTeamSize As Integer
    ' Sources of attack starting point, ending point, and moving point
    Private CurSource As Integer, CurIndex As Integer, CurTarget As Integer, LastTarget As Integer
    Private HitTarget As Boolean
    ' Runaway condition
    Private RunningState As Integer
    ' How long the running condition has been played
    Private RSCounter As Integer
    ' Exp and gold won
    Private AccumExp As Integer, AccumGold As Integer
    ' Combat music
    Private Mapmusic As String, BattlersHaveLoopd As Boolean

#End Region

#Region "Global Graphics Variable String"

    ' Background
    Private Skypic As Bitmap, Landpic As Bitmap

#End Region

#End Region

#End Region

#Region "Universally Critical Global Variables and Buffers"


#Region "Maps and Event Objects"

    ' Fighting place holder, Event Number, counter
    Private FightingWith As Island.TileBasisFormat.MapCursor, ActiveEvent As Integer, EventCounter As Integer
    ' Async Thread
    Private th As System.Threading.Thread
    Private Filename As String
    Private PromptScreen As Integer, LoadPrompt As Boolean
    ' Where we are in the game
    Private Self As Island.TileBasisFormat.MapCursor, MapID As Integer
    Private Walk As Integer, Run As Integer
    ' Tiles blocked for the party and for NPCs
    Private Blocked As Short(), BlockedforNPCs As Short()
    Private EventBin As Island.TileBasisFormat.MapCursorSet
    Private Map As Island.TileBasisFormat.MapGrid

#End Region

#Region "Game-play Data"

    ' Stuff opened, gotten, treasure: bit sequence
    Private Chests As BitArray, EventFlags As BitArray
    ''' <summary>
    ''' Figh(3) holds four fighters, indices 0 to 3, matching GOODTEAMMAXSIZE.
    ''' </summary>
    Private Mystuff As Inventory, IsNight As Boolean, StartTime As Date, Figh(3) As Fighter, Friends As ArrayList
    ' Battlers in each other's way
    Private WithEvents Occupants As TileBasisFormat.MapCursorSet
    ' Keeps track of progress
    Private Progress As Integer, Musicpos As Double
    ' Frame counters of FadeMap and the battle's closing screens, FadeMap's target tile
    Private FadeFramesPassed As Integer, VictoryFramesPassed As Integer, DefeatFramesPassed As Integer, ReturnFramesPassed As Integer
    Private LinkedTile As Island.TileBasisFormat.TileLocation
    ' Width of the skill name shown, and a line's slope and intercept for skill animations
    Private TextLen As Single, SlopeIntercept As Double()

#End Region

#End Region

#Region "Initialization"

    ''' <summary>
    ''' Steps run in order: buffers, then client size, then gradients, then pictures, then the map.
    ''' The brushes and map drawing depend on what comes before them.
    ''' </summary>
    Private Sub Isla_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Power II: The Island"
        Backup = New Bitmap(FULLWIDTH, FULLHEIGHT)
        ' Scene drawing goes to Backup through GFX. FormGFX draws straight onto the window.
        GFX = Graphics.FromImage(Backup)
        ' Resizes the client area to the 560 by 432 backup, whatever size InitializeComponent set.
        ClientSize = Backup.Size
        FormGFX = Me.CreateGraphics()
        ' The centre of the 560 by 432 buffer, that is (280, 216).
        Me.CenterPoint = New Point(HALFWIDTH, HALFHEIGHT)
        MapPic = New Bitmap(FULLWIDTH, FULLHEIGHT)
        MapGFX = Graphics.FromImage(MapPic)
        Ia = New System.Drawing.Imaging.ImageAttributes
        Wkptmatrix = New System.Drawing.Imaging.ColorMatrix
        ' A ColorMatrix starts as identity. Matrix33 scales alpha, so images drawn through Ia with
        ' this matrix come out at 90% opacity.
        Wkptmatrix.Matrix33 = 0.9F
        Defmatrix = New System.Drawing.Imaging.ColorMatrix
        ' Scales green by 1.2 and blue by 1.4. GDI+ clamps at 255, so a blue of 200 becomes 255,
        ' not 280.
        Defmatrix.Matrix11 = 1.2F
        Defmatrix.Matrix22 = 1.4F
        Blockmatrix = New System.Drawing.Imaging.ColorMatrix
        ' Scales red by 1.2 and green by 1.4.
        Blockmatrix.Matrix00 = 1.2F
        Blockmatrix.Matrix11 = 1.4F
        Quickmatrix = New System.Drawing.Imaging.ColorMatrix
        ' Scales blue by 1.5.
        Quickmatrix.Matrix22 = 1.5F
        ' Both gradients span ClientRectangle, so they must be built after ClientSize is set from
        ' Backup. Moved earlier, they would span the designer's client size instead.
        MetallicBrush = New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, Color.LightSlateGray, Color.WhiteSmoke, System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
        SkyBrush = New System.Drawing.Drawing2D.LinearGradientBrush(Me.ClientRectangle, Color.SteelBlue, Color.Cyan, System.Drawing.Drawing2D.LinearGradientMode.Vertical)
        Darkener = New SolidBrush(Color.Black)
        ' Alpha 128 lets about half of the map show through the night tint.
        NightBrush = New SolidBrush(Color.FromArgb(128, 0, 32, 50))
        ' The pen paints with SkyBrush, so it must be created after it.
        HighlightPen = New Pen(SkyBrush, 4.0F)
        Boombox = New Sonic2
        ' A Windows Forms timer raises Tick through the message loop on this thread, so no tick
        ' runs before Load returns.
        Clock.Enabled = True
        Ri = New System.Random
        ' Pictures and saves are named relative to the current directory, so it is set to the
        ' program's folder, whatever folder the game was started from.
        Environment.CurrentDirectory = Application.StartupPath
        ' Must run before Map.DrawMap, which draws from Tileset.
        Loadpictures()
        Me.Self = New Island.TileBasisFormat.MapCursor(2, 1, 0, New Rectangle(0, 0, TILESX, TILESY))
        Self.Heading = Island.TileBasisFormat.Direction.Down_Direction
        Occupants = New Island.TileBasisFormat.MapCursorSet
        ' The party's own cursor is the first entry in Occupants.
        Occupants.Add(Self)
        EventBin = New Island.TileBasisFormat.MapCursorSet
        SetBlocked()
        ' Upper bound 4 gives five flags, 0 to 4: up, down, left, right and the control key.
        DirKeys = New Boolean(4) {}
        Caption = Nothing
        IsNight = False
        Progress = 0
        MapID = 0
        LoadMap(MapID)
        Map.DrawMap(MapGFX, Tileset)
        PresentMap()
        MyMode = Dispmode.SplashScreen
        ' One bit per chest, indices 0 to 1023. All start False.
        Chests = New BitArray(NUMCHESTS, False)
        ' One bit per event, indices 0 to 255. All start False.
        EventFlags = New BitArray(NUMEVENTS, False)
        Mystuff = New Inventory
        ' GetNames returns names ordered by underlying value. ItemNames(CInt(item)) matches only
        ' while the enum values run 0, 1, 2 and so on with no gaps.
        ItemNames = [Enum].GetNames(InvItemTypes.NoItem.GetType())
        StartTime = Now
        CurrentSite = "Antemano, Beregen"
        LoadBattlerInfos()
        ' Mystuff must already exist here. The game starts with one H_Ration.
        Mystuff.Add(New InvItemSlot(InvItemTypes.H_Ration, 1))
        Filename = ""
        BorderOne = Color.SteelBlue
        BorderTwo = Color.Cyan
        WindowOne = Color.FromArgb(120, 135, 150)
        WindowTwo = Color.WhiteSmoke
        DfltBrsh = New SolidBrush(Color.Black)
        SelBrsh = New SolidBrush(Color.FromArgb(255, 60, 0))
        NABrsh = New SolidBrush(Color.FromArgb(190, 190, 190))
        NASelBrsh = New SolidBrush(Color.FromArgb(120, 120, 180))
        ImptBrsh = New SolidBrush(Color.FromArgb(120, 120, 0))
    End Sub

    Private Sub SetBlocked()
        ' Kept in ascending order. BlockedforNPCs below holds every entry here plus 45, 170, 184
        ' to 187 and 223. The party can cross those tiles but NPCs cannot.
        Me.Blocked = New Short() {1, 2, 3, 4, 8, 12, 15, 16, 17, 19, _
            20, 22, 24, 25, 26, 27, 28, 31, 34, 36, _
            37, 38, 39, 46, 56, 57, 58, 60, 61, 63, _
            64, 65, 66, 67, 68, 69, 70, 72, 74, 75, _
            76, 77, 78, 79, 80, 81, 82, 83, 84, 85, _
            86, 87, 88, 89, 90, 91, 92, 93, 94, 95, _
            96, 97, 98, 99, 100, 101, 102, 103, 104, 105, _
            106, 121, 122, 123, 124, 125, 126, 127, 128, 129, _
            133, 134, 160, 161, 162, 163, 164, 165, 166, 167, _
            168, 169, 173, 174, 175, 180, 181, 188, 189, 191, _
            192, 193, 194, 195, 199, 200, 201, 202, 204, 205, _
            206, 207, 208, 209, 210, 211, 213, 214, 215, 216, _
            217, 218, 219, 220, 221, 222, 234, 235, 236, 237, _
            238, 239}
        ' Must stay a superset of Blocked, or NPCs could enter tiles the party cannot.
        Me.BlockedforNPCs = New Short() {1, 2, 3, 4, 8, 12, 15, 16, 17, 19, _
            20, 22, 24, 25, 26, 27, 28, 31, 34, 36, _
            37, 38, 39, 45, 46, 56, 57, 58, 60, 61, _
            63, 64, 65, 66, 67, 68, 69, 70, 72, 74, _
            75, 76, 77, 78, 79, 80, 81, 82, 83, 84, _
            85, 86, 87, 88, 89, 90, 91, 92, 93, 94, _
            95, 96, 97, 98, 99, 100, 101, 102, 103, 104, _
            105, 106, 121, 122, 123, 124, 125, 126, 127, 128, _
            129, 133, 134, 160, 161, 162, 163, 164, 165, 166, _
            167, 168, 169, 170, 173, 174, 175, 180, 181, 184, _
            185, 186, 187, 188, 189, 191, 192, 193, 194, 195, _
            199, 200, 201, 202, 204, 205, 206, 207, 208, 209, _
            210, 211, 213, 214, 215, 216, 217, 218, 219, 220, _
            221, 222, 223, 234, 235, 236, 237, 238, 239}
    End Sub

    ''' <summary>
    ''' The file names are relative to the current working directory, which Load sets to
    ''' Application.StartupPath. A missing or unreadable file throws and stops the rest of Load.
    ''' GDI+ keeps each file locked while its Bitmap lives.
    ''' </summary>
    Private Sub Loadpictures()
        Guardian = New Bitmap("Guardian4.gif")
        Logo = New Bitmap("bmplogo4.bmp")
        Globepic = New Bitmap("globeciaW.bmp")
        Tileset = New Bitmap("ts.bmp")
        Sprites = New Bitmap("characta.bmp")
        ' Pure white pixels become transparent, so white is the sprite key colour.
        Sprites.MakeTransparent(Color.White)
        NPCs = New Bitmap("npc.bmp")
        NPCs.MakeTransparent(Color.White)
        Monsters = New Bitmap("monsters.bmp")
        Monsters.MakeTransparent(Color.White)
        FightMonsters = New Bitmap("monstbpics.bmp")
        FightMonsters.MakeTransparent(Color.White)
        Arrow = New Bitmap("arrow.bmp")
        Arrow.MakeTransparent(Color.White)
        Numerals = New Bitmap("nums.bmp")
        Numerals.MakeTransparent(Color.White)
        Animations = New Bitmap("punch.bmp")
        Animations.MakeTransparent(Color.White)
        Stati = New Bitmap("statae.bmp")
        Stati.MakeTransparent(Color.White)
        ExclamationMark = New Bitmap("spexcla.bmp")
        ' This picture uses black as its key colour instead of white.
        ExclamationMark.MakeTransparent(Color.Black)
    End Sub

#End Region

End Class
End Namespace
