Namespace Island.TileBasisFormat
    ''' <summary>
    ''' A tile of a map: its value and where it lies.
    ''' </summary>
    Public Interface ITile
        Property Data() As Short
        ReadOnly Property Tilelocation() As TileLocation
        ReadOnly Property XLocation() As Integer
        ReadOnly Property YLocation() As Integer
    End Interface
End Namespace
