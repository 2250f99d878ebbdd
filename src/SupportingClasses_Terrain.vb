' Enumerations used across the game: display modes, item menu rows, fighter slot identifiers and
' attack elements.
Option Explicit On

Namespace Island
Public Enum Dispmode
    SplashScreen
    MapScreen
    FadeToNextMap
    ItemDisplay
    BattleScreen
    SegToBattle
    WinBattle
    LoseBattle
    ReturnToMap
    SegToItemMenu
    Restoring
    LoadingGame
    ShoppingMenu
    FilenamePrompt
End Enum

' Rows of the item menu
Public Enum MnSelStates
    Inventory
    Skills
    Status
    Configure
    Objective
    [Exit]
End Enum

' Slots of Figh
Public Enum FighterID
    LeviPath
End Enum

Public Enum ElementAttack
    Fire
    Ice
    Thunder
    Wind
    Water
    Earth
    Curative
End Enum
End Namespace
