' Sets up the MigraDoc styles a report uses before content is added. Each routine gives the Normal
' style a font and adds a "Table" style built on Normal. Most routines also put a right-aligned
' tab stop at the printable line length in the Header style, and sometimes in the Footer style, so
' text after a tab lines up at the right margin. The routines differ in how they detect landscape
' (the document's own page setup or the printer's default page settings) and in which of the fonts
' fontV, fontM and fontF they apply. Fonts are cloned, so each style gets its own copy and the
' caller's font objects stay separate.
Option Strict Off
Imports Tipovi

Partial Public Class Exporter : Implements IDisposable
    Private ImaVisePdva As Integer
    ''' <summary>
    ''' Money amounts are held as Decimal so sums keep exact decimal digits without binary
    ''' floating-point rounding.
    ''' </summary>
    Private decPorezNabava As Decimal
    Private decIznosNabava As Decimal
    Private decUkupnoNabava As Decimal
    Private decPorezProdaja As Decimal
    Private decIznosProdaja As Decimal
    Private decUkupnoProdaja As Decimal
#Region "Define Style"
    ''' <summary>
    ''' Diferent style definition for Landscape and Portrait A4
    ''' </summary>
    ''' <param name="document"></param>
    ''' <param name="fontV"></param>
    ''' <param name="fontM"></param>
    ''' <param name="fontF"></param>
    ''' <remarks>
    ''' Style linkage and value like font and format must be defined with hardcode,
    ''' and only here can be changed, because physical place in Document is in Header / Footer.
    ''' Style could be defined and changed in every scope begore using it in Paragraph - Object.
    ''' </remarks>
    Private Sub DefinirajStiloveLANDSCAPE(ByVal document As MigraDoc.DocumentObjectModel.Document, ByVal fontV As MigraDoc.DocumentObjectModel.Font, ByVal fontM As MigraDoc.DocumentObjectModel.Font, ByVal fontF As MigraDoc.DocumentObjectModel.Font)
        document.Styles("Normal").Font = fontM.Clone
        'Header
        document.Styles("Header").Font = fontV.Clone

        ' Only the font is set here; every other Table attribute comes from Normal, which already
        ' carries fontM. No tab stops are added in this landscape variant.
        document.Styles.AddStyle("Table", "Normal").Font = fontV.Clone

    End Sub ' DefinirajStiloveLANDSCAPE

    ''' <summary>
    ''' Orientation is read from document.DefaultPageSetup. The header tab position is computed
    ''' first, and the Table style below reuses it.
    ''' </summary>
    Private Sub DefinirajStilove(ByVal document As MigraDoc.DocumentObjectModel.Document, ByVal _PostavkePrintera As System.Drawing.Printing.PrinterSettings, ByVal fontV As MigraDoc.DocumentObjectModel.Font, ByVal fontM As MigraDoc.DocumentObjectModel.Font, ByVal fontF As MigraDoc.DocumentObjectModel.Font)
        document.Styles("Normal").Font = fontM.Clone
        Dim PostaviVialKe As String
        'Header
        With document.Styles("Header")
            PostaviVialKe = String.Empty
            ' In landscape the code takes PageHeight as the line length, so it treats the stored
            ' width and height as portrait values. For example, A4 is 29.7 cm high, and with 2.5
            ' cm margins on each side this gives "24.7cm".
            If document.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape Then
                PostaviVialKe = CStr(document.DefaultPageSetup.PageHeight.Centimeter - document.DefaultPageSetup.LeftMargin.Centimeter - document.DefaultPageSetup.RightMargin.Centimeter) & "cm"
            Else
                ' Example: A4 is 21 cm wide; with 2.5 cm left and right margins this gives "16cm", the
                ' printable right edge, as tab stops are measured from the left margin.
                PostaviVialKe = (document.DefaultPageSetup.PageWidth.Centimeter - document.DefaultPageSetup.LeftMargin.Centimeter - document.DefaultPageSetup.RightMargin.Centimeter).ToString & "cm"
            End If
            ' Text after a tab in a header paragraph ends at the right margin.
            .ParagraphFormat.AddTabStop(PostaviVialKe, MigraDoc.DocumentObjectModel.TabAlignment.Right)
            .Font = fontV.Clone
        End With

        With document.Styles.AddStyle("Table", "Normal")
            .Font = fontM.Clone
            ' At this point PostaviVialKe still holds the header value, so the Table tab stop
            ' (default alignment) sits at the same position. Moving this block after the footer
            ' block would still give the same number only because the formula is identical.
            .ParagraphFormat.AddTabStop(PostaviVialKe)
        End With

        'Footer
        With document.Styles("Footer")
            ' The value is reset and worked out again for the footer with the same formula used
            ' for the header.
            PostaviVialKe = String.Empty
            If document.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape Then
                PostaviVialKe = CStr(document.DefaultPageSetup.PageHeight.Centimeter - document.DefaultPageSetup.LeftMargin.Centimeter - document.DefaultPageSetup.RightMargin.Centimeter) & "cm"
            Else
                PostaviVialKe = (document.DefaultPageSetup.PageWidth.Centimeter - document.DefaultPageSetup.LeftMargin.Centimeter - document.DefaultPageSetup.RightMargin.Centimeter).ToString & "cm"
            End If
            .ParagraphFormat.AddTabStop(PostaviVialKe, MigraDoc.DocumentObjectModel.TabAlignment.Right)
            ' fontF is applied only to the footer.
            .Font = fontF.Clone
        End With

    End Sub ' DefinirajStilove

    Private Sub DefinirajURAIRA(ByVal document As MigraDoc.DocumentObjectModel.Document, ByVal _PostavkePrintera As System.Drawing.Printing.PrinterSettings, ByVal fontV As MigraDoc.DocumentObjectModel.Font, ByVal fontM As MigraDoc.DocumentObjectModel.Font, ByVal fontF As MigraDoc.DocumentObjectModel.Font)
        document.Styles("Normal").Font = fontM.Clone
        Dim PostaviVialKe As String
        'Header
        With document.Styles("Header")
            PostaviVialKe = String.Empty
            ' Landscape is taken from the printer's default page settings rather than the
            ' document's Orientation. The PageHeight branch therefore follows the printer, even if
            ' the document is set differently.
            If _PostavkePrintera.DefaultPageSettings.Landscape Then
                PostaviVialKe = CStr(document.DefaultPageSetup.PageHeight.Centimeter - document.DefaultPageSetup.LeftMargin.Centimeter - document.DefaultPageSetup.RightMargin.Centimeter) & "cm"
            Else
                PostaviVialKe = (document.DefaultPageSetup.PageWidth.Centimeter - document.DefaultPageSetup.LeftMargin.Centimeter - document.DefaultPageSetup.RightMargin.Centimeter).ToString & "cm"
            End If
            .ParagraphFormat.AddTabStop(PostaviVialKe, MigraDoc.DocumentObjectModel.TabAlignment.Right)
            .Font = fontV.Clone
        End With

        With document.Styles.AddStyle("Table", "Normal")
            ' Unlike DefinirajStilove, the Table style here uses the header font fontV. The Footer
            ' style is not changed.
            .Font = fontV.Clone
            .ParagraphFormat.AddTabStop(PostaviVialKe)
        End With

    End Sub ' DefinirajURAIRA

    Private Sub DefinirajStiloveOstalo(ByVal document As MigraDoc.DocumentObjectModel.Document, ByVal _PostavkePrintera As System.Drawing.Printing.PrinterSettings, ByVal fontM As MigraDoc.DocumentObjectModel.Font)
        document.Styles("Normal").Font = fontM.Clone
        'Header
        With document.Styles("Header")
            Dim PostaviVialKe As String = String.Empty
            ' The header gets only the tab stop; its font is left as it is.
            If _PostavkePrintera.DefaultPageSettings.Landscape Then
                PostaviVialKe = CStr(document.DefaultPageSetup.PageHeight.Centimeter - document.DefaultPageSetup.LeftMargin.Centimeter - document.DefaultPageSetup.RightMargin.Centimeter) & "cm"
            Else
                PostaviVialKe = (document.DefaultPageSetup.PageWidth.Centimeter - document.DefaultPageSetup.LeftMargin.Centimeter - document.DefaultPageSetup.RightMargin.Centimeter).ToString & "cm"
            End If
            .ParagraphFormat.AddTabStop(PostaviVialKe, MigraDoc.DocumentObjectModel.TabAlignment.Right)
        End With

        'Footer
        With document.Styles("Footer")
            .Font = fontM.Clone
            ' This gives the footer's top border the same color as the footer text.
            .ParagraphFormat.Borders.Top.Color = fontM.Color
        End With

        With document.Styles.AddStyle("Table", "Normal")
            ' Only the name and size are copied from fontM. Other font attributes come from the
            ' Normal base style, which already holds a clone of fontM.
            .Font.Name = fontM.Name
            .Font.Size = fontM.Size
        End With

    End Sub ' DefinirajStiloveOstalo
#End Region
    Private _AutoImageWidth As Double = 0
    Private _AutoImageHeight As Double = 0
    ''' <summary>
    ''' Flag for the IDisposable implementation; it starts as False.
    ''' </summary>
    Private disposedValue As Boolean = False
End Class
