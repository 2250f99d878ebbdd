' Represents a map tile that pairs a fixed grid position with a Short data value, exposes both
' through ITile, and orders tiles by row for sorting. The location is Protected so the derived
' cursor can move it, and data can be exchanged between tiles with SwapData.
Namespace Island.TileBasisFormat
    Public Class BackgroundTile
        Implements ITile
        Implements IComparable

        Protected mTL As TileLocation
        Private mData As Short
        Public Property Data() As Short Implements ITile.Data
            Get
                Return mData
            End Get
            Set(ByVal Value As Short)
                mData = Value
            End Set
        End Property
        ''' <summary>
        ''' Exchanges only the data values; both tiles keep their own locations.
        ''' </summary>
        Public Sub SwapData(ByRef SecondTile As BackgroundTile)
            Dim Tmp As Short = mData
            mData = SecondTile.mData
            SecondTile.mData = Tmp
        End Sub
        Public Sub New(ByVal X As Integer, ByVal Y As Integer)
            mTL.TX = X
            mTL.TY = Y
        End Sub
        Public Sub New(ByVal TileLoc As TileLocation)
            mTL = TileLoc
        End Sub
        ReadOnly Property Tilelocation() As TileLocation Implements ITile.Tilelocation
            Get
                Return mTL
            End Get
        End Property
        Public ReadOnly Property XLocation() As Integer Implements ITile.XLocation
            Get
                Return mTL.TX
            End Get
        End Property
        Public ReadOnly Property YLocation() As Integer Implements ITile.YLocation
            Get
                Return mTL.TY
            End Get
        End Property
        ''' <summary>
        ''' Compares Y only, so sorting orders tiles top to bottom and treats tiles on the same row
        ''' as equal whatever their X. An argument of another type throws InvalidCastException.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim tmpTile As BackgroundTile = CType(obj, BackgroundTile)

            Return mTL.TY.CompareTo(tmpTile.mTL.TY)

        End Function
        
        ''' <summary>
        ''' True only when both coordinates match.
        ''' </summary>
        Public Function At(ByVal X As Integer, ByVal Y As Integer) As Boolean
            Return (mTL.TX = X AndAlso mTL.TY = Y)
        End Function


    End Class
End Namespace
