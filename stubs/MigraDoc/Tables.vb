' Stand-in for MigraDoc's tables (Table, Column(s), Row(s), Cell(s)): each holds its MigraDocCore
' counterpart and hands every call on to it.
Imports M = MigraDocCore.DocumentObjectModel
Imports MT = MigraDocCore.DocumentObjectModel.Tables

Namespace MigraDoc.DocumentObjectModel.Tables

    Public Class Table
        Friend ReadOnly Core As MT.Table

        Friend Sub New(core As MT.Table)
            Me.Core = core
        End Sub

        Public Function AddColumn() As Column
            Return New Column(Core.AddColumn())
        End Function

        Public Function AddColumn(width As Unit) As Column
            Return New Column(Core.AddColumn(width.Core))
        End Function

        Public Function AddRow() As Row
            Return New Row(Core.AddRow())
        End Function

        Public Sub SetEdge(clm As Integer, row As Integer, clms As Integer, rows As Integer, edge As Edge, style As BorderStyle, width As Unit)
            Core.SetEdge(clm, row, clms, rows, CType(CInt(edge), MT.Edge), CType(CInt(style), M.BorderStyle), width.Core)
        End Sub

        Public Sub SetEdge(clm As Integer, row As Integer, clms As Integer, rows As Integer, edge As Edge, style As BorderStyle, width As Unit, clr As Color)
            Core.SetEdge(clm, row, clms, rows, CType(CInt(edge), MT.Edge), CType(CInt(style), M.BorderStyle), width.Core, clr.Core)
        End Sub

        Public ReadOnly Property Columns As Columns
            Get
                Return New Columns(Core.Columns)
            End Get
        End Property

        Public ReadOnly Property Rows As Rows
            Get
                Return New Rows(Core.Rows)
            End Get
        End Property

        Public ReadOnly Property Format As ParagraphFormat
            Get
                Return New ParagraphFormat(Core.Format)
            End Get
        End Property

        ''' <summary>
        ''' Style and the four paddings can only be set in this stub, while MigraDoc's Table lets
        ''' each of them be read back as well.
        ''' </summary>
        Public WriteOnly Property Style As String
            Set(value As String)
                Core.Style = value
            End Set
        End Property

        Public WriteOnly Property TopPadding As Unit
            Set(value As Unit)
                Core.TopPadding = value.Core
            End Set
        End Property

        Public WriteOnly Property BottomPadding As Unit
            Set(value As Unit)
                Core.BottomPadding = value.Core
            End Set
        End Property

        Public WriteOnly Property LeftPadding As Unit
            Set(value As Unit)
                Core.LeftPadding = value.Core
            End Set
        End Property

        Public WriteOnly Property RightPadding As Unit
            Set(value As Unit)
                Core.RightPadding = value.Core
            End Set
        End Property
    End Class

    Public Class Columns
        Friend ReadOnly Core As MT.Columns

        Friend Sub New(core As MT.Columns)
            Me.Core = core
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Column
            Get
                Return New Column(Core(index))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Core.Count
            End Get
        End Property
    End Class

    Public Class Column
        Friend ReadOnly Core As MT.Column

        Friend Sub New(core As MT.Column)
            Me.Core = core
        End Sub

        Public Property Width As Unit
            Get
                Return New Unit(Core.Width)
            End Get
            Set(value As Unit)
                Core.Width = value.Core
            End Set
        End Property

        Public ReadOnly Property Format As ParagraphFormat
            Get
                Return New ParagraphFormat(Core.Format)
            End Get
        End Property
    End Class

    Public Class Rows
        Friend ReadOnly Core As MT.Rows

        Friend Sub New(core As MT.Rows)
            Me.Core = core
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Row
            Get
                Return New Row(Core(index))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Core.Count
            End Get
        End Property
    End Class

    Public Class Row
        Friend ReadOnly Core As MT.Row

        Friend Sub New(core As MT.Row)
            Me.Core = core
        End Sub

        Public Function Clone() As Row
            Return New Row(Core.Clone())
        End Function

        Public ReadOnly Property Cells As Cells
            Get
                Return New Cells(Core.Cells)
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Cell
            Get
                Return New Cell(Core(index))
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Core.Index
            End Get
        End Property

        Public ReadOnly Property Format As ParagraphFormat
            Get
                Return New ParagraphFormat(Core.Format)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Core.Borders)
            End Get
        End Property

        Public Property Height As Unit
            Get
                Return New Unit(Core.Height)
            End Get
            Set(value As Unit)
                Core.Height = value.Core
            End Set
        End Property

        ''' <summary>
        ''' HeightRule, VerticalAlignment and KeepWith can only be set here, unlike MigraDoc's Row,
        ''' where they can also be read.
        ''' </summary>
        Public WriteOnly Property HeightRule As RowHeightRule
            Set(value As RowHeightRule)
                Core.HeightRule = CType(CInt(value), MT.RowHeightRule)
            End Set
        End Property

        Public WriteOnly Property VerticalAlignment As VerticalAlignment
            Set(value As VerticalAlignment)
                Core.VerticalAlignment = CType(CInt(value), MT.VerticalAlignment)
            End Set
        End Property

        Public WriteOnly Property KeepWith As Integer
            Set(value As Integer)
                Core.KeepWith = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' This stub's Cells offers only the indexer, while MigraDoc's Cells also gives a Count, as
    ''' Columns and Rows do here.
    ''' </summary>
    Public Class Cells
        Friend ReadOnly Core As MT.Cells

        Friend Sub New(core As MT.Cells)
            Me.Core = core
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Cell
            Get
                Return New Cell(Core(index))
            End Get
        End Property
    End Class

    Public Class Cell
        Friend ReadOnly Core As MT.Cell

        Friend Sub New(core As MT.Cell)
            Me.Core = core
        End Sub

        Public Function AddParagraph() As Paragraph
            Return New Paragraph(Core.AddParagraph())
        End Function

        Public Function AddParagraph(paragraphText As String) As Paragraph
            Return New Paragraph(Core.AddParagraph(paragraphText))
        End Function

        Public Function AddTextFrame() As Shapes.TextFrame
            Return New Shapes.TextFrame(Core.AddTextFrame())
        End Function

        Public Function AddImage(fileName As String) As Shapes.Image
            Return New Shapes.Image(Core.AddImage(Engine.ImageFromFile(fileName)))
        End Function

        Public ReadOnly Property Format As ParagraphFormat
            Get
                Return New ParagraphFormat(Core.Format)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Core.Borders)
            End Get
        End Property

        ''' <summary>
        ''' VerticalAlignment, MergeRight and MergeDown are write-only in this stub, while
        ''' MigraDoc's Cell also returns them, so code that reads a cell's merge count won't build
        ''' against it.
        ''' </summary>
        Public WriteOnly Property VerticalAlignment As VerticalAlignment
            Set(value As VerticalAlignment)
                Core.VerticalAlignment = CType(CInt(value), MT.VerticalAlignment)
            End Set
        End Property

        Public WriteOnly Property MergeRight As Integer
            Set(value As Integer)
                Core.MergeRight = value
            End Set
        End Property

        Public WriteOnly Property MergeDown As Integer
            Set(value As Integer)
                Core.MergeDown = value
            End Set
        End Property
    End Class

End Namespace
