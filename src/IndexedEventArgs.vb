' Event arguments carrying one Int32 index for the handler to read.
Namespace Island
Public Class IndexedEventArgs
    Inherits System.EventArgs
    Public Index As Int32
    Public Sub New(ByVal Idx As Int32)
        Index = Idx
    End Sub
End Class
End Namespace
