' Stand-in for MigraDoc's Borders and Border: each holds its MigraDocCore counterpart and
' hands every call on to it.
Imports M = MigraDocCore.DocumentObjectModel

Namespace MigraDoc.DocumentObjectModel

    Public Class Borders
        Friend ReadOnly Core As M.Borders

        Friend Sub New(core As M.Borders)
            Me.Core = core
        End Sub

        ''' <summary>
        ''' Each read wraps the same MigraDocCore border anew, so settings made through it stick,
        ''' but unlike in MigraDoc, two reads of Top give two different objects.
        ''' </summary>
        Public ReadOnly Property Top As Border
            Get
                Return New Border(Core.Top)
            End Get
        End Property

        Public ReadOnly Property Bottom As Border
            Get
                Return New Border(Core.Bottom)
            End Get
        End Property

        Public ReadOnly Property Left As Border
            Get
                Return New Border(Core.Left)
            End Get
        End Property
    End Class

    Public Class Border
        Friend ReadOnly Core As M.Border

        Friend Sub New(core As M.Border)
            Me.Core = core
        End Sub

        Public WriteOnly Property Visible As Boolean
            Set(value As Boolean)
                Core.Visible = value
            End Set
        End Property

        Public Property Width As Unit
            Get
                Return New Unit(Core.Width)
            End Get
            Set(value As Unit)
                Core.Width = value.Core
            End Set
        End Property

        Public Property Color As Color
            Get
                Return New Color(Core.Color)
            End Get
            Set(value As Color)
                Core.Color = value.Core
            End Set
        End Property
    End Class

End Namespace
