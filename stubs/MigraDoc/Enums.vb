' Stand-in for MigraDoc's enumerations: each value is MigraDocCore's value of the same name, so the
' stand-in types hand them on unchanged.
Imports M = MigraDocCore.DocumentObjectModel

Namespace MigraDoc.DocumentObjectModel

    ''' <summary>
    ''' Only Left, Center and Right exist here, unlike MigraDoc's ParagraphAlignment, which also has
    ''' Justify.
    ''' </summary>
    Public Enum ParagraphAlignment
        Left = M.ParagraphAlignment.Left
        Center = M.ParagraphAlignment.Center
        Right = M.ParagraphAlignment.Right
    End Enum

    ' Tabloid has no value of its own in MigraDocCore: it is the 11 x 17 inch sheet, P11x17.
    Public Enum PageFormat
        A2 = M.PageFormat.A2
        A3 = M.PageFormat.A3
        A4 = M.PageFormat.A4
        A5 = M.PageFormat.A5
        A6 = M.PageFormat.A6
        B5 = M.PageFormat.B5
        Letter = M.PageFormat.Letter
        Legal = M.PageFormat.Legal
        Ledger = M.PageFormat.Ledger
        P11x17 = M.PageFormat.P11x17
        Tabloid = 100
    End Enum

    Public Enum Orientation
        Portrait = M.Orientation.Portrait
        Landscape = M.Orientation.Landscape
    End Enum

    Public Enum BorderStyle
        [Single] = M.BorderStyle.Single
    End Enum

    Public Enum Underline
        None = M.Underline.None
    End Enum

    Public Enum TabAlignment
        Right = M.TabAlignment.Right
    End Enum

    ''' <summary>
    ''' Only Web and Url exist here, unlike MigraDoc's HyperlinkType, which also has Local, Bookmark
    ''' and File.
    ''' </summary>
    Public Enum HyperlinkType
        Web = M.HyperlinkType.Web
        Url = M.HyperlinkType.Url
    End Enum

    Public Enum OutlineLevel
        BodyText = M.OutlineLevel.BodyText
    End Enum

End Namespace

Namespace MigraDoc.DocumentObjectModel.Tables

    <Flags>
    Public Enum Edge
        Top = M.Tables.Edge.Top
        Left = M.Tables.Edge.Left
        Bottom = M.Tables.Edge.Bottom
        Right = M.Tables.Edge.Right
        Horizontal = M.Tables.Edge.Horizontal
        Vertical = M.Tables.Edge.Vertical
        Box = M.Tables.Edge.Box
        Interior = M.Tables.Edge.Interior
    End Enum

    Public Enum VerticalAlignment
        Center = M.Tables.VerticalAlignment.Center
    End Enum

    Public Enum RowHeightRule
        Auto = M.Tables.RowHeightRule.Auto
        Exactly = M.Tables.RowHeightRule.Exactly
    End Enum

End Namespace

Namespace MigraDoc.DocumentObjectModel.Shapes

    Public Enum ShapePosition
        Undefined = M.Shapes.ShapePosition.Undefined
        Left = M.Shapes.ShapePosition.Left
        Right = M.Shapes.ShapePosition.Right
        Center = M.Shapes.ShapePosition.Center
        Top = M.Shapes.ShapePosition.Top
        Bottom = M.Shapes.ShapePosition.Bottom
    End Enum

    Public Enum RelativeVertical
        Line = M.Shapes.RelativeVertical.Line
        Margin = M.Shapes.RelativeVertical.Margin
        Page = M.Shapes.RelativeVertical.Page
        Paragraph = M.Shapes.RelativeVertical.Paragraph
    End Enum

    Public Enum RelativeHorizontal
        Column = M.Shapes.RelativeHorizontal.Column
        Margin = M.Shapes.RelativeHorizontal.Margin
        Page = M.Shapes.RelativeHorizontal.Page
    End Enum

    Public Enum WrapStyle
        None = M.Shapes.WrapStyle.None
        Through = M.Shapes.WrapStyle.Through
    End Enum

End Namespace
