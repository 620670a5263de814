' Stand-in for MigraDoc's Paragraph, ParagraphFormat, FormattedText and Hyperlink: each holds its
' MigraDocCore counterpart and hands every call on to it.
Imports M = MigraDocCore.DocumentObjectModel

Namespace MigraDoc.DocumentObjectModel

    Public Class Paragraph
        Friend ReadOnly Core As M.Paragraph

        Friend Sub New(core As M.Paragraph)
            Me.Core = core
        End Sub

        ''' <summary>
        ''' In MigraDoc, AddText, AddTab, AddLineBreak, AddPageField and AddSectionPagesField return
        ''' the element they add; these return nothing, though the element still lands in the
        ''' MigraDocCore paragraph.
        ''' </summary>
        Public Sub AddText(text As String)
            Core.AddText(text)
        End Sub

        Public Function AddFormattedText() As FormattedText
            Return New FormattedText(Core.AddFormattedText())
        End Function

        Public Function AddFormattedText(text As String, style As String) As FormattedText
            Return New FormattedText(Core.AddFormattedText(text, style))
        End Function

        Public Function AddFormattedText(text As String) As FormattedText
            Return New FormattedText(Core.AddFormattedText(text))
        End Function

        Public Function AddFormattedText(text As String, font As Font) As FormattedText
            Return New FormattedText(Core.AddFormattedText(text, font.Core))
        End Function

        Public Sub AddTab()
            Core.AddTab()
        End Sub

        Public Sub AddLineBreak()
            Core.AddLineBreak()
        End Sub

        Public Function AddHyperlink(name As String, type As HyperlinkType) As Hyperlink
            Return New Hyperlink(Core.AddHyperlink(name, CType(CInt(type), M.HyperlinkType)))
        End Function

        Public Sub AddPageField()
            Core.AddPageField()
        End Sub

        Public Sub AddSectionPagesField()
            Core.AddSectionPagesField()
        End Sub

        ''' <summary>
        ''' Each read makes a new wrapper around the same MigraDocCore format, so settings stick,
        ''' but two reads are not one object as in MigraDoc.
        ''' </summary>
        Public ReadOnly Property Format As ParagraphFormat
            Get
                Return New ParagraphFormat(Core.Format)
            End Get
        End Property

        Public WriteOnly Property Style As String
            Set(value As String)
                Core.Style = value
            End Set
        End Property
    End Class

    Public Class ParagraphFormat
        Friend ReadOnly Core As M.ParagraphFormat

        Friend Sub New(core As M.ParagraphFormat)
            Me.Core = core
        End Sub

        Public Sub AddTabStop(position As Unit)
            Core.AddTabStop(position.Core)
        End Sub

        Public Sub AddTabStop(position As Unit, alignment As TabAlignment)
            Core.AddTabStop(position.Core, CType(CInt(alignment), M.TabAlignment))
        End Sub

        ''' <summary>
        ''' Alignment, spacing, indents, the Keep settings and OutlineLevel can only be set here,
        ''' while MigraDoc's ParagraphFormat reads them back too.
        ''' </summary>
        Public WriteOnly Property Alignment As ParagraphAlignment
            Set(value As ParagraphAlignment)
                Core.Alignment = CType(CInt(value), M.ParagraphAlignment)
            End Set
        End Property

        Public Property Font As Font
            Get
                Return New Font(Core.Font)
            End Get
            Set(value As Font)
                Core.Font = value.Core
            End Set
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Core.Borders)
            End Get
        End Property

        Public WriteOnly Property SpaceBefore As Unit
            Set(value As Unit)
                Core.SpaceBefore = value.Core
            End Set
        End Property

        Public WriteOnly Property SpaceAfter As Unit
            Set(value As Unit)
                Core.SpaceAfter = value.Core
            End Set
        End Property

        Public WriteOnly Property LeftIndent As Unit
            Set(value As Unit)
                Core.LeftIndent = value.Core
            End Set
        End Property

        Public WriteOnly Property RightIndent As Unit
            Set(value As Unit)
                Core.RightIndent = value.Core
            End Set
        End Property

        Public WriteOnly Property KeepWithNext As Boolean
            Set(value As Boolean)
                Core.KeepWithNext = value
            End Set
        End Property

        Public WriteOnly Property KeepTogether As Boolean
            Set(value As Boolean)
                Core.KeepTogether = value
            End Set
        End Property

        Public WriteOnly Property OutlineLevel As OutlineLevel
            Set(value As OutlineLevel)
                Core.OutlineLevel = CType(CInt(value), M.OutlineLevel)
            End Set
        End Property
    End Class

    Public Class FormattedText
        Friend ReadOnly Core As M.FormattedText

        Friend Sub New(core As M.FormattedText)
            Me.Core = core
        End Sub

        Public WriteOnly Property Superscript As Boolean
            Set(value As Boolean)
                Core.Superscript = value
            End Set
        End Property

        Public Property Font As Font
            Get
                Return New Font(Core.Font)
            End Get
            Set(value As Font)
                Core.Font = value.Core
            End Set
        End Property
    End Class

    Public Class Hyperlink
        Friend ReadOnly Core As M.Hyperlink

        Friend Sub New(core As M.Hyperlink)
            Me.Core = core
        End Sub

        Public Sub AddText(text As String)
            Core.AddText(text)
        End Sub

        Public Property Font As Font
            Get
                Return New Font(Core.Font)
            End Get
            Set(value As Font)
                Core.Font = value.Core
            End Set
        End Property
    End Class

End Namespace
