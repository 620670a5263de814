' Stand-in for MigraDoc's Color and Colors: hands each colour on to MigraDocCore's Color.
Imports M = MigraDocCore.DocumentObjectModel

Namespace MigraDoc.DocumentObjectModel

    Public Structure Color
        Friend ReadOnly Core As M.Color

        Friend Sub New(core As M.Color)
            Me.Core = core
        End Sub

        Public Sub New(a As Byte, r As Byte, g As Byte, b As Byte)
            Core = New M.Color(a, r, g, b)
        End Sub
    End Structure

    Public NotInheritable Class Colors
        Public Shared ReadOnly Black As New Color(M.Colors.Black)
        Public Shared ReadOnly LightGray As New Color(M.Colors.LightGray)
    End Class

End Namespace
