Namespace Island.TileBasisFormat
Partial Public Class MapCharacter
    ' The character's picture, how its frames are laid out, and one frame's width in pixels
    Friend MyPic As Bitmap, MyPicFormat As MapCharPicFormats, MyPicFrWidth As Integer

    ' The way the character faces picks its frame
    Friend ReadOnly Property Direc() As Integer
        Get
            Return Heading
        End Get
    End Property
End Class

Public Enum OverworldTileSet As Short
    ' An exit tile of OnMapExiter
    XWind_Outdoors_Locked_Wooden_Door = 170
End Enum
End Namespace
