' Stand-in for MigraDoc's Document, DocumentInfo, Section, PageSetup and headers/footers: each holds
' its MigraDocCore counterpart and hands every call on to it.
Imports M = MigraDocCore.DocumentObjectModel

Namespace MigraDoc.DocumentObjectModel

    Public Class Document
        Friend ReadOnly Core As M.Document

        ''' <summary>
        ''' Unlike MigraDoc, building a Document first runs Engine.Prepare, which sets
        ''' MigraDocCore's image source (if none is set) and its font resolver, once for the whole
        ''' process.
        ''' </summary>
        Public Sub New()
            Engine.Prepare()
            Core = New M.Document()
        End Sub

        Friend Sub New(core As M.Document)
            Me.Core = core
        End Sub

        Public Function AddSection() As Section
            Return New Section(Core.AddSection())
        End Function

        Public ReadOnly Property Info As DocumentInfo
            Get
                Return New DocumentInfo(Core.Info)
            End Get
        End Property

        Public ReadOnly Property DefaultPageSetup As PageSetup
            Get
                Return New PageSetup(Core.DefaultPageSetup)
            End Get
        End Property

        Public ReadOnly Property Styles As Styles
            Get
                Return New Styles(Core.Styles)
            End Get
        End Property
    End Class

    Public Class DocumentInfo
        Friend ReadOnly Core As M.DocumentInfo

        Friend Sub New(core As M.DocumentInfo)
            Me.Core = core
        End Sub

        ''' <summary>
        ''' Title, Subject, Comment and Author can only be set in this stub, while MigraDoc's
        ''' DocumentInfo also lets them be read back.
        ''' </summary>
        Public WriteOnly Property Title As String
            Set(value As String)
                Core.Title = value
            End Set
        End Property

        Public WriteOnly Property Subject As String
            Set(value As String)
                Core.Subject = value
            End Set
        End Property

        Public WriteOnly Property Comment As String
            Set(value As String)
                Core.Comment = value
            End Set
        End Property

        Public WriteOnly Property Author As String
            Set(value As String)
                Core.Author = value
            End Set
        End Property
    End Class

    Public Class PageSetup
        Friend ReadOnly Core As M.PageSetup

        Friend Sub New(core As M.PageSetup)
            Me.Core = core
        End Sub

        Friend Shared Function ToCore(format As PageFormat) As M.PageFormat
            If format = PageFormat.Tabloid Then Return M.PageFormat.P11x17
            Return CType(CInt(format), M.PageFormat)
        End Function

        Public Shared Sub GetPageSize(pageFormat As PageFormat, ByRef pageWidth As Unit, ByRef pageHeight As Unit)
            Dim w As M.Unit, h As M.Unit
            M.PageSetup.GetPageSize(ToCore(pageFormat), w, h)
            pageWidth = New Unit(w)
            pageHeight = New Unit(h)
        End Sub

        Public Property PageFormat As PageFormat
            Get
                Return CType(CInt(Core.PageFormat), PageFormat)
            End Get
            Set(value As PageFormat)
                Core.PageFormat = ToCore(value)
            End Set
        End Property

        Public Property Orientation As Orientation
            Get
                Return CType(CInt(Core.Orientation), Orientation)
            End Get
            Set(value As Orientation)
                Core.Orientation = CType(CInt(value), M.Orientation)
            End Set
        End Property

        Public Property PageWidth As Unit
            Get
                Return New Unit(Core.PageWidth)
            End Get
            Set(value As Unit)
                Core.PageWidth = value.Core
            End Set
        End Property

        Public Property PageHeight As Unit
            Get
                Return New Unit(Core.PageHeight)
            End Get
            Set(value As Unit)
                Core.PageHeight = value.Core
            End Set
        End Property

        Public Property TopMargin As Unit
            Get
                Return New Unit(Core.TopMargin)
            End Get
            Set(value As Unit)
                Core.TopMargin = value.Core
            End Set
        End Property

        Public Property BottomMargin As Unit
            Get
                Return New Unit(Core.BottomMargin)
            End Get
            Set(value As Unit)
                Core.BottomMargin = value.Core
            End Set
        End Property

        Public Property LeftMargin As Unit
            Get
                Return New Unit(Core.LeftMargin)
            End Get
            Set(value As Unit)
                Core.LeftMargin = value.Core
            End Set
        End Property

        Public Property RightMargin As Unit
            Get
                Return New Unit(Core.RightMargin)
            End Get
            Set(value As Unit)
                Core.RightMargin = value.Core
            End Set
        End Property

        ''' <summary>
        ''' HeaderDistance and FooterDistance can only be read here, while MigraDoc's PageSetup also
        ''' lets them be set.
        ''' </summary>
        Public ReadOnly Property HeaderDistance As Unit
            Get
                Return New Unit(Core.HeaderDistance)
            End Get
        End Property

        Public ReadOnly Property FooterDistance As Unit
            Get
                Return New Unit(Core.FooterDistance)
            End Get
        End Property
    End Class

    Public Class Section
        Friend ReadOnly Core As M.Section

        Friend Sub New(core As M.Section)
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

        Public Function AddTextFrame() As Shapes.TextFrame
            Return New Shapes.TextFrame(Core.AddTextFrame())
        End Function

        ''' <summary>
        ''' The name goes through Engine.ImageFromFile, which may turn backslashes into slashes,
        ''' whereas MigraDoc's AddImage keeps the file name as given.
        ''' </summary>
        Public Function AddImage(fileName As String) As Shapes.Image
            Return New Shapes.Image(Core.AddImage(Engine.ImageFromFile(fileName)))
        End Function

        ''' <summary>
        ''' This returns a new Document wrapper on each read, built without Engine.Prepare, where
        ''' MigraDoc returns the section's own Document object.
        ''' </summary>
        Public ReadOnly Property Document As Document
            Get
                Return New Document(Core.Document)
            End Get
        End Property

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return New PageSetup(Core.PageSetup)
            End Get
        End Property

        Public ReadOnly Property Headers As HeadersFooters
            Get
                Return New HeadersFooters(Core.Headers)
            End Get
        End Property

        Public ReadOnly Property Footers As HeadersFooters
            Get
                Return New HeadersFooters(Core.Footers)
            End Get
        End Property
    End Class

    Public Class HeadersFooters
        Friend ReadOnly Core As M.HeadersFooters

        Friend Sub New(core As M.HeadersFooters)
            Me.Core = core
        End Sub

        Public ReadOnly Property Primary As HeaderFooter
            Get
                Return New HeaderFooter(Core.Primary)
            End Get
        End Property
    End Class

    Public Class HeaderFooter
        Friend ReadOnly Core As M.HeaderFooter

        Friend Sub New(core As M.HeaderFooter)
            Me.Core = core
        End Sub

        Public Function AddParagraph(paragraphText As String) As Paragraph
            Return New Paragraph(Core.AddParagraph(paragraphText))
        End Function

        Public Function AddTable() As Tables.Table
            Return New Tables.Table(Core.AddTable())
        End Function

        Public Function AddTextFrame() As Shapes.TextFrame
            Return New Shapes.TextFrame(Core.AddTextFrame())
        End Function
    End Class

End Namespace
