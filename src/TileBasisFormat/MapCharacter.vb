Namespace Island.TileBasisFormat
Public Delegate Sub CursorCollisionEventHandler(ByVal sender As Object, ByVal e As CursorCollisionEventArgs)

''' <summary>
''' Values run Left 0, Up 1, Right 2, Down 3 and No_Direction 4. Reordering changes each one's
''' number.
''' </summary>
Public Enum Direction
    Left_Direction
    Up_Direction
    Right_Direction
    Down_Direction
    No_Direction
End Enum

Public Delegate Sub DirectionEventHandler(ByVal sender As Object, ByVal e As DirectionEventArgs)

Public Enum MapCharPicFormats
    SinglePic
    FourDirectionPics
    FourDirectionWithStep
End Enum

Partial Public Class MapCharacter
    Inherits MapCursor

    ''Implementing Constructor: Must establish picture, picture format and size info
    ''This constructor is used for formats 2 and 3 (Seperate frames or seperate frames with steps
    Public Sub New(ByVal StartX As Integer, ByVal StartY As Integer, ByRef Boundary As Rectangle, ByRef Pic As Bitmap, ByVal PicFormat As MapCharPicFormats, ByVal PicFrameWidth As Integer)
        MyBase.New(StartX, StartY, Boundary)
        MyPic = Pic
        MyPicFormat = PicFormat
        MyPicFrWidth = PicFrameWidth
    End Sub

    ''Numbers of frames or values needed to be skipped to get to where you need to be.
    ''For Formats other than 2, this is a Multiplier of how many pics or frames x into the form you have to go
    ''Converts the PictureFrame to Frames skipped, on the basis of the frame width that the character has.
    ''This includes any multipliers
    ''Call this only once for each frame and save the number to a variable, to save on resources.
    Friend Function FramesToSkip(ByVal DoStep As Boolean) As Integer
        Select Case MyPicFormat
            Case MapCharPicFormats.FourDirectionPics
                Return Direc * MyPicFrWidth
            Case MapCharPicFormats.FourDirectionWithStep
                If DoStep Then
                    Return (2 * Direc + 1) * MyPicFrWidth
                Else
                    Return 2 * Direc * MyPicFrWidth
                End If
            Case MapCharPicFormats.SinglePic
                ' False converts to 0, so a single picture is read from its start.
                Return False
        End Select
    End Function
End Class
End Namespace
''Other pictures must at any cost have their original Sizes.
