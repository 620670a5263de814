' Stand-in for MigraDoc's Font: holds a MigraDocCore Font and hands every setting on to it.
Imports M = MigraDocCore.DocumentObjectModel

Namespace MigraDoc.DocumentObjectModel

    Public Class Font
        Friend ReadOnly Core As M.Font

        Friend Sub New(core As M.Font)
            Me.Core = core
        End Sub

        Public Sub New(name As String, size As Unit)
            Core = New M.Font(name, size.Core)
        End Sub

        Public Function Clone() As Font
            Return New Font(Core.Clone())
        End Function

        Public Property Name As String
            Get
                Return Core.Name
            End Get
            Set(value As String)
                Core.Name = value
            End Set
        End Property

        Public Property Size As Unit
            Get
                Return New Unit(Core.Size)
            End Get
            Set(value As Unit)
                Core.Size = value.Core
            End Set
        End Property

        ''' <summary>
        ''' Bold and Italic, like Superscript below, can only be set in this stub, while MigraDoc's
        ''' Font also lets them be read back.
        ''' </summary>
        Public WriteOnly Property Bold As Boolean
            Set(value As Boolean)
                Core.Bold = value
            End Set
        End Property

        Public WriteOnly Property Italic As Boolean
            Set(value As Boolean)
                Core.Italic = value
            End Set
        End Property

        ' The callers copy a System.Drawing font's Underline, a Boolean (True arrives as -1): any
        ' value other than None underlines with a single line.
        Public WriteOnly Property Underline As Underline
            Set(value As Underline)
                Core.Underline = If(value = DocumentObjectModel.Underline.None, M.Underline.None, M.Underline.Single)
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

        Public WriteOnly Property Superscript As Boolean
            Set(value As Boolean)
                Core.Superscript = value
            End Set
        End Property
    End Class

End Namespace
