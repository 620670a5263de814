' Stand-in for MigraDoc's Style, Styles and StyleNames: each holds its MigraDocCore counterpart and
' hands every call on to it.
Imports M = MigraDocCore.DocumentObjectModel

Namespace MigraDoc.DocumentObjectModel

    Public Class Styles
        Friend ReadOnly Core As M.Styles

        Friend Sub New(core As M.Styles)
            Me.Core = core
        End Sub

        ' Adding a name that is there already puts a new style in the old one's place. MigraDocCore
        ' stores a copy and hands back the object it was given; the style is taken back by its name,
        ' so that what the caller sets on it lands in the document, as with MigraDoc.
        Public Function AddStyle(name As String, baseStyleName As String) As Style
            Core.AddStyle(name, baseStyleName)
            Return New Style(Core(name))
        End Function

        Default Public ReadOnly Property Item(styleName As String) As Style
            Get
                Dim s = Core(styleName)
                Return If(s Is Nothing, Nothing, New Style(s))
            End Get
        End Property
    End Class

    Public Class Style
        Friend ReadOnly Core As M.Style

        Friend Sub New(core As M.Style)
            Me.Core = core
        End Sub

        Public Property Font As Font
            Get
                Return New Font(Core.Font)
            End Get
            Set(value As Font)
                Core.Font = value.Core
            End Set
        End Property

        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                Return New ParagraphFormat(Core.ParagraphFormat)
            End Get
        End Property
    End Class

    Public NotInheritable Class StyleNames
        Public Const Heading1 As String = M.StyleNames.Heading1
        Public Const Table As String = "Table"
    End Class

End Namespace
