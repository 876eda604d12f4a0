''' <summary>
''' One run of the package's Binary: where it is written and its bytes.
''' </summary>
Public Class Section
    Public Address As Integer = 0
    Public Data As Byte() = New Byte() {}

    Public Sub New(ByVal _Address As Integer, ByVal _Data As Byte())
        Address = _Address
        Data = _Data
    End Sub
End Class
