' Holds items as slots of type and quantity, kept packed at the front of an array by Arrange. Add
' merges into a matching slot or fills an empty one, Remove and Has check and subtract by type,
' and ToFile and the BinaryReader constructor write and read each slot as an Int32 type and one
' quantity byte. The Quantity setter and AddToQuantity clamp quantities to 0 through 255 so they
' fit that byte.
Option Explicit On

Namespace Island
Public Structure InvItemSlot
    Private itemtype As InvItemTypes
    Private quant As Integer

    Public Sub New(ByVal ItemType As InvItemTypes, ByVal Quantity As Integer)
        Me.itemtype = ItemType
        Me.quant = Quantity
    End Sub

    ''' <summary>
    ''' Reads the Int32 type and quantity byte that ToFile writes.
    ''' </summary>
    Public Sub New(ByVal BR As IO.BinaryReader)
        Me.itemtype = BR.ReadInt32
        Me.quant = BR.ReadByte
    End Sub

    Public Property Item() As InvItemTypes
        Get
            Return Me.itemtype
        End Get
        Set(ByVal Value As InvItemTypes)
            Me.itemtype = Value
        End Set
    End Property

    Public Property Quantity() As Integer
        Get
            Return Me.quant
        End Get
        Set(ByVal Value As Integer)
            If Value > Byte.MaxValue Then
                Me.quant = Byte.MaxValue
            ElseIf Value < Byte.MinValue Then
                Me.quant = Byte.MinValue
            Else
                Me.quant = Value
            End If
        End Set
    End Property

    Public Sub AddToQuantity(ByVal Value As Integer)
        Me.quant += Value
        If Me.quant > Byte.MaxValue Then
            Me.quant = Byte.MaxValue
        ElseIf Me.quant < Byte.MinValue Then
            Me.quant = Byte.MinValue
        End If
    End Sub

    Public Shadows Sub ToFile(ByVal BW As IO.BinaryWriter)
        BW.Write(CInt(itemtype))
        BW.Write(Convert.ToByte(quant))
    End Sub

End Structure

Public Class Inventory
    Private items() As InvItemSlot
    Private uqitemcount As Integer
    Public Const SLOTCOUNTEX As Integer = SLOTCOUNT - 1
    Public Const SLOTCOUNT As Integer = &H200 'the value &H200 is equivalent to 512 in decimal
    Public Const SLOTSIZE As Integer = &H64 'the value &H64 is equivalent to 100 in decimal

    Public Sub New()
        ' ReDim with upper bound SLOTCOUNT makes 513 elements, but the loops visit only indexes 0
        ' through SLOTCOUNTEX, 512 slots.
        ReDim items(SLOTCOUNT)
    End Sub

    Public Sub New(ByVal BR As IO.BinaryReader)
        ReDim Me.items(SLOTCOUNT)
        ' Reads 512 slots of 5 bytes each, 2560 bytes, matching ToFile.
        For I32% = 0 To Inventory.SLOTCOUNTEX
            Me.items(I32%) = New InvItemSlot(BR)
        Next
    End Sub

    Public Sub Add(ByVal I As InvItemSlot)
        If I.Item <> InvItemTypes.NoItem Then
            Dim index As Integer
            For index = 0 To Inventory.SLOTCOUNTEX
                ' Stops at the first slot that is empty or already holds this type; setting index
                ' past the bound ends the loop. Empty slots are kept after filled ones, so an
                ' existing stack is found before an empty slot, and if every slot holds another
                ' type the item is not stored.
                If items(index).Quantity = 0 Then
                    items(index) = I
                    index = Inventory.SLOTCOUNT 'Exit For
                ElseIf items(index).Item = I.Item Then
                    items(index).AddToQuantity(I.Quantity)
                    index = Inventory.SLOTCOUNT 'Exit For
                End If
            Next
        End If
    End Sub

    Public Sub Remove(ByVal I As InvItemSlot)
        If I.Item <> InvItemTypes.NoItem Then
            Dim index As Integer
            For index = 0 To Inventory.SLOTCOUNTEX
                ' Every slot of this type is reduced, not only the first, each clamped at zero.
                If items(index).Item = I.Item Then
                    items(index).AddToQuantity(-I.Quantity)
                    If items(index).Quantity = 0 AndAlso I.Quantity > 0 Then uqitemcount -= 1
                End If
            Next
            ' Emptied slots are then compacted away.
            Arrange()
        End If
    End Sub

    Public Function Has(ByVal I As InvItemSlot, ByVal Remove As Boolean) As Boolean
        If I.Item <> InvItemTypes.NoItem Then
            For index As Integer = 0 To Inventory.SLOTCOUNTEX
                ' True when one slot holds at least the asked quantity; a slot with 3 keys answers
                ' True for 1 and False for 4. NoItem always gives False.
                If items(index).Item = I.Item AndAlso items(index).Quantity >= I.Quantity Then
                    Has = True
                    If Remove Then Me.Remove(I)
                    Exit For
                End If
            Next
            Me.Arrange()
        End If
    End Function

    Default Property InventoryItem(ByVal Index As Integer) As InvItemSlot
        Get
            Return Me.items(Index)
        End Get
        Set(ByVal Value As InvItemSlot)
            Me.items(Index) = Value
        End Set
    End Property

    ReadOnly Property Count(ByVal I As InvItemTypes) As Integer
        Get
            Dim index As Integer
            ' Returns the quantity of the first slot of type I, or 0 when no slot matches.
            While index < Inventory.SLOTCOUNT AndAlso items(index).Item <> I : index += 1 : End While
            If index >= Inventory.SLOTCOUNT Then
                Return 0
            Else
                Return items(index).Quantity
            End If
        End Get
    End Property

    ''' <summary>
    ''' Moves each slot left by the number of empty slots before it, keeping filled slots in order
    ''' at the front and empty ones after them.
    ''' </summary>
    Public Sub Arrange()
        Dim index As Integer
        Dim skip As Integer
        For index = 0 To Inventory.SLOTCOUNTEX
            ' Example: with quantities 2, 0, 5 and the rest zero, the slot at index 2 moves to 1,
            ' so the filled slots read 2, 5.
            If skip > 0 Then
                items(index - skip) = items(index)
            End If

            If items(index).Quantity = 0 Then
                skip += 1
            End If
        Next
        ' The last skip slots were moved forward, so they are emptied.
        For index = Inventory.SLOTCOUNT - skip To Inventory.SLOTCOUNTEX
            items(index) = Nothing
        Next
    End Sub

    Public Shadows Sub ToFile(ByVal BW As IO.BinaryWriter)
        For I32% = 0 To SLOTCOUNTEX
            Me.items(I32%).ToFile(BW)
        Next
    End Sub

End Class

''' <summary>
''' Text shown at Loc with a Counter that callers step up or down; as a Structure, calls on a copy
''' leave the stored value unchanged.
''' </summary>
Public Structure SplashText
    Public Text As String
    Public Counter As Integer
    Public Loc As Point

    Public Sub New(ByVal S As String, ByVal I As Integer, ByVal P As Point)
        Me.Text = S
        Me.Counter = I
        Me.Loc = P
    End Sub

    Public Sub Decrement()
        Counter -= 1
    End Sub

    Public Sub Decrement(ByVal dX As Integer)
        Counter -= dX
    End Sub

    Public Sub Increment()
        Counter += 1
    End Sub

    Public Sub Increment(ByVal dX As Integer)
        Counter += dX
    End Sub

End Structure

#Region " Custom Events "

''' <summary>
''' Handler shapes for critical hit and HP events; Array variants take IndexedEventArgs or
''' HPDiffIndexedEventArgs.
''' </summary>
Public Delegate Sub CriticalHitEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
Public Delegate Sub CriticalHitArrayEventHandler(ByVal sender As Object, ByVal e As IndexedEventArgs)
Public Delegate Sub IndexedEventHandler(ByVal sender As Object, ByVal e As IndexedEventArgs)
Public Delegate Sub HPLowEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
Public Delegate Sub HPLowArrayEventHandler(ByVal sender As Object, ByVal e As IndexedEventArgs)
Public Delegate Sub HPHighEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
Public Delegate Sub HPHighArrayEventHandler(ByVal sender As Object, ByVal E As IndexedEventArgs)
Public Delegate Sub HPChangedEventHandler(ByVal sender As Object, ByVal e As HPDiffEventArgs)
Public Delegate Sub HPChangedArrayEventHandler(ByVal sender As Object, ByVal E As HPDiffIndexedEventArgs)

#End Region
End Namespace
