' Stand-in for MigraDoc's shapes (Shape, TextFrame, Image, WrapFormat and the shape positions): each
' holds its MigraDocCore counterpart and hands every call on to it.
Imports M = MigraDocCore.DocumentObjectModel
Imports MSh = MigraDocCore.DocumentObjectModel.Shapes

Namespace MigraDoc.DocumentObjectModel.Shapes

    Public Class Shape
        Friend ReadOnly CoreShape As MSh.Shape

        Friend Sub New(core As MSh.Shape)
            CoreShape = core
        End Sub

        Public Property Top As TopPosition
            Get
                Return New TopPosition(CoreShape.Top)
            End Get
            Set(value As TopPosition)
                CoreShape.Top = value.Core
            End Set
        End Property

        ''' <summary>
        ''' Left can only be set in this stub, while MigraDoc's Shape.Left can be read as well. The
        ''' same holds for RelativeVertical and RelativeHorizontal here, and for
        ''' TextFrame.MarginTop, Image.LockAspectRatio and WrapFormat's Style, DistanceTop and
        ''' DistanceBottom, all of which MigraDoc lets a caller read back.
        ''' </summary>
        Public WriteOnly Property Left As LeftPosition
            Set(value As LeftPosition)
                CoreShape.Left = value.Core
            End Set
        End Property

        Public Property Width As Unit
            Get
                Return New Unit(CoreShape.Width)
            End Get
            Set(value As Unit)
                CoreShape.Width = value.Core
            End Set
        End Property

        Public Property Height As Unit
            Get
                Return New Unit(CoreShape.Height)
            End Get
            Set(value As Unit)
                CoreShape.Height = value.Core
            End Set
        End Property

        Public WriteOnly Property RelativeVertical As RelativeVertical
            Set(value As RelativeVertical)
                CoreShape.RelativeVertical = CType(CInt(value), MSh.RelativeVertical)
            End Set
        End Property

        Public WriteOnly Property RelativeHorizontal As RelativeHorizontal
            Set(value As RelativeHorizontal)
                CoreShape.RelativeHorizontal = CType(CInt(value), MSh.RelativeHorizontal)
            End Set
        End Property

        Public Property WrapFormat As WrapFormat
            Get
                Return New WrapFormat(CoreShape.WrapFormat)
            End Get
            Set(value As WrapFormat)
                CoreShape.WrapFormat = value.Core
            End Set
        End Property

        ' Sets a property by its name, as MigraDoc's DocumentObject.SetValue does.
        Public Sub SetValue(name As String, val As Object)
            CoreShape.SetValue(name, Engine.ToCore(val))
        End Sub
    End Class

    Public Class TextFrame
        Inherits Shape
        Friend ReadOnly Core As MSh.TextFrame

        Friend Sub New(core As MSh.TextFrame)
            MyBase.New(core)
            Me.Core = core
        End Sub

        Public Function AddParagraph() As Paragraph
            Return New Paragraph(Core.AddParagraph())
        End Function

        Public Function AddParagraph(paragraphText As String) As Paragraph
            Return New Paragraph(Core.AddParagraph(paragraphText))
        End Function

        Public Function AddTable() As Tables.Table
            Return New Tables.Table(Core.AddTable())
        End Function

        Public WriteOnly Property MarginTop As Unit
            Set(value As Unit)
                Core.MarginTop = value.Core
            End Set
        End Property
    End Class

    Public Class Image
        Inherits Shape
        Friend ReadOnly Core As MSh.Image

        Friend Sub New(core As MSh.Image)
            MyBase.New(core)
            Me.Core = core
        End Sub

        Public WriteOnly Property LockAspectRatio As Boolean
            Set(value As Boolean)
                Core.LockAspectRatio = value
            End Set
        End Property
    End Class

    Public Class WrapFormat
        Friend ReadOnly Core As MSh.WrapFormat

        Public Sub New()
            Core = New MSh.WrapFormat()
        End Sub

        Friend Sub New(core As MSh.WrapFormat)
            Me.Core = core
        End Sub

        Public WriteOnly Property Style As WrapStyle
            Set(value As WrapStyle)
                Core.Style = CType(CInt(value), MSh.WrapStyle)
            End Set
        End Property

        Public WriteOnly Property DistanceTop As Unit
            Set(value As Unit)
                Core.DistanceTop = value.Core
            End Set
        End Property

        Public WriteOnly Property DistanceBottom As Unit
            Set(value As Unit)
                Core.DistanceBottom = value.Core
            End Set
        End Property
    End Class

    Public Structure TopPosition
        Friend ReadOnly Core As MSh.TopPosition

        Friend Sub New(core As MSh.TopPosition)
            Me.Core = core
        End Sub

        Public ReadOnly Property Position As Unit
            Get
                Return New Unit(Core.Position)
            End Get
        End Property

        Public Shared Widening Operator CType(value As ShapePosition) As TopPosition
            Return New TopPosition(CType(CType(CInt(value), MSh.ShapePosition), MSh.TopPosition))
        End Operator

        Public Shared Widening Operator CType(value As Unit) As TopPosition
            Return New TopPosition(CType(value.Core, MSh.TopPosition))
        End Operator
    End Structure

    ''' <summary>
    ''' Unlike MigraDoc's LeftPosition, this one has no Position property, so the left offset of a
    ''' shape can't be read back through it.
    ''' </summary>
    Public Structure LeftPosition
        Friend ReadOnly Core As MSh.LeftPosition

        Friend Sub New(core As MSh.LeftPosition)
            Me.Core = core
        End Sub

        Public Shared Widening Operator CType(value As ShapePosition) As LeftPosition
            Return New LeftPosition(CType(CType(CInt(value), MSh.ShapePosition), MSh.LeftPosition))
        End Operator

        Public Shared Widening Operator CType(value As Unit) As LeftPosition
            Return New LeftPosition(CType(value.Core, MSh.LeftPosition))
        End Operator
    End Structure

End Namespace
