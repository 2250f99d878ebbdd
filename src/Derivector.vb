' Two value types hold a value with its rate and the rate's rate, one in integers and one in
' single-precision floats, and advance it over time with constant-acceleration kinematics. Each is
' read from and written to a binary stream as X, V, A, so the reader constructor and ToFile must
' keep that order. BurdenDV compares two triples one derivative up and always returns the integer
' type.
Imports System.Text

Namespace Island
<Serializable> Public Structure Derivector
    Implements IFormattable

    Public X As Integer
    Public V As Integer
    Public A As Integer

#Region "Operations"
    Public Sub Elapse(ByVal TimeDelta As Integer, ByVal KeepXWhole As Boolean, ByVal KeepVWhole As Boolean)
        ' X is moved with the old V before V changes; the halving is integer division after
        ' multiplying, so A=3 over one step adds 1, not 1.5.
        X += V * TimeDelta + A * TimeDelta * TimeDelta \ 2
        V += A * TimeDelta

        ' Clamping runs after both updates, so a negative X computed from V is floored only at the
        ' end.
        If KeepXWhole AndAlso X < 0 Then X = 0
        If KeepVWhole AndAlso V < 0 Then V = 0
    End Sub

    Public Sub New(ByVal X As Integer, ByVal V As Integer, ByVal A As Integer)
        Me.X = X
        Me.V = V
        Me.A = A
    End Sub

    Public Sub New(ByVal X As Integer, ByVal V As Integer)
        Me.New(X, V, 0)
    End Sub

    ''' <summary>
    ''' Reads three Int32 values in the order ToFile writes them.
    ''' </summary>
    Public Sub New(ByRef BR As IO.BinaryReader)
        X = BR.ReadInt32
        V = BR.ReadInt32
        A = BR.ReadInt32
    End Sub

    Public Sub Add(ByVal Addend As Derivector)
        X += Addend.X
        V += Addend.V
        A += Addend.A
    End Sub

    Public Sub Add(ByVal Addend As DerivectorF)
        ' CInt rounds to nearest with ties to even, so 2.5 adds 2 and 3.5 adds 4.
        X += CInt(Addend.X)
        V += CInt(Addend.V)
        A += CInt(Addend.A)
    End Sub

    Public Shared Function BurdenDV(ByVal Atk As Derivector, ByVal Def As Derivector) As Derivector
        'should not breach the lower bound
        BurdenDV.X = Atk.V - Def.V
        ' Result is shifted down a derivative: X holds the velocity gap, V the acceleration gap, A
        ' stays zero.
        BurdenDV.V = Atk.A - Def.A

        ' E.g. Atk.V=5, Def.V=8 gives X=0; Atk.A=4, Def.A=1 gives V=0.
        If BurdenDV.X <= 0 Then BurdenDV.X = 0
        If BurdenDV.V >= 0 Then BurdenDV.V = 0

        Return BurdenDV
    End Function

    Public Shared Function [Empty]() As Derivector
        [Empty] = New Derivector(0, 0, 0)
    End Function
#End Region

#Region "Presentation"
    ''' <summary>
    ''' Both arguments are ignored; X=7, V=2, A=-1 gives "7 + D(2) + DD(-1)".
    ''' </summary>
    Public Overloads Function ToString(ByVal [format] As String, ByVal formatProvider As System.IFormatProvider) As String Implements System.IFormattable.ToString
        Dim SB As New StringBuilder(X.ToString)
        SB.AppendFormat(" + D({0}) + DD({1})", V, A)
        Return (SB.ToString)
    End Function
#End Region

#Region "I/O"
    Public Sub ToFile(ByRef BW As IO.BinaryWriter)
        BW.Write(X)
        BW.Write(V)
        BW.Write(A)
    End Sub
#End Region

End Structure

<Serializable> Public Structure DerivectorF
    Implements IFormattable

    Public X As Single
    Public V As Single
    Public A As Single

#Region "Operations"
    Public Sub Elapse(ByVal TimeDelta As Single, ByVal KeepXWhole As Boolean, ByVal KeepVWhole As Boolean)
        ' True division here, so the half term is not truncated as in the integer version.
        X += V * TimeDelta + A * TimeDelta * TimeDelta / 2
        V += A * TimeDelta

        If KeepXWhole AndAlso X < 0 Then X = 0
        If KeepVWhole AndAlso V < 0 Then V = 0
    End Sub

    Public Sub New(ByVal X As Single, ByVal V As Single, ByVal A As Single)
        Me.X = X
        Me.V = V
        Me.A = A
    End Sub

    Public Sub New(ByRef BR As IO.BinaryReader)
        X = BR.ReadSingle
        V = BR.ReadSingle
        A = BR.ReadSingle
    End Sub

    Public Sub Add(ByVal Addend As DerivectorF)
        X += Addend.X
        V += Addend.V
        A += Addend.A
    End Sub

    Public Shared Function BurdenDV(ByVal Atk As DerivectorF, ByVal Def As DerivectorF) As Derivector
        'should not breach the lower bound
        BurdenDV.X = CInt(Atk.V - Def.V)
        BurdenDV.V = CInt(Atk.A - Def.A)

        If BurdenDV.X <= 0 Then BurdenDV.X = 0
        If BurdenDV.V >= 0 Then BurdenDV.V = 0

        Return BurdenDV
    End Function

    Public Shared Function [Empty]() As DerivectorF
        [Empty] = New DerivectorF(0, 0, 0)
    End Function
#End Region

#Region "Presentation"
    Public Overloads Function ToString(ByVal [format] As String, ByVal formatProvider As System.IFormatProvider) As String Implements System.IFormattable.ToString
        Dim SB As New StringBuilder(X.ToString)
        SB.AppendFormat(" + D({0}) + DD({1})", V, A)
        Return (SB.ToString)
    End Function
#End Region

#Region "I/O"
    Public Sub ToFile(ByRef BW As IO.BinaryWriter)
        BW.Write(X)
        BW.Write(V)
        BW.Write(A)
    End Sub
#End Region

End Structure

End Namespace
