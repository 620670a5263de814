Option Compare Text

Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Shapes
Imports System.IO
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Styles
Imports System.Drawing.Printing
Imports System.Text
Imports NPOI
Imports Coder

Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' Returns True once the file is written, and opened when pokreni is True. Exceptions thrown
    ''' while deleting, rendering or opening the file are caught, shown in a message box and turned
    ''' into False. Exceptions raised while the document is being built, such as the column-setup
    ''' exceptions thrown below, are outside the Try and reach the caller. _IspisUOsnovnojValuti is
    ''' compared with 2 to choose foreign-currency printing. _Sustav 0 selects NaslovFaktura and the
    ''' ...Veleprodaja company settings, and any other value selects NaslovFakturaMalo and the
    ''' ...Maloprodaja ones; _Sustav is also passed to MaloprodajaIsipisRacun, which picks the
    ''' totals routine.
    ''' </summary>
    Public Function ExportFakture(ByVal _filename As String, ByVal file_format As Integer, ByVal _Sustav As Integer, ByVal _IspisUOsnovnomJeziku As Boolean, ByVal _IspisUOsnovnojValuti As Byte, ByVal _IspisPDF417 As Boolean, _PostavkePrintera As PrinterSettings, kPrintanje As Printanje, Optional pokreni As Boolean = True) As Boolean

        Dim _Row As DataRow = Nothing
        Dim Document As New Document
        Document.Info.Author = "inFarkturiranje"
        Document.Info.Comment = "inFarkturiranje 1.0" + vbNewLine + "http://www.product.example"

        ' A DocumentOrientation above -1 is assigned straight to MigraDoc's Orientation and
        ' overrides the printer. A value of -1 or less falls back to the printer's Landscape flag.
        ' The chosen orientation later decides which page dimension becomes the usable line width.
        If bPredlozakFaktura.DocumentOrientation > -1 Then
            Document.DefaultPageSetup.Orientation = bPredlozakFaktura.DocumentOrientation
        Else
            'ovo je boolean
            If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
                Document.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
            Else
                Document.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
            End If

        End If


        Dim w As Unit
        Dim h As Unit
        ' Maps the printer's paper kind onto a MigraDoc PageFormat, grouping rotated, transverse,
        ' extra, small and plus variants with their base size, so A4Rotated still yields A4. Kinds
        ' listed without a body, and kinds not listed at all, leave PageFormat as it was, so
        ' GetPageSize below works with whatever format the document already had.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case PaperKind.A4, PaperKind.A4Small, PaperKind.A4Extra, PaperKind.A4Transverse, PaperKind.A4Plus, PaperKind.A4Rotated
                Document.DefaultPageSetup.PageFormat = PageFormat.A4
                Exit Select
            Case PaperKind.A2
                Document.DefaultPageSetup.PageFormat = PageFormat.A2
                Exit Select
            Case PaperKind.A3, PaperKind.A3Extra, PaperKind.A3Transverse, PaperKind.A3ExtraTransverse, PaperKind.A3Rotated
                Document.DefaultPageSetup.PageFormat = PageFormat.A3
                Exit Select
            Case PaperKind.A5, PaperKind.A5Transverse, PaperKind.A5Extra, PaperKind.A5Rotated
                Document.DefaultPageSetup.PageFormat = PageFormat.A5
                Exit Select
            Case PaperKind.A6, PaperKind.A6Rotated
                Document.DefaultPageSetup.PageFormat = PageFormat.A6
                Exit Select
            Case PaperKind.B5, PaperKind.B5Envelope, PaperKind.B5Transverse, PaperKind.B5Extra, PaperKind.B5JisRotated
                Document.DefaultPageSetup.PageFormat = PageFormat.B5
                Exit Select
            Case PaperKind.Ledger
                Document.DefaultPageSetup.PageFormat = PageFormat.Ledger
                Exit Select
            Case PaperKind.Legal, PaperKind.LegalExtra
                Document.DefaultPageSetup.PageFormat = PageFormat.Legal
                Exit Select
            Case PaperKind.Letter, PaperKind.LetterSmall, PaperKind.LetterExtra, PaperKind.LetterTransverse, PaperKind.LetterExtraTransverse, PaperKind.LetterPlus, PaperKind.LetterRotated
                Document.DefaultPageSetup.PageFormat = PageFormat.Letter
                Exit Select
            Case PaperKind.Standard11x17
                Document.DefaultPageSetup.PageFormat = PageFormat.P11x17
                Exit Select
            Case PaperKind.Tabloid
            Case PaperKind.Statement
            Case PaperKind.Executive
            Case PaperKind.B4
            Case PaperKind.Folio
            Case PaperKind.Quarto
            Case PaperKind.Standard10x14
            Case PaperKind.TabloidExtra
            Case PaperKind.APlus
            Case PaperKind.BPlus
            Case PaperKind.JapaneseDoublePostcard
            Case PaperKind.JapaneseEnvelopeKakuNumber2
            Case PaperKind.JapaneseEnvelopeKakuNumber3
            Case PaperKind.JapaneseEnvelopeChouNumber3
            Case PaperKind.JapaneseEnvelopeChouNumber4
            Case PaperKind.B4JisRotated
            Case PaperKind.JapanesePostcardRotated
            Case PaperKind.JapaneseDoublePostcardRotated
        End Select


        ' GetPageSize fills w and h by reference with the chosen format's width and height, and
        ' these are written back as explicit page sizes. The same w and h feed the usable-width
        ' calculation further down, so they must be filled before it runs.
        PageSetup.GetPageSize(Document.DefaultPageSetup.PageFormat, w, h)
        Document.DefaultPageSetup.PageHeight = h
        Document.DefaultPageSetup.PageWidth = w

        ' Each template font is rebuilt as a MigraDoc Font from its name and size plus its bold,
        ' underline and italic flags, and gets the ARGB colour the template pairs with it:
        ' FakturaFontV with FakturaBojaHeader, FakturaFontM with FakturaBojaContent, and so on.
        ' All fonts are built once before the row loop and cloned wherever they are used, so no
        ' font object is assigned to two document elements.
        Dim FakturaFontV As New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size) With {
            .Bold = bPredlozakFaktura.FakturaFontV.Bold,
            .Underline = bPredlozakFaktura.FakturaFontV.Underline,
            .Italic = bPredlozakFaktura.FakturaFontV.Italic
        }
        FakturaFontV.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        Dim FakturaFontM As New Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size) With {
            .Bold = bPredlozakFaktura.FakturaFontM.Bold,
            .Underline = bPredlozakFaktura.FakturaFontM.Underline,
            .Italic = bPredlozakFaktura.FakturaFontM.Italic
        }
        FakturaFontM.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim FakturaFontDodatni As New Font(bPredlozakFaktura.FakturaFontDodatno.Name, bPredlozakFaktura.FakturaFontDodatno.Size) With {
            .Bold = bPredlozakFaktura.FakturaFontDodatno.Bold,
            .Underline = bPredlozakFaktura.FakturaFontDodatno.Underline,
            .Italic = bPredlozakFaktura.FakturaFontDodatno.Italic
        }
        FakturaFontDodatni.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaFontDodatnoBoja.A, bPredlozakFaktura.FakturaFontDodatnoBoja.R, bPredlozakFaktura.FakturaFontDodatnoBoja.G, bPredlozakFaktura.FakturaFontDodatnoBoja.B)

        Dim FakturaInoKombiniraniFont As New Font(bPredlozakFaktura.FakturaInoKombiniraniFont.Name, bPredlozakFaktura.FakturaInoKombiniraniFont.Size) With {
            .Bold = bPredlozakFaktura.FakturaInoKombiniraniFont.Bold,
            .Underline = bPredlozakFaktura.FakturaInoKombiniraniFont.Underline,
            .Italic = bPredlozakFaktura.FakturaInoKombiniraniFont.Italic
        }
        FakturaInoKombiniraniFont.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaInoKombiniraniBoja.A, bPredlozakFaktura.FakturaInoKombiniraniBoja.R, bPredlozakFaktura.FakturaInoKombiniraniBoja.G, bPredlozakFaktura.FakturaInoKombiniraniBoja.B)

        ' The large combined font shares FakturaInoKombiniraniBoja with the regular combined font.
        ' It is only handed to the totals routines, while the regular one styles the converted
        ' cells of the item table and of the tax recap.
        Dim FakturaInoKombiniraniFontVeliki As New Font(bPredlozakFaktura.FakturaInoKombiniraniFontVeliki.Name, bPredlozakFaktura.FakturaInoKombiniraniFontVeliki.Size) With {
            .Bold = bPredlozakFaktura.FakturaInoKombiniraniFontVeliki.Bold,
            .Underline = bPredlozakFaktura.FakturaInoKombiniraniFontVeliki.Underline,
            .Italic = bPredlozakFaktura.FakturaInoKombiniraniFontVeliki.Italic
        }
        FakturaInoKombiniraniFontVeliki.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaInoKombiniraniBoja.A, bPredlozakFaktura.FakturaInoKombiniraniBoja.R, bPredlozakFaktura.FakturaInoKombiniraniBoja.G, bPredlozakFaktura.FakturaInoKombiniraniBoja.B)

        ' Built from the content font FakturaFontM but always bold, whatever the template says. It
        ' styles the column header row and the tax-recap headers, and it is the measuring font set
        ' just before the item table is built.
        Dim FakturaFontUkupno As New Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size) With {
            .Bold = True,
            .Underline = bPredlozakFaktura.FakturaFontM.Underline,
            .Italic = bPredlozakFaktura.FakturaFontM.Italic
        }
        ' Cloned before any flag is changed, so clearing Bold on the copy leaves FakturaFontUkupno
        ' bold. The copy stays bold unless FakturaUkupnoBold is False, and it is the font passed
        ' to both totals routines.
        Dim FakturaFontUkupnoNotBold = FakturaFontUkupno.Clone
        If bPredlozakFaktura.FakturaUkupnoBold = False Then FakturaFontUkupnoNotBold.Bold = False
        FakturaFontUkupno.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        ' The title font is also forced bold. It styles the recipient and invoice-data blocks, the
        ' numbered title line and the R1/R2 marks.
        Dim FakturaFontNaslov As New Font(bPredlozakFaktura.FakturaFontNaslov.Name, bPredlozakFaktura.FakturaFontNaslov.Size) With {
            .Bold = True,
            .Underline = bPredlozakFaktura.FakturaFontNaslov.Underline,
            .Italic = bPredlozakFaktura.FakturaFontNaslov.Italic
        }
        FakturaFontNaslov.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R, bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)

        Dim FakturaFontFooter As New Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size) With {
            .Bold = bPredlozakFaktura.FakturaFontF.Bold,
            .Underline = bPredlozakFaktura.FakturaFontF.Underline,
            .Italic = bPredlozakFaktura.FakturaFontF.Italic
        }
        FakturaFontFooter.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        ' Styles are defined on the document before the loop adds any section, so every section
        ' created below shares them, including the Heading1 style given to the title line.
        DefinirajStilove(Document, _PostavkePrintera, FakturaFontV, FakturaFontM, FakturaFontFooter)

        Document.Info.Title = "Račun"
        Document.Info.Subject = "Računi"
        Document.Info.Author = "inFarkturiranje"

        ' One TextMeasurement object serves all measuring. Its Font is reassigned with clones
        ' before each group of measurements, so every width or height taken below depends on which
        ' font was assigned last.
        Dim measure As TextMeasurement = New TextMeasurement(FakturaFontV)


        Dim _visina_dokumenta As Double
        ' _visina_dokumenta is the usable line width in millimetres: the page dimension that runs
        ' across the sheet minus the left and right margins. In landscape that dimension is h, in
        ' portrait it is w. Example: A4 portrait is 210 mm wide, so template margins of 2 cm and
        ' 1.5 cm give 210 − (20 + 15) = 175 mm. Column shares, the tax-recap columns, the stamp
        ' position and the signature frame width are all derived from this value.
        If Document.DefaultPageSetup.Orientation = Orientation.Landscape Then
            If bPredlozakFaktura.FakturaMargine = True Then
                _visina_dokumenta = h.Millimeter - (Document.DefaultPageSetup.RightMargin.Millimeter + Document.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                ' The template's left and right margins, which each section gets below, are
                ' subtracted.
                _visina_dokumenta = h.Millimeter - (Unit.FromCentimeter(bPredlozakFaktura.FakturaMargineLijevo).Millimeter + Unit.FromCentimeter(bPredlozakFaktura.FakturaMargineDesno).Millimeter)
            End If
        Else
            If bPredlozakFaktura.FakturaMargine = True Then
                _visina_dokumenta = w.Millimeter - (Document.DefaultPageSetup.RightMargin.Millimeter + Document.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                ' In portrait with template margins, the document defaults themselves are
                ' overwritten, so the subtraction on the next line uses the template values. Every
                ' section also gets the template margins again after it is created.
                Document.DefaultPageSetup.LeftMargin = Unit.FromCentimeter(bPredlozakFaktura.FakturaMargineLijevo)
                Document.DefaultPageSetup.RightMargin = Unit.FromCentimeter(bPredlozakFaktura.FakturaMargineDesno)
                _visina_dokumenta = w.Millimeter - (Document.DefaultPageSetup.RightMargin.Millimeter + Document.DefaultPageSetup.LeftMargin.Millimeter)

            End If

        End If
        Dim _visina_zaglavlje As Double
        Dim _X1 As Double
        measure.Font = FakturaFontUkupno.Clone


        ' _ispisValutePon is assigned only in the InozemniPitajValutaNacin 3 branch. It is the
        ' currency code printed after the converted values in the extra item rows and in the
        ' tax-recap rows.
        Dim _ispisValutePon As String

        Dim _IDValute As Integer

        Dim _Ino As Boolean
        Dim _ItemValuta As String

        Dim _ValutaJeManjaOdOsnovne As Boolean

        Dim _JeIspisanaValuta As Boolean
        ' Keeps the caller's language flag. Each row starts again from this value, because rows
        ' without a chosen language set _IspisUOsnovnomJeziku to True.
        Dim _IspisUOsnovnomJezikuZadano As Boolean = _IspisUOsnovnomJeziku

        ' One pass per invoice row. Language and currency are chosen first, then a new section is
        ' added and filled from header to footer. Every section lands in the same Document, so
        ' nothing is rendered until all rows have been processed.
        For _QRbroj = 0 To kPrintanje.Tablica.Rows.Count - 1
            _Row = kPrintanje.Tablica.Rows(_QRbroj)
            _IspisUOsnovnomJeziku = _IspisUOsnovnomJezikuZadano
            Dim daLiSeRadiVjezbovni As Boolean = True


            ' The base currency's Id for the invoice date is the default value of _IDValute, which
            ' KuneString later receives. The currency branches below replace it with the row's
            ' IDValuta when that currency is actually printed.
            _IDValute = kGlavna.DajParametarOsnovneValute("Id", _Row.Item("Datum"))
            _JeIspisanaValuta = False

            ' An IspisJezik that is empty or "0" means no language was chosen, so the base
            ' language is loaded and the row counts as printed in the base language. When a
            ' language is set, the caller's flag decides first. True loads the base language.
            ' False loads the row's language when IspisJezik is above -1, and the base language
            ' otherwise.
            If _Row.Item("IspisJezik").ToString.Length > 0 AndAlso _Row.Item("IspisJezik").ToString <> "0" Then
                If _IspisUOsnovnomJeziku = False Then
                    ' < 0 ispisuje u osnovnom
                    ' >0 ispisuje dokument u određenom jeziku
                    If CInt(_Row.Item("IspisJezik")) > -1 Then
                        ' daLiSeRadiVjezbovni starts as True for every row and is recomputed only
                        ' here, as a text comparison between IspisJezik and the base currency's Id
                        ' for the invoice date. It is handed to both totals routines and to the
                        ' check after them that can add two rows to _linija_ukupno.
                        daLiSeRadiVjezbovni = _Row.Item("IspisJezik").ToString = kGlavna.DajParametarOsnovneValute("Id", _Row.Item("Datum"))

                        ' The language is reloaded only when bTrenutniJezik holds a different
                        ' IDJezik, so consecutive rows in the same language reuse what is already
                        ' loaded. All bTrenutniJezik labels read further down depend on this
                        ' choice.
                        If bTrenutniJezik.IDJezik <> CInt(_Row.Item("IspisJezik")) Then bTrenutniJezik.UcitajJezik(_Row.Item("IspisJezik"))
                    Else
                        bTrenutniJezik.UcitajOsnovni()
                    End If
                Else
                    'ispis u osnovnom jeziku = da
                    bTrenutniJezik.UcitajOsnovni()
                End If
            Else
                'u kalkulaciji nije odabran jezik ispisa (null ili prazno)
                bTrenutniJezik.UcitajOsnovni()
                ' The parameter is ByVal but is changed inside the loop, for this row only: each
                ' row starts again from the caller's value.
                _IspisUOsnovnomJeziku = True
            End If


            ' Foreign printing needs both Ino equal to "1" and _IspisUOsnovnojValuti equal to 2.
            ' An IDValuta of 0 or above then prints the amounts in that currency: its code becomes
            ' the suffix on amounts, its Id goes to KuneString, and _JeIspisanaValuta switches on
            ' the bank-data lines and the second-currency logic. An IDValuta of -1 or below keeps
            ' the base currency's code.
            If _Row.Item("Ino").ToString = "1" AndAlso _IspisUOsnovnojValuti = 2 Then
                'inozemna faktura želimo ispisati u valuti
                If CInt(_Row.Item("IDValuta")) > -1 Then
                    'inozemna
                    _Ino = True
                    _ItemValuta = kGlavna.DajParametarValute("Id", _Row.Item("IDValuta").ToString, "Oznaka")
                    _IDValute = _Row.Item("IDValuta")
                    _JeIspisanaValuta = True
                Else
                    'domaća, veže se uz tečaj u trecajnici
                    _Ino = False
                    _ItemValuta = kGlavna.DajParametarOsnovneValute("Oznaka", _Row.Item("Datum"))
                End If
            Else
                'ispisuje u domaćoj valuti
                _Ino = False
                ' Printing in the base currency: amounts carry the base currency's code. When
                ' InozemniPitajValutaNacin is 3 and the row has a currency, that currency's code
                ' is kept in _ispisValutePon for the extra rows. A currency id of 0 or above also
                ' switches _IDValute and sets _JeIspisanaValuta.
                _ItemValuta = kGlavna.DajParametarOsnovneValute("Oznaka", _Row.Item("Datum"))
                If _Row.Item("IDValuta").ToString.Length > 0 Then
                    If bOpcijeOperater.InozemniPitajValutaNacin = 3 Then
                        If CInt(_Row.Item("IDValuta")) > -1 Then
                            'inozemna
                            _ispisValutePon = kGlavna.DajParametarValute("Id", _Row.Item("IDValuta").ToString, "Oznaka")
                            _IDValute = _Row.Item("IDValuta")
                            _JeIspisanaValuta = True
                        Else
                            'domaća, veže se uz tečaj u trecajnici
                            _ispisValutePon = kGlavna.DajParametarOsnovneValute("Oznaka", _Row.Item("Datum"))
                        End If
                    End If
                End If
            End If
            ' _ValutaJeManjaOdOsnovne decides between dividing and multiplying by the exchange
            ' rate in every conversion below. It is recomputed only for rows whose currency id is
            ' neither empty nor -1.
            If _Row.Item("IDValuta").ToString.Length > 0 AndAlso _Row.Item("IDValuta").ToString <> "-1" Then
                _ValutaJeManjaOdOsnovne = kGlavna.ValutaJeManjaOdOSnovne(_Row.Item("IDValuta"))
            End If

            Dim _iznosJedna As Double

            'dostavnice
            If CInt(_Row.Item("Dostavnice")) = 0 Then
                'racun
                If bPredlozakFaktura.FakturaArtikliSlika AndAlso _Row.Item("ImaSlike").ToString.Length > 0 AndAlso _Row.Item("ImaSlike").ToString <> "0" Then
                    ' _iznosJedna is an even split of the usable width in millimetres. On invoices
                    ' whose images are printed, the image height is taken off and 2 mm added back
                    ' before dividing by the number of visible columns. Example: 175 mm, a 2 cm
                    ' image and 8 visible columns give (175 − 20 + 2) / 8 = 19.625 mm. For
                    ' delivery notes it is a ninth of the width, and the fixed delivery-note
                    ' columns are built from it.
                    _iznosJedna = _visina_dokumenta - Unit.FromCentimeter(bPredlozakFaktura.FakturaArtikliSlikaVisina).Millimeter + 2
                    _iznosJedna = _iznosJedna / bPredlozakFaktura.BrojVidljivihKolona()
                Else
                    _iznosJedna = _visina_dokumenta
                    _iznosJedna = _iznosJedna / bPredlozakFaktura.BrojVidljivihKolona()
                End If
            Else
                'dostavnice
                _iznosJedna = _visina_dokumenta / 9

            End If

            'dodavanje page template
            Dim section As Section = Document.AddSection

            measure.Font = FakturaFontV.Clone
            ' FakturaHeader draws the section header, measured with the header font, and returns
            ' its height in millimetres. That height becomes the section's top margin below, so
            ' the body and every frame placed relative to the margin start under the header.
            _visina_zaglavlje = FakturaHeader(section, measure, _visina_dokumenta)

            measure.Font = FakturaFontNaslov.Clone

            ' mj collects the recipient block, one line per field, and _red_primatelj counts those
            ' lines. The count is later compared with the invoice-data block so that the two
            ' side-by-side blocks are sized to the longer of them.
            Dim mj As New StringBuilder
            Dim _red_primatelj As Integer = 0

            With mj
                If IsDBNull(_Row.Item("Partner")) = False Then
                    .Append(_Row.Item("Partner").ToString)
                    _red_primatelj += 1

                End If

                ' Dodatno goes under the partner name only when the company option asks for it and
                ' the value is neither DBNull nor empty.
                If bOpcijeTvrtka.PartnerIspisDodatno Then

                    If _Row.Item("Dodatno").Equals(DBNull.Value) = False AndAlso (_Row.Item("Dodatno").ToString).Length > 0 Then
                        .Append(vbNewLine & _Row.Item("Dodatno").ToString)
                        _red_primatelj += 1
                    End If

                End If

                ' Address and place are checked after Trim, so a value of blanks adds no line and
                ' no count.
                If IsDBNull(_Row.Item("Adresa")) = False AndAlso _Row.Item("Adresa").ToString.Trim.Length > 0 Then
                    .Append(vbNewLine)
                    .Append(_Row.Item("Adresa").ToString)
                    _red_primatelj += 1
                End If

                If IsDBNull(_Row.Item("Mjesto")) = False AndAlso _Row.Item("Mjesto").ToString.Trim.Length > 0 Then
                    .Append(vbNewLine)
                    .Append(_Row.Item("Mjesto").ToString)
                    _red_primatelj += 1
                    ' The country is written on the same line as the place, after a comma, so it
                    ' does not add to _red_primatelj.
                    If IsDBNull(_Row.Item("Drzava")) = False AndAlso _Row.Item("Drzava").ToString.Length > 0 Then
                        .Append(", ")
                        .Append(_Row.Item("Drzava").ToString)
                    End If

                End If

                ' With FakturaOIBPartnerLijevo, the registration number or OIB, plus the PDV_ID
                ' when PrimateljPDVID is on, go into the recipient block. Otherwise the same
                ' fields are appended to the invoice-data block further down, so each appears at
                ' most once.
                If bPredlozakFaktura.FakturaOIBPartnerLijevo = True Then

                    'maticni broj ili po novo OIB
                    If bOpcijeTvrtka.PartnerIspisMBOIB = MBOIB_TYPE.Maticni_Broj Then

                        If IsDBNull(_Row.Item("Maticni")) = False AndAlso _Row.Item("Maticni").ToString.Length > 0 Then
                            .Append(vbNewLine)
                            .Append(bTrenutniJezik.MB & _Row.Item("Maticni").ToString)
                            _red_primatelj += 1
                        End If
                    Else
                        If IsDBNull(_Row.Item("OIB")) = False AndAlso _Row.Item("OIB").ToString.Trim.Length > 0 Then
                            .Append(vbNewLine)
                            .Append(bTrenutniJezik.OIB_TEXT & _Row.Item("OIB").ToString)
                            _red_primatelj += 1
                        End If
                    End If


                    If bPredlozakFaktura.PrimateljPDVID = True Then
                        'porezni broj PDV_ID
                        If _Row.Item("PorezniBroj").ToString.Length > 0 Then
                            .Append(vbNewLine & bTrenutniJezik.PDV_ID & _Row.Item("PorezniBroj").ToString)
                            _red_primatelj += 1
                        End If

                    End If
                End If
            End With

            ' The header height returned by FakturaHeader becomes this section's top margin.
            ' Everything after it, including the frames positioned relative to the margin, is laid
            ' out from there.
            section.PageSetup.TopMargin = Unit.FromMillimeter(_visina_zaglavlje)

            ' Each section gets the template margins on its own. In landscape this is the only
            ' place they are applied, because the document defaults were left unchanged there.
            If Not bPredlozakFaktura.FakturaMargine Then
                section.PageSetup.LeftMargin = Unit.FromCentimeter(bPredlozakFaktura.FakturaMargineLijevo)
                section.PageSetup.RightMargin = Unit.FromCentimeter(bPredlozakFaktura.FakturaMargineDesno)
            End If


            ' Line metrics are taken with the title font set just before the recipient block was
            ' built, which is also the font both blocks are printed in.
            Dim line_height = measure.MeasureString("A", UnitType.Millimeter).Height

            Dim _headerhhprimatelj = _red_primatelj * line_height

            Dim _sirinaPrimatelj = measure.MeasureString(mj.ToString, UnitType.Millimeter).Width
            Dim _jednoslovo = measure.MeasureString("A", UnitType.Millimeter).Width

            Dim _sirina_tr As Double = _sirinaPrimatelj + _jednoslovo

            'NaslovFaktura
            Dim _RedaciFakture As Integer = 1

            ' Naslov collects the invoice-data block. _RedaciFakture starts at 1 for the date line
            ' and grows by one for every further line, each appended after a vbNewLine.
            Dim Naslov As String = String.Empty
            ' The optional text above the date takes a line of its own and is counted.
            If bPredlozakFaktura.FaktureTekstIznadDatuma AndAlso bPredlozakFaktura.FaktureTekstIznadDatumaTekst.Length > 0 Then
                Naslov = bPredlozakFaktura.FaktureTekstIznadDatumaTekst & vbNewLine
                _RedaciFakture = _RedaciFakture + 1
            End If

            ' FakturaIspisSatMinuta chooses dd.MM.yyyy HH:mm over dd.MM.yyyy. Apart from that,
            ' both branches build the same line: Sjediste and a comma when SjedisteDatumRacun is
            ' on, the optional FakturaTesktIspredDatuma prefix, then the date.
            If bOpcijeTvrtka.FakturaIspisSatMinuta Then

                If bPredlozakFaktura.SjedisteDatumRacun = True Then
                    If bOpcijeTvrtka.Sjediste.Length > 0 Then
                        If bPredlozakFaktura.FakturaTesktIspredDatumaBool Then
                            If bPredlozakFaktura.FakturaTesktIspredDatuma.Length > 0 Then
                                Naslov = Naslov & bOpcijeTvrtka.Sjediste & ", " & bPredlozakFaktura.FakturaTesktIspredDatuma & Format(_Row.Item("Datum"), "dd.MM.yyyy HH:mm")
                            Else
                                Naslov = Naslov & bOpcijeTvrtka.Sjediste & ", " & Format(_Row.Item("Datum"), "dd.MM.yyyy HH:mm")
                            End If

                        Else
                            Naslov = Naslov & bOpcijeTvrtka.Sjediste & ", " & Format(_Row.Item("Datum"), "dd.MM.yyyy HH:mm")

                        End If

                    End If
                Else
                    If bPredlozakFaktura.FakturaTesktIspredDatumaBool Then
                        If bPredlozakFaktura.FakturaTesktIspredDatuma.Length > 0 Then
                            Naslov = Naslov & bPredlozakFaktura.FakturaTesktIspredDatuma & Format(_Row.Item("Datum"), "dd.MM.yyyy HH:mm")
                        End If
                    Else
                        Naslov = Naslov & Format(_Row.Item("Datum"), "dd.MM.yyyy HH:mm")

                    End If

                End If

                ' When nothing at all was written, for example when SjedisteDatumRacun is on,
                ' Sjediste is empty and no text above the date exists, the bare date is used.
                If Naslov.Length = 0 Then
                    Naslov = Format(_Row.Item("Datum"), "dd.MM.yyyy HH:mm")
                End If
            Else
                If bPredlozakFaktura.SjedisteDatumRacun = True Then
                    If bOpcijeTvrtka.Sjediste.Length > 0 Then
                        If bPredlozakFaktura.FakturaTesktIspredDatumaBool Then
                            If bPredlozakFaktura.FakturaTesktIspredDatuma.Length > 0 Then
                                Naslov = Naslov & bOpcijeTvrtka.Sjediste & ", " & bPredlozakFaktura.FakturaTesktIspredDatuma & Format(_Row.Item("Datum"), "dd.MM.yyyy")
                            Else
                                Naslov = Naslov & bOpcijeTvrtka.Sjediste & ", " & Format(_Row.Item("Datum"), "dd.MM.yyyy")
                            End If

                        Else
                            Naslov = Naslov & bOpcijeTvrtka.Sjediste & ", " & Format(_Row.Item("Datum"), "dd.MM.yyyy")

                        End If

                    End If
                Else
                    If bPredlozakFaktura.FakturaTesktIspredDatumaBool Then
                        If bPredlozakFaktura.FakturaTesktIspredDatuma.Length > 0 Then
                            Naslov = Naslov & bPredlozakFaktura.FakturaTesktIspredDatuma & Format(_Row.Item("Datum"), "dd.MM.yyyy")
                        End If
                    Else
                        Naslov = Naslov & Format(_Row.Item("Datum"), "dd.MM.yyyy")

                    End If

                End If

                If Naslov.Length = 0 Then
                    Naslov = Format(_Row.Item("Datum"), "dd.MM.yyyy")
                End If
            End If


            ' This is where the identifiers go when they are not placed in the recipient block on
            ' the left. Each identifier that is printed adds one line to _RedaciFakture.
            If bPredlozakFaktura.FakturaOIBPartnerLijevo = False Then

                'porezni broj - matični broj
                If bOpcijeTvrtka.PartnerIspisMBOIB = MBOIB_TYPE.Maticni_Broj Then
                    If IsDBNull(_Row.Item("Maticni")) = False AndAlso _Row.Item("Maticni").ToString.Length > 0 Then
                        Naslov = Naslov & vbNewLine & bTrenutniJezik.MB & _Row.Item("Maticni").ToString
                        _RedaciFakture = _RedaciFakture + 1
                    End If
                Else
                    If IsDBNull(_Row.Item("OIB")) = False AndAlso _Row.Item("OIB").ToString.Trim.Length > 0 Then
                        Naslov = Naslov & vbNewLine & bTrenutniJezik.OIB_TEXT & _Row.Item("OIB").ToString
                        _RedaciFakture = _RedaciFakture + 1
                    End If
                End If

                If bPredlozakFaktura.PrimateljPDVID = True Then
                    'porezni broj PDV_ID
                    If _Row.Item("PorezniBroj").ToString.Length > 0 Then
                        Naslov = Naslov & vbNewLine & bTrenutniJezik.PDV_ID & _Row.Item("PorezniBroj").ToString
                        _RedaciFakture = _RedaciFakture + 1
                    End If

                End If
            End If
            ' Bank data and the exchange rate are printed only when the row's foreign currency is
            ' actually in use (_JeIspisanaValuta). Each line is also gated by its own template
            ' switch and a non-empty company value.
            If _JeIspisanaValuta Then
                'swift
                If bOpcijeTvrtka.SWIFT.Length > 0 AndAlso bPredlozakFaktura.FakturaInozemniSWIFT = True Then
                    Naslov = Naslov & vbNewLine & bTrenutniJezik.SWIFT_TEXT & bOpcijeTvrtka.SWIFT
                    _RedaciFakture = _RedaciFakture + 1
                End If
                'iban
                If bOpcijeTvrtka.IBAN.Length > 0 AndAlso bPredlozakFaktura.FakturaInozemniIBAN = True Then
                    Naslov = Naslov & vbNewLine & bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN
                    _RedaciFakture = _RedaciFakture + 1
                End If
                'devizni račun
                If bOpcijeTvrtka.DevizniRacun.Length > 0 AndAlso bPredlozakFaktura.FakturaInozemniDevizniRacun Then
                    If bTrenutniJezik.DevizniRacun.Length > 0 Then
                        Naslov = Naslov & vbNewLine & bTrenutniJezik.DevizniRacun & bOpcijeTvrtka.DevizniRacun
                    Else
                        ' When the current language has no DevizniRacun label, a fixed short label
                        ' is used instead.
                        Naslov = Naslov & vbNewLine & "Dev.rčn. : " & bOpcijeTvrtka.DevizniRacun
                    End If

                    _RedaciFakture = _RedaciFakture + 1
                End If
                'tečaj
                If bPredlozakFaktura.FakturaInozemniTecaj AndAlso _Row.Item("IDValuta").ToString.Length > 0 Then
                    ' The currency's display text comes from column Generirano1 of the first
                    ' currency-table row with this ID. No match adds no line, but the rate below
                    ' is still printed.
                    Dim _dataResult = kGlavna.TablicaValute.Select("ID = " & _Row.Item("IDValuta").ToString)

                    If _dataResult.Length > 0 Then
                        Naslov = Naslov & vbNewLine & bTrenutniJezik.VALUTA_TEXT & _dataResult(0).Item("Generirano1").ToString
                        _RedaciFakture = _RedaciFakture + 1
                    End If

                    ' The rate is printed with six decimals. On the same line it follows two
                    ' spaces and adds nothing to the count; on its own line it counts one.
                    If bPredlozakFaktura.FakturaInozemniTecajIstiRed = True Then
                        Naslov = Naslov & "  " & bTrenutniJezik.TECAJ_TEXT & FormatNumber(_Row.Item("Tecaj"), 6)
                    Else
                        Naslov = Naslov & vbNewLine & bTrenutniJezik.TECAJ_TEXT & FormatNumber(_Row.Item("Tecaj"), 6)
                        _RedaciFakture = _RedaciFakture + 1
                    End If

                End If
            End If

            ' Position 0 puts the payment method in this block. Positions 1 and 2 print it just
            ' above the item table, and higher positions print it after the amount in words.
            If bPredlozakFaktura.FakturaNacinPlacanja = True And bPredlozakFaktura.FakturaNacinPlacanjaPozicija = 0 Then
                Naslov = Naslov & vbNewLine & bTrenutniJezik.NacinPlacanja & _Row.Item("NacinPlacanja").ToString
                _RedaciFakture = _RedaciFakture + 1
            End If

            If bPredlozakFaktura.FakturaNaslovValutaPlacanja = True Then
                ' The due date is the invoice date plus Odgoda days, so Odgoda 30 prints the date
                ' thirty days after the invoice date.
                Naslov = Naslov & vbNewLine & bTrenutniJezik.ValutaPlacanja & Format(CDate(_Row.Item("Datum")).AddDays(CInt(_Row.Item("Odgoda"))), "dd.MM.yyyy")
                _RedaciFakture = _RedaciFakture + 1
            End If

            ' The delivery date falls back to the invoice date when DatumIsporuke is empty, so the
            ' line is always printed once the switch is on.
            If bPredlozakFaktura.FakturaDatumOtprema = True Then
                'datum otpreme
                If _Row.Item("DatumIsporuke").ToString.Length > 0 Then
                    Naslov = Naslov & vbNewLine & bTrenutniJezik.DatumIsporuke & Format(CDate(_Row.Item("DatumIsporuke")), "dd.MM.yyyy")
                Else
                    Naslov = Naslov & vbNewLine & bTrenutniJezik.DatumIsporuke & Format(CDate(_Row.Item("Datum")), "dd.MM.yyyy")
                End If

                _RedaciFakture = _RedaciFakture + 1
            End If

            If bPredlozakFaktura.FaktureBrojOdobrenje = True Then
                'odobrenje
                If bTrenutniJezik.PozivNaBroj.Length > 0 Then
                    ' Printed only when the language has a PozivNaBroj label. Model and PozivBroj
                    ' are joined with a space.
                    Naslov = Naslov & vbNewLine & bTrenutniJezik.PozivNaBroj & _Row.Item("Model").ToString & " " & _Row.Item("PozivBroj").ToString
                    _RedaciFakture = _RedaciFakture + 1
                End If
            End If

            If bPredlozakFaktura.FaktureIzradio = True Then
                ' Or evaluates both sides. The line is added when either the label or the Izradio
                ' value is non-empty.
                If bTrenutniJezik.FaktureIzradioTekst.Length > 0 Or _Row.Item("Izradio").ToString.Length > 0 Then
                    Naslov = Naslov & vbNewLine & bTrenutniJezik.FaktureIzradioTekst & _Row.Item("Izradio").ToString
                    _RedaciFakture = _RedaciFakture + 1
                End If
            End If

            ' Needs a non-empty FakturePoslovnaJedinicaTekst. The business-unit name comes from
            ' the Veleprodaja setting for _Sustav 0 and from the Maloprodaja setting otherwise.
            If bPredlozakFaktura.FakturePoslovnaJedinica = True Then
                If bPredlozakFaktura.FakturePoslovnaJedinicaTekst.Length > 0 Then
                    If _Sustav = 0 Then
                        Naslov = Naslov & vbNewLine & bPredlozakFaktura.FakturePoslovnaJedinicaTekst & bOpcijeTvrtka.FakturaNazivPoslovneVeleprodaja
                    Else
                        Naslov = Naslov & vbNewLine & bPredlozakFaktura.FakturePoslovnaJedinicaTekst & bOpcijeTvrtka.FakturaNazivPoslovneMaloprodaja
                    End If

                    _RedaciFakture = _RedaciFakture + 1
                End If
            End If


            ' When FakturaR1Alajn is 0, RacunR1 values 1 and 2 add R1 or R2 as a line of this
            ' block. When FakturaR1Alajn is 1, the mark is drawn in its own frame after the title
            ' instead. Other RacunR1 values print nothing.
            If bPredlozakFaktura.FakturaR1Alajn = 0 Then

                Select Case bPredlozakFaktura.RacunR1
                    Case 1
                        Naslov = Naslov & vbNewLine & "R1"
                        _RedaciFakture = _RedaciFakture + 1
                    Case 2
                        Naslov = Naslov & vbNewLine & "R2"
                        _RedaciFakture = _RedaciFakture + 1
                End Select
            End If

            'primatelj
            Dim _primateljString As String
            Dim _fakturaString As String

            Dim _maxRednihBrojeva As Integer

            ' FakturaPrimateljAlajn decides which block flows as a paragraph on the left and which
            ' sits in the right-hand frame. A value of 0 puts the recipient in the paragraph and
            ' the invoice data in the frame; any other value swaps them.
            If bPredlozakFaktura.FakturaPrimateljAlajn = 0 Then
                'gore faktura
                'dole primatelj
                _primateljString = mj.ToString
                _fakturaString = Naslov
                If _RedaciFakture > _red_primatelj Then
                    Dim _razlikaRedaka As Integer = _RedaciFakture - _red_primatelj

                    ' A text frame takes no room in the page flow, so the flowing paragraph is
                    ' padded with empty lines until it is at least as tall as the framed text, and
                    ' the title then starts below both. The loop runs _razlikaRedaka + 1 times: 6
                    ' invoice lines against 4 recipient lines append 3 line breaks.
                    For _v = 0 To _razlikaRedaka
                        _primateljString = _primateljString & vbNewLine
                    Next

                    ' _maxRednihBrojeva is the larger of the two line counts and sets the minimum
                    ' height of the frame.
                    _maxRednihBrojeva = _RedaciFakture
                Else
                    _maxRednihBrojeva = _red_primatelj
                End If
            Else
                _primateljString = Naslov
                _fakturaString = mj.ToString
                If _RedaciFakture > _red_primatelj Then
                    _maxRednihBrojeva = _RedaciFakture
                Else

                    ' Here the invoice data flows and the recipient is framed, so the invoice-data
                    ' text is padded whenever the recipient block has as many lines or more. Equal
                    ' counts still append one break.
                    Dim _razlikaRedaka As Integer = _red_primatelj - _RedaciFakture

                    For _v = 0 To _razlikaRedaka
                        _primateljString = _primateljString & vbNewLine
                    Next


                    _maxRednihBrojeva = _red_primatelj
                End If
            End If

            Dim _primateljText As Paragraph
            'primatelj
            _primateljText = section.AddParagraph(_primateljString)
            ' The flowing block gets the title font and the template's spacing above it, or 6 pt
            ' when that spacing is 0 or less. The frame's Top below uses the same value, so both
            ' blocks start level.
            _primateljText.Format.Font = FakturaFontNaslov.Clone
            If bPredlozakFaktura.FakturaRazmakZaglavljePrimatelj > 0 Then
                _primateljText.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakFaktura.FakturaRazmakZaglavljePrimatelj)
            Else
                _primateljText.Format.SpaceBefore = Unit.FromPoint(6)
            End If

            ' The frame is positioned relative to the margins, so its Top is measured from the top
            ' margin, which sits just under the header.
            Dim _primateljTextFrame As TextFrame = section.AddTextFrame
            _primateljText = _primateljTextFrame.AddParagraph(_fakturaString)

            _primateljTextFrame.RelativeVertical = RelativeVertical.Margin
            _primateljTextFrame.RelativeHorizontal = RelativeHorizontal.Margin

            _primateljText.Format.Alignment = ParagraphAlignment.Left
            _primateljText.Format.Font = FakturaFontNaslov.Clone

            If bPredlozakFaktura.FakturaRazmakZaglavljePrimatelj > 0 Then
                _primateljTextFrame.Top = Unit.FromCentimeter(bPredlozakFaktura.FakturaRazmakZaglavljePrimatelj)
            Else
                _primateljTextFrame.Top = Unit.FromPoint(6)
            End If

            ' The frame width is the measured width of its text plus one lowercase letter of
            ' slack, measured with the title font. ShapePosition.Right then aligns the frame to
            ' the right margin.
            _primateljTextFrame.Width = Unit.FromMillimeter(measure.MeasureString(_fakturaString, UnitType.Millimeter).Width + measure.MeasureString("a", UnitType.Millimeter).Width)
            _primateljTextFrame.Left = ShapePosition.Right

            ' The frame is made at least _maxRednihBrojeva line heights tall, the line count of
            ' the longer block. Example: 6 lines at 4.2 mm give 25.2 mm.
            If _primateljTextFrame.Height.Millimeter < _maxRednihBrojeva * measure.MeasureString("A", UnitType.Millimeter).Height Then _primateljTextFrame.Height = Unit.FromMillimeter(_maxRednihBrojeva * measure.MeasureString("A", UnitType.Millimeter).Height)
            ' _X1 is the frame's bottom in centimetres plus the title spacing:
            ' FakturaRazmakNaslov, or 0.25 cm when that is 0 or less. It becomes the Top of the
            ' R1/R2 frame. Example: Top 0.5 cm, height 2.52 cm and the default spacing give 3.27
            ' cm.
            _X1 = _primateljTextFrame.Top.Position.Centimeter + _primateljTextFrame.Height.Centimeter

            If bPredlozakFaktura.FakturaRazmakNaslov > 0 Then
                _X1 = _X1 + Unit.FromCentimeter(bPredlozakFaktura.FakturaRazmakNaslov).Centimeter
            Else
                _X1 = _X1 + Unit.FromCentimeter(0.25).Centimeter
            End If

            'dodavanje fiskalnog broja
            Dim _FiskalString As String = String.Empty

            ' The number shown in the title is chosen in order. First comes the stored
            ' FiskalniBroj, when fiscalisation is on and the row has one. Next, with
            ' FakturaIspisFiskal, Broj is joined by slashes with the business-unit name and device
            ' number for the chosen _Sustav. Otherwise the format comes from NumeriranjeRacuna.
            If kGlavna.Fiskalizacija AndAlso _Row.Item("FiskalniBroj").ToString.Length > 0 Then
                _FiskalString = _Row.Item("FiskalniBroj").ToString()

            ElseIf bOpcijeTvrtka.FakturaIspisFiskal Then
                'fiskal je ispisan
                If _Sustav = 0 Then
                    _FiskalString = _Row.Item("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovneVeleprodaja & "/" & bOpcijeTvrtka.FakturaBrojUredjajaVeleprodaja
                Else
                    _FiskalString = _Row.Item("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovneMaloprodaja & "/" & bOpcijeTvrtka.FakturaBrojUredjajaMaloprodaja
                End If

            Else
                ' Scheme 0 gives Broj padded to at least three digits, a slash and the four-digit
                ' year, so Broj 7 starts with "007/". Scheme 1 gives the year, a hyphen, the
                ' two-digit month and then the padded number with no separator before it. Any
                ' other value leaves the string empty.
                Select Case bOpcijeTvrtka.NumeriranjeRacuna
                    Case 0
                        _FiskalString = Format(_Row.Item("Broj"), "00#") & "/" & Format(_Row.Item("Datum"), "yyyy")

                    Case 1
                        _FiskalString = Format(_Row.Item("Datum"), "yyyy") & "-" & Format(_Row.Item("Datum"), "MM") & Format(_Row.Item("Broj"), "00#")

                    Case 2
                        If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                            Dim broj As String = bOpcijeTvrtka.NumeriranjeCustomString

                            ' Custom-pattern tokens are replaced in place. G, M and D tokens with
                            ' one to four letters use the .NET year, month and day format of the
                            ' same length. The one-letter forms need the % prefix, because a lone
                            ' "y", "M" or "d" would be read as a standard format rather than a
                            ' custom one.
                            broj = broj.Replace("<G>", Format(_Row.Item("Datum"), "%y"))
                            broj = broj.Replace("<GG>", Format(_Row.Item("Datum"), "yy"))
                            broj = broj.Replace("<GGG>", Format(_Row.Item("Datum"), "yyy"))
                            broj = broj.Replace("<GGGG>", Format(_Row.Item("Datum"), "yyyy"))

                            broj = broj.Replace("<M>", Format(_Row.Item("Datum"), "%M"))
                            broj = broj.Replace("<MM>", Format(_Row.Item("Datum"), "MM"))
                            broj = broj.Replace("<MMM>", Format(_Row.Item("Datum"), "MMM"))
                            broj = broj.Replace("<MMMM>", Format(_Row.Item("Datum"), "MMMM"))

                            broj = broj.Replace("<D>", Format(_Row.Item("Datum"), "%d"))
                            broj = broj.Replace("<DD>", Format(_Row.Item("Datum"), "dd"))
                            broj = broj.Replace("<DDD>", Format(_Row.Item("Datum"), "ddd"))
                            broj = broj.Replace("<DDDD>", Format(_Row.Item("Datum"), "dddd"))

                            ' <B> inserts Broj unpadded; the loop after it handles the padded
                            ' forms.
                            broj = broj.Replace("<B>", _Row.Item("Broj").ToString)
                            ' Tokens of two or more B's pad the number with zeros. For _i = 3
                            ' the token "<BBBB>" uses "000#", so Broj 7 becomes "0007". A token
                            ' cannot be longer than the string, so the string's current length
                            ' bounds the loop.
                            For _i = 1 To broj.Length - 1
                                ' Builds a token with _i + 1 letters B and a format of _i zeros
                                ' followed by #. For _i = 1 that is "<BB>" with "0#", so Broj 7
                                ' prints 07 and Broj 123 stays 123.
                                Dim _replaceString As String = "<"
                                For _a = 0 To _i
                                    _replaceString = _replaceString & "B"
                                Next
                                _replaceString = _replaceString & ">"

                                Dim _dostringProsti As String = String.Empty
                                For _b = 0 To _i - 1
                                    _dostringProsti = _dostringProsti & "0"
                                Next
                                _dostringProsti = _dostringProsti & "#"

                                broj = broj.Replace(_replaceString, Format(_Row.Item("Broj"), _dostringProsti))
                            Next

                            ' <DODATNO> becomes BrojDodatno, or is removed when BrojDodatno is
                            ' DBNull, so the token itself never reaches the print.
                            If IsDBNull(_Row.Item("BrojDodatno")) = False Then
                                broj = broj.Replace("<DODATNO>", _Row.Item("BrojDodatno").ToString)
                            Else
                                broj = broj.Replace("<DODATNO>", String.Empty)
                            End If

                            _FiskalString = broj
                        Else
                            ' An empty custom pattern falls back to the scheme 0 layout.
                            _FiskalString = Format(_Row.Item("Broj"), "00#") & "/" & Format(_Row.Item("Datum"), "yyyy")
                        End If
                End Select

            End If

            Dim _Naslov As String = String.Empty

            ' In the base language the title is the template's title text followed by the number,
            ' or "RAČUN br. " and the number when that text is empty. In another language it is
            ' the language's BrojRacuna label plus the number, and it stays empty when that label
            ' is empty.
            If _IspisUOsnovnomJeziku Then
                If _Sustav = 0 Then
                    If bPredlozakFaktura.NaslovFaktura.Length = 0 Then
                        _Naslov = "RAČUN br. " & _FiskalString
                    Else
                        _Naslov = bPredlozakFaktura.NaslovFaktura & _FiskalString
                    End If
                Else
                    If bPredlozakFaktura.NaslovFakturaMalo.Length = 0 Then
                        _Naslov = "RAČUN br. " & _FiskalString
                    Else
                        _Naslov = bPredlozakFaktura.NaslovFakturaMalo & _FiskalString
                    End If
                End If
            Else
                If bTrenutniJezik.BrojRacuna.Length > 0 Then
                    _Naslov = bTrenutniJezik.BrojRacuna & _FiskalString
                End If

            End If

            ' A new GUID names the temporary PDF417 bitmap, so each row writes its own file in the
            ' temp folder. Every AddImage call for the barcode in this pass refers to this row's
            ' file.
            Dim pos_guid As Guid = Guid.NewGuid()
            Dim _dostringJs As String = pos_guid.ToString & ".bmp"
            Dim _image As Shapes.Image = Nothing

            If _IspisPDF417 = True AndAlso bPredlozakFaktura.PDFBarcode = True Then
                ' DajPDF417 receives the buyer's name, address and place; the company's name,
                ' address and IBAN; the total, Model and PozivBroj; the title text; the base
                ' currency's Sifra for the date; and PDFBarcodeNEHRBool. The company's place is
                ' Posta, plus a space and Sjediste when Sjediste is not empty. The returned image
                ' is saved as a bitmap under the GUID name.
                DajPDF417(_Row.Item("Adresa").ToString, bOpcijeTvrtka.Adresa, bOpcijeTvrtka.IBAN, _Row.Item("Ukupno"), _Row.Item("Model").ToString, _Row.Item("Partner").ToString, bOpcijeTvrtka.NazivTvrtke, _Naslov, _Row.Item("Mjesto").ToString, bOpcijeTvrtka.Posta & IIf(String.IsNullOrEmpty(bOpcijeTvrtka.Sjediste), "", " " & bOpcijeTvrtka.Sjediste), _Row.Item("PozivBroj").ToString, kGlavna.DajParametarOsnovneValute("Sifra", _Row.Item("Datum")), bPredlozakFaktura.PDFBarcodeNEHRBool).Save(Path.GetTempPath & _dostringJs, System.Drawing.Imaging.ImageFormat.Bmp)

            End If


            ' PDFBarcodePozicija places the barcode. Values 0 and 1 put it before the title, 2 and
            ' 3 after the title, and 4 and above after the tax recap. Values 1, 3 and 5 align it
            ' to the right margin, and the others leave it at the left.
            If _IspisPDF417 = True AndAlso bPredlozakFaktura.PDFBarcode = True AndAlso bPredlozakFaktura.PDFBarcodePozicija < 2 Then
                'pdf417 jest uključen
                _image = section.AddImage(Path.GetTempPath() & _dostringJs)
                If bPredlozakFaktura.PDFBarcodeMarginTop > 0 Then
                    _image.WrapFormat.DistanceTop = Unit.FromMillimeter(bPredlozakFaktura.PDFBarcodeMarginTop)
                End If
                If bPredlozakFaktura.PDFBarcodeMarginBottom > 0 Then
                    _image.WrapFormat.DistanceBottom = Unit.FromMillimeter(bPredlozakFaktura.PDFBarcodeMarginBottom)
                End If

                _image.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                ' The image is anchored vertically to the paragraph where it is inserted and
                ' horizontally to the margin; the optional distances set the gap above and below
                ' it.
                _image.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph

                If bPredlozakFaktura.PDFBarcodePozicija = 1 Then
                    _image.Left = MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right


                End If

            End If

            Dim _paragraph As Paragraph

            ' The title line is centred in the Heading1 style and then given the title font
            ' directly.
            _paragraph = section.AddParagraph(_Naslov)
            _paragraph.Style = "Heading1"
            _paragraph.Format.Alignment = ParagraphAlignment.Center
            _paragraph.Format.Font = FakturaFontNaslov.Clone

            ' With FakturaR1Alajn 1, the R1 or R2 mark goes into a small right-aligned frame whose
            ' Top is _X1, just under the recipient/invoice frame plus the title spacing. The frame
            ' is as wide as two capital letters and as high as one line of the title font.
            If bPredlozakFaktura.FakturaR1Alajn = 1 And bPredlozakFaktura.RacunR1 > 0 Then
                Dim _textframe As TextFrame
                Select Case bPredlozakFaktura.RacunR1
                    Case 1
                        _textframe = section.AddTextFrame
                        _textframe.Top = Unit.FromCentimeter(_X1)

                        Dim _y1 As Paragraph = _textframe.AddParagraph("R1")
                        _y1.Format.Font = FakturaFontNaslov.Clone
                        _textframe.RelativeVertical = RelativeVertical.Margin
                        _textframe.RelativeHorizontal = RelativeHorizontal.Margin
                        _textframe.Width = Unit.FromMillimeter(measure.MeasureString("AA", UnitType.Millimeter).Width)
                        _textframe.Height = Unit.FromMillimeter(measure.MeasureString("A", UnitType.Millimeter).Height)
                        _textframe.Left = ShapePosition.Right
                    Case 2
                        _textframe = section.AddTextFrame
                        _textframe.Top = Unit.FromCentimeter(_X1)

                        Dim _y1 As Paragraph = _textframe.AddParagraph("R2")
                        _y1.Format.Font = FakturaFontNaslov.Clone
                        _textframe.RelativeVertical = RelativeVertical.Margin
                        _textframe.RelativeHorizontal = RelativeHorizontal.Margin
                        _textframe.Width = Unit.FromMillimeter(measure.MeasureString("AA", UnitType.Millimeter).Width)
                        _textframe.Height = Unit.FromMillimeter(measure.MeasureString("A", UnitType.Millimeter).Height)
                        _textframe.Left = ShapePosition.Right
                End Select
                'dodati r1 i r2, ovisno o postavkama
            End If
            ' The spacing above and below the title is FakturaRazmakNaslov, or 0.25 cm otherwise.
            ' This matches the spacing added into _X1, so the R1/R2 frame lines up with the title.
            If bPredlozakFaktura.FakturaRazmakNaslov > 0 Then
                _paragraph.Format.SpaceAfter = Unit.FromCentimeter(bPredlozakFaktura.FakturaRazmakNaslov)
                _paragraph.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakFaktura.FakturaRazmakNaslov)
            Else
                _paragraph.Format.SpaceAfter = Unit.FromCentimeter(0.25)
                _paragraph.Format.SpaceBefore = Unit.FromCentimeter(0.25)
            End If
            ' Positions 2 and 3 place the barcode right after the title, and 3 aligns it to the
            ' right.
            If _IspisPDF417 = True AndAlso bPredlozakFaktura.PDFBarcode = True AndAlso bPredlozakFaktura.PDFBarcodePozicija > 1 AndAlso bPredlozakFaktura.PDFBarcodePozicija < 4 Then
                _image = section.AddImage(Path.GetTempPath() & _dostringJs)
                If bPredlozakFaktura.PDFBarcodeMarginTop > 0 Then
                    _image.WrapFormat.DistanceTop = Unit.FromMillimeter(bPredlozakFaktura.PDFBarcodeMarginTop)
                End If
                If bPredlozakFaktura.PDFBarcodeMarginBottom > 0 Then
                    _image.WrapFormat.DistanceBottom = Unit.FromMillimeter(bPredlozakFaktura.PDFBarcodeMarginBottom)
                End If

                _image.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                _image.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph

                If bPredlozakFaktura.PDFBarcodePozicija = 3 Then
                    _image.Left = MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right


                End If

            End If


            ' A reversal reference is printed only when Storno is 1 and the total is zero or
            ' negative. The text comes from kFakture.DajStornoRacunString for this row's ID and is
            ' skipped when empty.
            If _Row.Item("Storno").ToString.Length > 0 AndAlso CInt(_Row.Item("Storno")) = 1 Then
                'faktura je storno
                Dim _StornoRacun As String = String.Empty

                If CDec(_Row.Item("Ukupno")) <= 0 Then
                    'stvarno je storno

                    _StornoRacun = kFakture.DajStornoRacunString(_Row.Item("ID").ToString)

                    If _StornoRacun.Length > 0 Then
                        _paragraph = section.AddParagraph(_StornoRacun)
                        _paragraph.Format.SpaceAfter = Unit.FromCentimeter(0.25)

                    End If
                End If

            End If


            ' The template's text before the items is passed through kGlavna.DokumentDajKomentar
            ' together with this row and its number string. The result is printed with 0.25 cm of
            ' space above and below.
            If bPredlozakFaktura.FakturaTekstPrijeArtikala.Length > 0 Then
                Dim _StringAartikala As String = kGlavna.DokumentDajKomentar(bPredlozakFaktura.FakturaTekstPrijeArtikala, _Row, _FiskalString, Tipovi.Class1.ArtikalDodatnoParent.Faktura)

                _paragraph = section.AddParagraph(_StringAartikala)
                _paragraph.Format.SpaceAfter = Unit.FromCentimeter(0.25)
                _paragraph.Format.SpaceBefore = Unit.FromCentimeter(0.25)

            End If

            ' Payment-method positions 1 (left) and 2 (right) print the method in the content font
            ' just above the item table, with no spacing around it.
            If bPredlozakFaktura.FakturaNacinPlacanja = True And bPredlozakFaktura.FakturaNacinPlacanjaPozicija > 0 And bPredlozakFaktura.FakturaNacinPlacanjaPozicija < 3 Then
                'dodati nacin placanja
                _paragraph = section.AddParagraph(bTrenutniJezik.NacinPlacanja & _Row.Item("NacinPlacanja").ToString)
                _paragraph.Format.Font = FakturaFontM.Clone

                If bPredlozakFaktura.FakturaNacinPlacanjaPozicija = 1 Then
                    _paragraph.Format.Alignment = ParagraphAlignment.Left
                Else
                    _paragraph.Format.Alignment = ParagraphAlignment.Right
                End If

                _paragraph.Format.SpaceAfter = Unit.FromCentimeter(0)
                _paragraph.Format.SpaceBefore = Unit.FromCentimeter(0)
            End If

            'tablica artikala
            Dim table As Table = section.AddTable

            measure.Font = FakturaFontUkupno.Clone

            Dim _objekt1 As SortableBindingList(Of Kolona) = bPredlozakFaktura.RedosljedKolona

            ' Visible columns, ordered by RedniBroj. LINQ runs the query again each time it is
            ' enumerated, so every item row walks RedosljedKolona as it currently stands.
            Dim _kolonaModel = From k In _objekt1 Where k.Vidljiva = True Order By k.RedniBroj Select k

            Dim _iznosCentimetara As Single

            ' _iznosCentimetara is one hundredth of the usable width, less the image height and 2
            ' mm when images are on. RedosljedKolonaNapraviPDFKolone receives it together with the
            ' total from KoloneFillUkupno. Example: 175 mm and a 2 cm image give (175 − 22) / 100
            ' = 1.53.
            If bPredlozakFaktura.FakturaArtikliSlika Then
                _iznosCentimetara = (_visina_dokumenta - (Unit.FromCentimeter(bPredlozakFaktura.FakturaArtikliSlikaVisina).Millimeter + 2)) / 100.0
            Else
                _iznosCentimetara = (_visina_dokumenta) / 100.0
            End If

            Dim _columnNac As Column


            If CInt(_Row.Item("Dostavnice")) = 0 Then
                If bPredlozakFaktura.FakturaArtikliSlika AndAlso _Row.Item("ImaSlike").ToString.Length > 0 AndAlso _Row.Item("ImaSlike").ToString <> "0" Then
                    ' The image column is created only when this invoice has images. It is the
                    ' image height plus 0.2 cm wide and becomes column 0, so every other column
                    ' index moves up by one.
                    _columnNac = table.AddColumn(Unit.FromCentimeter(bPredlozakFaktura.FakturaArtikliSlikaVisina + 0.2))
                    _columnNac.Format.Alignment = ParagraphAlignment.Left
                End If


                Dim _fil As Single = bPredlozakFaktura.KoloneFillUkupno()


                ' RedosljedKolonaNapraviPDFKolone adds the visible columns. A False result throws,
                ' and because this point is outside the Try block, the exception leaves
                ' ExportFakture instead of becoming a False return.
                If RedosljedKolonaNapraviPDFKolone(bPredlozakFaktura.RedosljedKolona, table, _columnNac, _iznosCentimetara, _fil) = False Then Throw New Exception("Greška kod izrade kolona")
            Else
                ' Delivery notes use seven fixed columns: the first 2.5 shares of _iznosJedna
                ' wide, five of one share each, and a last column added with no width. With 175 mm
                ' that is 48.6 mm followed by five columns of 19.4 mm.
                _columnNac = table.AddColumn(Unit.FromMillimeter(_iznosJedna * 2.5))
                _columnNac = table.AddColumn(Unit.FromMillimeter(_iznosJedna))
                _columnNac.Format.Alignment = ParagraphAlignment.Center

                _columnNac = table.AddColumn(Unit.FromMillimeter(_iznosJedna))
                _columnNac.Format.Alignment = ParagraphAlignment.Right

                _columnNac = table.AddColumn(Unit.FromMillimeter(_iznosJedna))
                _columnNac.Format.Alignment = ParagraphAlignment.Right

                _columnNac = table.AddColumn(Unit.FromMillimeter(_iznosJedna))
                _columnNac.Format.Alignment = ParagraphAlignment.Right

                _columnNac = table.AddColumn(Unit.FromMillimeter(_iznosJedna))
                _columnNac.Format.Alignment = ParagraphAlignment.Right

                _columnNac = table.AddColumn()
                _columnNac.Format.Alignment = ParagraphAlignment.Right
            End If

            'zaglavlje artikala


            Dim _RedoviArtikli() As DataRow
            ' Item rows for this invoice come from TablicaArtikli, filtered by the row's ID as
            ' text and sorted by rbr.
            _RedoviArtikli = kPrintanje.TablicaArtikli.Select("IDFakture = " & _Row.Item("ID").ToString, "rbr")

            Dim j As Integer = 0

            Dim _row_ As Row
            Dim cellNac As Cell
            Dim cellSlika As Cell

            ' The first table row is the header, in the bold totals font. The edge settings after
            ' the items treat row 0 as this header and row 1 as the first item.
            _row_ = table.AddRow()
            _row_.Format.Font = FakturaFontUkupno.Clone

            'dostavnice
            Dim dostavnice_nabavna As Integer
            Dim dostavnice_rabat As Integer
            Dim dostavnice_popust As Integer
            Dim dostavnice_rabatPosto As Integer
            Dim dostavnice_popustPosto As Integer
            Dim dostavnice_rabatNovaCijena As Integer
            Dim dostavnice_porezStopa As Integer
            Dim dostavnice_iznos As Integer
            Dim dostavnice_porezIznos As Integer
            Dim dostavnice_porezPlusIznos As Integer


            ' For invoices each of these indexes starts at -1. Once an item row writes the
            ' matching visible column, the index holds that cell's position. The second-currency
            ' row and the totals-row count read them.
            If CInt(_Row.Item("Dostavnice")) = 0 Then
                dostavnice_nabavna = -1
                dostavnice_rabat = -1
                dostavnice_popust = -1
                dostavnice_rabatPosto = -1
                dostavnice_popustPosto = -1
                dostavnice_rabatNovaCijena = -1
                dostavnice_porezStopa = -1
                dostavnice_iznos = -1
                dostavnice_porezIznos = -1
                dostavnice_porezPlusIznos = -1

                ' With an image column the header labels start at cell 1, so j is moved past it
                ' before RedosljedKolonaPopuniNazivePDFKolone writes the names. That call also
                ' throws outside the Try when it fails.
                If bPredlozakFaktura.FakturaArtikliSlika AndAlso _Row.Item("ImaSlike").ToString.Length > 0 AndAlso _Row.Item("ImaSlike").ToString <> "0" Then
                    j = j + 1
                End If

                cellNac = _row_.Cells(0)
                If RedosljedKolonaPopuniNazivePDFKolone(bPredlozakFaktura.RedosljedKolona, _row_, cellNac, j, _IspisUOsnovnomJeziku) = False Then Throw New Exception("Greška kod učitavanja naziva kolona")
            Else
                ' The delivery-note header has seven fixed texts in cells 0 to 6; only the Iznos
                ' and RabatIznos labels come from the current language.
                cellNac = _row_.Cells(j)
                cellNac.AddParagraph("Broj otpremnice")

                j = j + 1
                cellNac = _row_.Cells(j)
                cellNac.AddParagraph("Datum")

                j = j + 1
                cellNac = _row_.Cells(j)
                cellNac.AddParagraph(bTrenutniJezik.Iznos)

                j = j + 1
                cellNac = _row_.Cells(j)
                cellNac.AddParagraph(bTrenutniJezik.RabatIznos)

                j = j + 1
                cellNac = _row_.Cells(j)
                cellNac.AddParagraph("Ukupno")

                j = j + 1
                cellNac = _row_.Cells(j)
                cellNac.AddParagraph("Porez")

                j = j + 1
                cellNac = _row_.Cells(j)
                cellNac.AddParagraph("Sveukupno")

            End If
            '-------------


            For jj = 0 To _RedoviArtikli.Length - 1

                ' Each item starts a new row, and j counts its cells from 0.
                j = 0
                _row_ = table.AddRow()
                cellSlika = Nothing

                ' Half of FakturaArtikliRazmak goes above and half below each item row, so 0.4 cm
                ' gives 0.2 cm on each side.
                If bPredlozakFaktura.FakturaArtikliRazmak > 0 Then
                    _row_.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakFaktura.FakturaArtikliRazmak / 2)
                    _row_.Format.SpaceAfter = Unit.FromCentimeter(bPredlozakFaktura.FakturaArtikliRazmak / 2)
                End If

                If CInt(_Row.Item("Dostavnice")) = 0 Then
                    'slike
                    If bPredlozakFaktura.FakturaArtikliSlika AndAlso _Row.Item("ImaSlike").ToString.Length > 0 AndAlso _Row.Item("ImaSlike").ToString <> "0" Then

                        ' Cell 0 is the image column. DodajSlikuUCelijuFaktura fills it only when
                        ' the item has a Slika, and cellSlika keeps that cell so the
                        ' additional-text row can merge into it.
                        cellNac = _row_.Cells(j)

                        If _RedoviArtikli(jj).Item("Slika").ToString.Length > 0 Then
                            cellSlika = cellNac
                            DodajSlikuUCelijuFaktura(cellSlika, _RedoviArtikli(jj))
                        End If

                        j = j + 1
                    End If


                    For Each clan As Kolona In _kolonaModel
                        cellNac = _row_.Cells(j)

                        ' Cells are filled in the order the visible columns were created, so j
                        ' always points at the matching column.
                        Select Case clan.NazivKolone
                            Case "RedniBroj"
                                _paragraph = cellNac.AddParagraph((jj + 1).ToString & ".")
                            Case "Sifra"
                                _paragraph = cellNac.AddParagraph(_RedoviArtikli(jj).Item("Sifra").ToString())
                            Case "Naziv"
                                _paragraph = cellNac.AddParagraph(_RedoviArtikli(jj).Item("Naziv").ToString())
                            Case "KataloskiBroj"
                                cellNac.AddParagraph(_RedoviArtikli(jj).Item("Kataloski").ToString())
                            Case "Mjera"
                                cellNac.AddParagraph(_RedoviArtikli(jj).Item("Mjera").ToString())

                            Case "Kolicina"

                                cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("Kolicina"), bOpcijeTvrtka.FakturaKolicinaDecimala))
                            Case "NabavnaCijena"
                                cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("NabCijena"), bOpcijeTvrtka.FakturaCijenaDecimala))
                                ' NabavnaCijena and Cijena both store their index in
                                ' dostavnice_nabavna. The second-currency row writes converted
                                ' Cijena into whichever of the two came last.
                                dostavnice_nabavna = j

                            Case "Cijena"
                                cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("Cijena"), bOpcijeTvrtka.FakturaCijenaDecimala))
                                dostavnice_nabavna = j

                            Case "Rabat"
                                dostavnice_rabat = j
                                ' With the CijenaRabat column visible, the discount is shown per
                                ' unit. Otherwise it is multiplied by the quantity, so RabatIznos
                                ' 2.50 and Kolicina 4 print 10.00.
                                If bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") Then
                                    cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("RabatIznos"), bOpcijeTvrtka.FakturaCijenaDecimala))
                                Else
                                    cellNac.AddParagraph(FormatNumber(CDec(_RedoviArtikli(jj).Item("RabatIznos")) * CDec(_RedoviArtikli(jj).Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala))
                                End If

                            Case "RabatPosto"
                                dostavnice_rabatPosto = j
                                cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("RabatPosto"), bOpcijeTvrtka.FakturaCijenaDecimala))

                            Case "CijenaRabat"
                                dostavnice_rabatNovaCijena = j
                                cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("RabCijena"), bOpcijeTvrtka.FakturaCijenaDecimala))

                            Case "PopustPosto"
                                dostavnice_popustPosto = j
                                cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("PopustPosto"), bOpcijeTvrtka.FakturaCijenaDecimala))

                            Case "Popust"
                                dostavnice_popust = j
                                cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("Popust"), bOpcijeTvrtka.FakturaCijenaDecimala))

                            Case "PoreznaStopa"
                                dostavnice_porezStopa = j
                                cellNac.AddParagraph(_RedoviArtikli(jj).Item("PorezNaziv").ToString)

                            Case "Iznos"
                                dostavnice_iznos = j
                                ' The money columns carry _ItemValuta, the code of the currency
                                ' chosen for this row.
                                cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("Iznos"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ItemValuta)

                            Case "PorezIznos"
                                dostavnice_porezIznos = j
                                cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("PorezIznos"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ItemValuta)

                            Case "PorezPlusIznos"
                                dostavnice_porezPlusIznos = j
                                ' PorezPlusIznos is computed here as Iznos + PorezIznos in
                                ' Decimal, so 100.00 and 25.00 print 125.00 followed by the
                                ' currency code.
                                cellNac.AddParagraph(FormatNumber(CDec(_RedoviArtikli(jj).Item("Iznos")) + CDec(_RedoviArtikli(jj).Item("PorezIznos")), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ItemValuta)

                            Case "Dodatno1"
                                _paragraph = cellNac.AddParagraph(_RedoviArtikli(jj).Item("Dodatno1").ToString)
                            Case "Dodatno2"
                                _paragraph = cellNac.AddParagraph(_RedoviArtikli(jj).Item("Dodatno2").ToString)
                            Case "Dodatno3"
                                _paragraph = cellNac.AddParagraph(_RedoviArtikli(jj).Item("Dodatno3").ToString)
                            Case "Dodatno4"
                                _paragraph = cellNac.AddParagraph(_RedoviArtikli(jj).Item("Dodatno4").ToString)
                            Case "Dodatno5"
                                _paragraph = cellNac.AddParagraph(_RedoviArtikli(jj).Item("Dodatno5").ToString)
                            Case "Dodatno6"
                                _paragraph = cellNac.AddParagraph(_RedoviArtikli(jj).Item("Dodatno6").ToString)
                            Case "Dodatno7"
                                _paragraph = cellNac.AddParagraph(_RedoviArtikli(jj).Item("Dodatno7").ToString)
                            Case "Dodatno8"
                                _paragraph = cellNac.AddParagraph(_RedoviArtikli(jj).Item("Dodatno8").ToString)

                            Case "Dodatno9"
                                ' Dodatno9 and Dodatno10 are formatted as numbers with their own
                                ' decimal settings, and the cell is left empty when the value is
                                ' empty.
                                If _RedoviArtikli(jj).Item("Dodatno9").ToString.Length > 0 Then
                                    _paragraph = cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("Dodatno9"), bOpcijeTvrtka.ArtikalDodatno9Decimala))
                                End If
                            Case "Dodatno10"
                                If _RedoviArtikli(jj).Item("Dodatno10").ToString.Length > 0 Then
                                    _paragraph = cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("Dodatno10"), bOpcijeTvrtka.ArtikalDodatno10Decimala))
                                End If

                        End Select
                        ' In rows that have an image, the paragraph last written when j is 2 gets
                        ' a 2 mm left indent.
                        If cellSlika IsNot Nothing AndAlso j = 2 Then
                            _paragraph.Format.LeftIndent = Unit.FromMillimeter(2)
                        End If

                        j = j + 1

                    Next


                    ' Second-currency mode: when the foreign currency is in use, the operator has
                    ' InozemniValutaZadano set and the mode is 3, each item row gets a companion
                    ' row with converted amounts in the combined font. KeepWithNext holds the pair
                    ' on one page.
                    If _JeIspisanaValuta AndAlso bOpcijeOperater.InozemniValutaZadano = True AndAlso bOpcijeOperater.InozemniPitajValutaNacin = 3 Then
                        'biram u koloni po artiklima
                        _row_.Format.KeepWithNext = True

                        _row_ = table.AddRow()
                        j = dostavnice_nabavna
                        Dim _iznosInoCijena_Deci4 As Decimal


                        If dostavnice_nabavna > -1 Then
                            cellNac = _row_.Cells(dostavnice_nabavna)

                            If _ValutaJeManjaOdOsnovne = False Then
                                ' Conversion uses Tecaj per TecajJedinica units. When the currency
                                ' is not smaller than the base currency the amount is divided by
                                ' the unit rate, otherwise it is multiplied, then rounded to 2
                                ' decimals. Example: Cijena 75.00 with Tecaj 7.5 and TecajJedinica
                                ' 1 gives 75.00 / 7.5 = 10.00. Tecaj 750 with TecajJedinica 100
                                ' gives the same unit rate.
                                _iznosInoCijena_Deci4 = Math.Round(CDec(_RedoviArtikli(jj).Item("Cijena")) / (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                            Else
                                _iznosInoCijena_Deci4 = Math.Round(CDec(_RedoviArtikli(jj).Item("Cijena")) * (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                            End If


                            ' The converted value is labelled with _ispisValutePon, the code
                            ' chosen in the mode-3 branch, not with _ItemValuta.
                            cellNac.AddParagraph(FormatNumber(_iznosInoCijena_Deci4, bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ispisValutePon).Format.Font = FakturaInoKombiniraniFont.Clone

                            ' An optional top border in the combined colour and width marks the
                            ' converted row off from the item row above it.
                            If bPredlozakFaktura.FakturaInoKombiniraniLinija = True Then
                                cellNac.Borders.Top.Visible = True
                                cellNac.Borders.Top.Width = Unit.FromPoint(bPredlozakFaktura.FakturaInoKombiniraniLinijaWidth)
                                cellNac.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaInoKombiniraniBoja.A, bPredlozakFaktura.FakturaInoKombiniraniBoja.R, bPredlozakFaktura.FakturaInoKombiniraniBoja.G, bPredlozakFaktura.FakturaInoKombiniraniBoja.B)
                            End If

                        End If

                        If dostavnice_rabat > -1 Then
                            cellNac = _row_.Cells(dostavnice_rabat)
                            Dim _iznosInoCijenaRaba_Deci4 As Decimal


                            ' The discount follows the same per-unit or times-quantity choice as
                            ' the item row. The per-unit form rounds to 2 decimals and the total
                            ' form to FakturaCijenaDecimala. Example: RabatIznos 3.00 × Kolicina 5
                            ' / 7.5 = 2.00.
                            If bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") Then
                                If _ValutaJeManjaOdOsnovne = False Then
                                    _iznosInoCijenaRaba_Deci4 = Math.Round(CDec(_RedoviArtikli(jj).Item("RabatIznos")) / (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                                Else
                                    _iznosInoCijenaRaba_Deci4 = Math.Round(CDec(_RedoviArtikli(jj).Item("RabatIznos")) * (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                                End If


                            Else

                                If _ValutaJeManjaOdOsnovne = False Then
                                    _iznosInoCijenaRaba_Deci4 = Math.Round(CDec(_RedoviArtikli(jj).Item("RabatIznos")) * CDec(_RedoviArtikli(jj).Item("Kolicina")) / (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), bOpcijeTvrtka.FakturaCijenaDecimala)
                                Else
                                    _iznosInoCijenaRaba_Deci4 = Math.Round((CDec(_RedoviArtikli(jj).Item("RabatIznos")) * CDec(_RedoviArtikli(jj).Item("Kolicina")) * CDec(_Row.Item("Tecaj"))) / CDec(_Row.Item("TecajJedinica")), bOpcijeTvrtka.FakturaCijenaDecimala)
                                End If

                            End If


                            cellNac.AddParagraph(FormatNumber(_iznosInoCijenaRaba_Deci4, bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ispisValutePon).Format.Font = FakturaInoKombiniraniFont.Clone

                            If bPredlozakFaktura.FakturaInoKombiniraniLinija = True Then
                                cellNac.Borders.Top.Visible = True
                                cellNac.Borders.Top.Width = Unit.FromPoint(bPredlozakFaktura.FakturaInoKombiniraniLinijaWidth)
                                cellNac.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaInoKombiniraniBoja.A, bPredlozakFaktura.FakturaInoKombiniraniBoja.R, bPredlozakFaktura.FakturaInoKombiniraniBoja.G, bPredlozakFaktura.FakturaInoKombiniraniBoja.B)
                            End If

                        End If

                        ' Percentage and tax-rate cells get no converted value, only the optional
                        ' border, so the line runs unbroken across those columns.
                        If dostavnice_rabatPosto > -1 Then
                            cellNac = _row_.Cells(dostavnice_rabatPosto)
                            If bPredlozakFaktura.FakturaInoKombiniraniLinija = True Then
                                cellNac.Borders.Top.Visible = True
                                cellNac.Borders.Top.Width = Unit.FromPoint(bPredlozakFaktura.FakturaInoKombiniraniLinijaWidth)
                                cellNac.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaInoKombiniraniBoja.A, bPredlozakFaktura.FakturaInoKombiniraniBoja.R, bPredlozakFaktura.FakturaInoKombiniraniBoja.G, bPredlozakFaktura.FakturaInoKombiniraniBoja.B)
                            End If

                            j = j + 1
                        End If

                        If dostavnice_rabatNovaCijena > -1 Then
                            Dim _iznosCijenaRabatIno As Decimal


                            cellNac = _row_.Cells(dostavnice_rabatNovaCijena)
                            If _ValutaJeManjaOdOsnovne = False Then
                                _iznosCijenaRabatIno = Math.Round(CDec(_RedoviArtikli(jj).Item("RabCijena")) / (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                            Else
                                _iznosCijenaRabatIno = Math.Round(CDec(_RedoviArtikli(jj).Item("RabCijena")) * (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                            End If

                            cellNac.AddParagraph(FormatNumber(_iznosCijenaRabatIno, bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ispisValutePon).Format.Font = FakturaInoKombiniraniFont.Clone

                            If bPredlozakFaktura.FakturaInoKombiniraniLinija = True Then
                                cellNac.Borders.Top.Visible = True
                                cellNac.Borders.Top.Width = Unit.FromPoint(bPredlozakFaktura.FakturaInoKombiniraniLinijaWidth)
                                cellNac.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaInoKombiniraniBoja.A, bPredlozakFaktura.FakturaInoKombiniraniBoja.R, bPredlozakFaktura.FakturaInoKombiniraniBoja.G, bPredlozakFaktura.FakturaInoKombiniraniBoja.B)
                            End If

                            j = j + 1
                        End If

                        If dostavnice_popustPosto > -1 Then
                            cellNac = _row_.Cells(dostavnice_popustPosto)
                            If bPredlozakFaktura.FakturaInoKombiniraniLinija = True Then
                                cellNac.Borders.Top.Visible = True
                                cellNac.Borders.Top.Width = Unit.FromPoint(bPredlozakFaktura.FakturaInoKombiniraniLinijaWidth)
                                cellNac.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaInoKombiniraniBoja.A, bPredlozakFaktura.FakturaInoKombiniraniBoja.R, bPredlozakFaktura.FakturaInoKombiniraniBoja.G, bPredlozakFaktura.FakturaInoKombiniraniBoja.B)
                            End If


                            j = j + 1
                        End If

                        If dostavnice_popust > -1 Then
                            Dim _iznosInoCijena_Deci8 As Decimal
                            cellNac = _row_.Cells(dostavnice_popust)

                            If _ValutaJeManjaOdOsnovne = False Then
                                _iznosInoCijena_Deci8 = Math.Round(CDec(_RedoviArtikli(jj).Item("Popust")) / (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                            Else
                                _iznosInoCijena_Deci8 = Math.Round(CDec(_RedoviArtikli(jj).Item("Popust")) * (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                            End If

                            cellNac.AddParagraph(FormatNumber(_iznosInoCijena_Deci8, bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ispisValutePon).Format.Font = FakturaInoKombiniraniFont.Clone

                            If bPredlozakFaktura.FakturaInoKombiniraniLinija = True Then
                                cellNac.Borders.Top.Visible = True
                                cellNac.Borders.Top.Width = Unit.FromPoint(bPredlozakFaktura.FakturaInoKombiniraniLinijaWidth)
                                cellNac.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaInoKombiniraniBoja.A, bPredlozakFaktura.FakturaInoKombiniraniBoja.R, bPredlozakFaktura.FakturaInoKombiniraniBoja.G, bPredlozakFaktura.FakturaInoKombiniraniBoja.B)
                            End If


                            j = j + 1
                        End If

                        If dostavnice_porezStopa > -1 Then
                            cellNac = _row_.Cells(dostavnice_porezStopa)
                            If bPredlozakFaktura.FakturaInoKombiniraniLinija = True Then
                                cellNac.Borders.Top.Visible = True
                                cellNac.Borders.Top.Width = Unit.FromPoint(bPredlozakFaktura.FakturaInoKombiniraniLinijaWidth)
                                cellNac.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaInoKombiniraniBoja.A, bPredlozakFaktura.FakturaInoKombiniraniBoja.R, bPredlozakFaktura.FakturaInoKombiniraniBoja.G, bPredlozakFaktura.FakturaInoKombiniraniBoja.B)
                            End If

                            j = j + 1
                        End If

                        If dostavnice_iznos > -1 Then
                            cellNac = _row_.Cells(dostavnice_iznos)
                            Dim _iznosInoCijena_Deci8 As Decimal

                            If _ValutaJeManjaOdOsnovne = False Then
                                _iznosInoCijena_Deci8 = Math.Round(CDec(_RedoviArtikli(jj).Item("Iznos")) / (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                            Else
                                _iznosInoCijena_Deci8 = Math.Round(CDec(_RedoviArtikli(jj).Item("Iznos")) * (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                            End If

                            cellNac.AddParagraph(FormatNumber(_iznosInoCijena_Deci8, bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ispisValutePon).Format.Font = FakturaInoKombiniraniFont.Clone

                            If bPredlozakFaktura.FakturaInoKombiniraniLinija = True Then
                                cellNac.Borders.Top.Visible = True
                                cellNac.Borders.Top.Width = Unit.FromPoint(bPredlozakFaktura.FakturaInoKombiniraniLinijaWidth)
                                cellNac.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaInoKombiniraniBoja.A, bPredlozakFaktura.FakturaInoKombiniraniBoja.R, bPredlozakFaktura.FakturaInoKombiniraniBoja.G, bPredlozakFaktura.FakturaInoKombiniraniBoja.B)
                            End If


                            j = j + 1
                        End If

                        If dostavnice_porezIznos > -1 Then
                            cellNac = _row_.Cells(dostavnice_porezIznos)
                            Dim _iznosInoCijena_Deci8 As Decimal

                            If _ValutaJeManjaOdOsnovne = False Then
                                _iznosInoCijena_Deci8 = Math.Round(CDec(_RedoviArtikli(jj).Item("PorezIznos")) / (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                            Else
                                _iznosInoCijena_Deci8 = Math.Round(CDec(_RedoviArtikli(jj).Item("PorezIznos")) * (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                            End If


                            cellNac.AddParagraph(FormatNumber(_iznosInoCijena_Deci8, bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ispisValutePon).Format.Font = FakturaInoKombiniraniFont.Clone

                            If bPredlozakFaktura.FakturaInoKombiniraniLinija = True Then
                                cellNac.Borders.Top.Visible = True
                                cellNac.Borders.Top.Width = Unit.FromPoint(bPredlozakFaktura.FakturaInoKombiniraniLinijaWidth)
                                cellNac.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaInoKombiniraniBoja.A, bPredlozakFaktura.FakturaInoKombiniraniBoja.R, bPredlozakFaktura.FakturaInoKombiniraniBoja.G, bPredlozakFaktura.FakturaInoKombiniraniBoja.B)
                            End If


                            j = j + 1
                        End If

                        If dostavnice_porezPlusIznos > -1 Then
                            cellNac = _row_.Cells(dostavnice_porezPlusIznos)
                            Dim _iznosInoCijena_Deci8 As Decimal

                            If _ValutaJeManjaOdOsnovne = False Then
                                _iznosInoCijena_Deci8 = Math.Round((CDec(_RedoviArtikli(jj).Item("Iznos")) + CDec(_RedoviArtikli(jj).Item("PorezIznos"))) / (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                            Else
                                _iznosInoCijena_Deci8 = Math.Round((CDec(_RedoviArtikli(jj).Item("Iznos")) + CDec(_RedoviArtikli(jj).Item("PorezIznos"))) * (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                            End If


                            cellNac.AddParagraph(FormatNumber(_iznosInoCijena_Deci8, bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ispisValutePon).Format.Font = FakturaInoKombiniraniFont.Clone

                            If bPredlozakFaktura.FakturaInoKombiniraniLinija = True Then
                                cellNac.Borders.Top.Visible = True
                                cellNac.Borders.Top.Width = Unit.FromPoint(bPredlozakFaktura.FakturaInoKombiniraniLinijaWidth)
                                cellNac.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaInoKombiniraniBoja.A, bPredlozakFaktura.FakturaInoKombiniraniBoja.R, bPredlozakFaktura.FakturaInoKombiniraniBoja.G, bPredlozakFaktura.FakturaInoKombiniraniBoja.B)
                            End If

                            j = j + 1
                        End If

                    End If
                    ' An item whose Dodatno is not DBNull gets an extra row under it. The last row
                    ' written for the item is kept with it and its bottom spacing shrinks to 0.1
                    ' cm; the optional bottom border and the half spacing move to the extra row.
                    If bPredlozakFaktura.FakturaArtikliDodatno = True AndAlso (_RedoviArtikli(jj).Item("Dodatno").Equals(DBNull.Value) = False) Then
                        'prije je postojao mogući prazan string - tada se samo doda u pdf vrijednost DBNull.value, pa se ne može uzeti kao string

                        _row_.Format.KeepWithNext = True
                        _row_.Format.SpaceAfter = Unit.FromCentimeter(0.1)

                        _row_ = table.AddRow()
                        If bPredlozakFaktura.ArtikliKolonaVidljiva("RedniBroj") Then
                            cellNac = _row_.Cells(1)
                            ' The extra text spans every column except the last; MergeRight counts
                            ' the cells merged to the right. With 8 columns and RedniBroj visible,
                            ' it starts in cell 1 and merges 5 more, covering cells 1 to 6.
                            ' Otherwise it starts in cell 0 and merges 6, covering cells 0 to 6.
                            cellNac.MergeRight = table.Columns.Count - 3
                        Else
                            cellNac = _row_.Cells(0)
                            cellNac.MergeRight = table.Columns.Count - 2
                        End If

                        cellNac.AddParagraph(_RedoviArtikli(jj).Item("Dodatno").ToString).Format.Font = FakturaFontDodatni.Clone()

                        If bPredlozakFaktura.FakturaArtikliSlika AndAlso _RedoviArtikli(jj).Item("Slika").ToString.Length > 0 AndAlso cellSlika IsNot Nothing Then
                            ' The image cell then extends down one row, across the row that
                            ' follows the item row.
                            cellSlika.MergeDown = 1
                        End If

                        If bPredlozakFaktura.FakturaArtikliDodatnoCrta Then
                            cellNac.Borders.Top.Visible = True
                            cellNac.Borders.Top.Width = Unit.FromPoint(bPredlozakFaktura.FakturaArtikliDodatnoCrtaSirina)
                            cellNac.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaArtikliDodatnoCrtaBoja.A, bPredlozakFaktura.FakturaArtikliDodatnoCrtaBoja.R, bPredlozakFaktura.FakturaArtikliDodatnoCrtaBoja.G, bPredlozakFaktura.FakturaArtikliDodatnoCrtaBoja.B)
                        End If

                        If bPredlozakFaktura.FakturaGraniceArtikli Then
                            _row_.Borders.Bottom.Visible = True
                            _row_.Borders.Bottom.Width = Unit.FromPoint(bPredlozakFaktura.FakturaArtikliSirina / 2)
                            _row_.Borders.Bottom.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.IspisFakturaBojaArtikli.A, bPredlozakFaktura.IspisFakturaBojaArtikli.R, bPredlozakFaktura.IspisFakturaBojaArtikli.G, bPredlozakFaktura.IspisFakturaBojaArtikli.B)
                        End If

                        ' The extra row takes the bottom half-spacing the item row would otherwise
                        ' have had.
                        _row_.Format.SpaceAfter = Unit.FromCentimeter(bPredlozakFaktura.FakturaArtikliRazmak / 2)
                    Else
                        ' Without extra text, the optional item border goes on the last row
                        ' written for the item.
                        If bPredlozakFaktura.FakturaGraniceArtikli Then
                            _row_.Borders.Bottom.Visible = True
                            _row_.Borders.Bottom.Width = Unit.FromPoint(bPredlozakFaktura.FakturaArtikliSirina / 2)
                            _row_.Borders.Bottom.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.IspisFakturaBojaArtikli.A, bPredlozakFaktura.IspisFakturaBojaArtikli.R, bPredlozakFaktura.IspisFakturaBojaArtikli.G, bPredlozakFaktura.IspisFakturaBojaArtikli.B)
                        End If
                    End If
                Else
                    ' A delivery-note row fills seven cells in the order of the seven header
                    ' cells: Sifra after a fixed prefix, Naziv, then Kolicina, Cijena, RabatPosto,
                    ' RabatIznos and RabCijena, each with 2 decimals.
                    cellNac = _row_.Cells(j)
                    cellNac.AddParagraph("Otpremnica br." & _RedoviArtikli(jj).Item("Sifra").ToString)

                    j = j + 1
                    cellNac = _row_.Cells(j)
                    cellNac.AddParagraph(_RedoviArtikli(jj).Item("Naziv").ToString)

                    j = j + 1
                    cellNac = _row_.Cells(j)
                    cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("Kolicina"), 2))


                    j = j + 1
                    cellNac = _row_.Cells(j)
                    cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("Cijena"), 2))


                    j = j + 1
                    cellNac = _row_.Cells(j)
                    cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("RabatPosto"), 2))


                    j = j + 1
                    cellNac = _row_.Cells(j)
                    cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("RabatIznos"), 2))

                    j = j + 1
                    cellNac = _row_.Cells(j)
                    cellNac.AddParagraph(FormatNumber(_RedoviArtikli(jj).Item("RabCijena"), 2))

                End If
            Next

            ' _linija_ukupno counts the totals rows that follow the items. It starts at 3, or 1
            ' for the retail layout. Any visible Rabat, RabatPosto or CijenaRabat column adds 2,
            ' plus 1 more when Popust or PopustPosto is also visible; Popust columns alone add 2.
            ' Example: a wholesale layout with Rabat and Popust gives 3 + 2 + 1 = 6.
            Dim _linija_ukupno As Integer = 3
            If MaloprodajaIsipisRacun(bPredlozakFaktura, _Sustav) = True Then _linija_ukupno = 1


            If dostavnice_rabatNovaCijena > -1 OrElse dostavnice_rabat > -1 OrElse dostavnice_rabatPosto > -1 Then
                _linija_ukupno = _linija_ukupno + 2
                If dostavnice_popust > -1 OrElse dostavnice_popustPosto > -1 Then
                    _linija_ukupno = _linija_ukupno + 1
                End If
            Else
                If dostavnice_popust > -1 OrElse dostavnice_popustPosto > -1 Then
                    _linija_ukupno = _linija_ukupno + 2
                End If
            End If


            'za slučaj kad se na 2 jezika ispisuje cijeli račun, za sada
            Dim _IspisuijeSeNekiUkupnoDvaRedka As Integer = 0

            ' A clone of the last row written is handed to the totals routines; the row in the
            ' table itself is left as it is.
            Dim _reference_to_content = _row_.Clone

            ' The same three conditions that produced the second-currency rows. The result goes to
            ' the totals routines and to the euro check below.
            Dim daLiJeIspisanDrugiRedak As Boolean = _JeIspisanaValuta AndAlso bOpcijeOperater.InozemniValutaZadano AndAlso bOpcijeOperater.InozemniPitajValutaNacin = 3

            'ukupno
            If MaloprodajaIsipisRacun(bPredlozakFaktura, _Sustav) = False Then
                ' The totals are written by the wholesale or retail routine, as chosen by
                ' MaloprodajaIsipisRacun. The fiscal codes ZK and JIR are passed as text. The
                ' returned number is subtracted from _linija_ukupno wherever the totals rows are
                ' counted.
                _IspisuijeSeNekiUkupnoDvaRedka = IznosUkupnoFakturaVeleprodaja(_linija_ukupno, _Row, _ItemValuta, table, _reference_to_content, _paragraph, FakturaFontUkupnoNotBold, _Row.Item("ZK").ToString, _Row.Item("JIR").ToString, FakturaInoKombiniraniFontVeliki, _ispisValutePon, daLiJeIspisanDrugiRedak, _ValutaJeManjaOdOsnovne, daLiSeRadiVjezbovni)
            Else
                _IspisuijeSeNekiUkupnoDvaRedka = IznosUkupnoFakturaMaloprodaja(_linija_ukupno, _Row, _ItemValuta, table, _reference_to_content, _paragraph, FakturaFontUkupnoNotBold, _Row.Item("ZK").ToString, _Row.Item("JIR").ToString, FakturaInoKombiniraniFontVeliki, _ispisValutePon, daLiJeIspisanDrugiRedak, _ValutaJeManjaOdOsnovne, daLiSeRadiVjezbovni)
            End If

            ' When the euro display is on for invoices, no second-currency row was printed and the
            ' amounts are in the base currency, two more totals rows are counted, but only while
            ' daLiSeRadiVjezbovni is True.
            If bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujan AndAlso bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujanRacuni AndAlso daLiJeIspisanDrugiRedak = False AndAlso _ItemValuta = kGlavna.DajParametarOsnovneValute("Oznaka", _Row.Item("Datum")) Then
                If daLiSeRadiVjezbovni = True Then
                    _linija_ukupno = _linija_ukupno + 2
                End If
            End If

            ' KeepWith on the last item-related row keeps that many following rows on the same
            ' page, so the totals never start a page on their own. Example: 6 counted rows and a
            ' return value of 1 keep the last item with the next 5 rows.
            _row_.KeepWith = _linija_ukupno - _IspisuijeSeNekiUkupnoDvaRedka

            Dim fiskal_qr As String = String.Empty
            Dim fiskal_qr_filename As String = String.Empty

            'fiskalizacija QR barkod
            If _Row.Item("JIR").ToString.Length > 0 AndAlso _Row.Item("JIR").ToString <> "----------" Then
                'JIR je unijet, pa ubaci na račun
                fiskal_qr_filename = _Row.Item("JIR").ToString & ".bmp"

                ' A JIR other than the dash placeholder is used first; otherwise ZK. The query
                ' carries the code, the date as yyyyMMdd_HHmm and the total formatted with two
                ' decimals and with dots and commas stripped, so 1.234,50 becomes 123450. The
                ' bitmap is named after the code.
                fiskal_qr = "https://porezna.gov.hr/rn?jir=" & _Row.Item("JIR").ToString & "&datv=" & Format(_Row.Item("Datum"), "yyyyMMdd_HHmm") & "&izn=" & FormatNumber(_Row.Item("Ukupno"), 2).Replace(New String(".".ToCharArray), "").Replace(New String(",".ToCharArray), "")

            ElseIf _Row.Item("ZK").ToString.Length > 0 Then
                'imam ZKI
                fiskal_qr_filename = _Row.Item("ZK").ToString & ".bmp"

                fiskal_qr = "https://porezna.gov.hr/rn?zki=" & _Row.Item("ZK").ToString & "&datv=" & Format(_Row.Item("Datum"), "yyyyMMdd_HHmm") & "&izn=" & FormatNumber(_Row.Item("Ukupno"), 2).Replace(New String(".".ToCharArray), "").Replace(New String(",".ToCharArray), "")

            End If

            If fiskal_qr.Length > 0 Then
                Dim barkodGeneratorX As QRBarkodGenerator

                ' QRBarkodGenerator encodes the text, and the bitmap from Encode(120) is saved to
                ' the temp folder. It is placed only when the file exists afterwards, as a square
                ' FiskalQRWidth cm on each side, anchored to the current paragraph and margin.
                barkodGeneratorX = New QRBarkodGenerator(fiskal_qr, True)
                barkodGeneratorX.Encode(120).Save(Path.GetTempPath & fiskal_qr_filename, System.Drawing.Imaging.ImageFormat.Bmp)

                If File.Exists(Path.GetTempPath & fiskal_qr_filename) Then
                    Dim _image_QR As Shapes.Image = section.AddImage(Path.GetTempPath() & fiskal_qr_filename)
                    _image_QR.WrapFormat.DistanceTop = Unit.FromMillimeter(2)
                    _image_QR.WrapFormat.DistanceBottom = Unit.FromMillimeter(2)
                    _image_QR.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                    _image_QR.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph
                    _image_QR.SetValue("Height", Unit.FromCentimeter(bOpcijeTvrtka.FiskalQRWidth))
                    _image_QR.SetValue("Width", Unit.FromCentimeter(bOpcijeTvrtka.FiskalQRWidth))
                End If
            End If

            ' With no configured spacing, two empty paragraphs are added and the second one
            ' receives the amount in words. Otherwise a single paragraph with the given space
            ' above is used.
            If bPredlozakFaktura.FakturaRazmakNakonContent > 0 Then
                _paragraph = section.AddParagraph
                _paragraph.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakFaktura.FakturaRazmakNakonContent)
            Else
                section.AddParagraph()
                _paragraph = section.AddParagraph
            End If

            ' Foreign rows use the foreign in-words switch and domestic rows the domestic one.
            ' KuneString gets the total and _IDValute, which is the row's currency only when the
            ' branches above switched it. When the switch is off, an empty text is added and the
            ' paragraph stays.
            If _Ino = False Then
                If bPredlozakFaktura.FakturaIspisSlovima Then
                    _paragraph.AddText("slovima : " & KuneString(_Row.Item("Ukupno"), _IDValute))
                Else
                    _paragraph.AddText(String.Empty)
                End If

            Else
                If bPredlozakFaktura.FakturaInozemniIspisSlovima Then
                    _paragraph.AddText("slovima : " & KuneString(_Row.Item("Ukupno"), _IDValute))
                Else
                    _paragraph.AddText(String.Empty)
                End If
            End If

            ' Payment-method position 3 prints on the left and higher positions on the right,
            ' after the amount in words. Otherwise an empty paragraph is added in its place.
            If bPredlozakFaktura.FakturaNacinPlacanja = True And bPredlozakFaktura.FakturaNacinPlacanjaPozicija > 2 Then
                'dodati nacin placanja
                _paragraph = section.AddParagraph(bTrenutniJezik.NacinPlacanja & _Row.Item("NacinPlacanja").ToString)
                _paragraph.Format.Font = FakturaFontM.Clone

                If bPredlozakFaktura.FakturaNacinPlacanjaPozicija = 3 Then
                    _paragraph.Format.Alignment = ParagraphAlignment.Left
                Else
                    _paragraph.Format.Alignment = ParagraphAlignment.Right
                End If

                _paragraph.Format.SpaceAfter = Unit.FromCentimeter(0)
                _paragraph.Format.SpaceBefore = Unit.FromCentimeter(0)
            Else
                section.AddParagraph()
            End If

            ' The top edge of the header row uses the FakturaVrhSirina width and the
            ' IspisFakturaBojaVrh colour; like every edge here, it is drawn at half the template
            ' width in points.
            If bPredlozakFaktura.FakturaGraniceTop Then
                table.SetEdge(0, 0, table.Columns.Count, 1, Edge.Top, BorderStyle.Single, Unit.FromPoint(bPredlozakFaktura.FakturaVrhSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.IspisFakturaBojaVrh.A, bPredlozakFaktura.IspisFakturaBojaVrh.R, bPredlozakFaktura.IspisFakturaBojaVrh.G, bPredlozakFaktura.IspisFakturaBojaVrh.B))
            End If

            ' The top edge of row 1, the first item row, separates the header from the items.
            If bPredlozakFaktura.FakturaGraniceGore Then
                table.SetEdge(0, 1, table.Columns.Count, 1, Edge.Top, BorderStyle.Single, Unit.FromPoint(bPredlozakFaktura.FakturaGornjaSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaGore.A, bPredlozakFaktura.FakturaBojaGore.R, bPredlozakFaktura.FakturaBojaGore.G, bPredlozakFaktura.FakturaBojaGore.B))

            End If

            ' The row index counts back past the totals rows. Example: 12 rows, _linija_ukupno 6
            ' and a return value of 0 give 12 − 7 = 5, the last item row, since rows 6 to 11 hold
            ' the totals.
            If bPredlozakFaktura.FakturaGraniceDole Then
                table.SetEdge(0, table.Rows.Count - (_linija_ukupno - _IspisuijeSeNekiUkupnoDvaRedka + 1), table.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, Unit.FromPoint(bPredlozakFaktura.FakturaDonjaSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.IspisFakturaBojaDole.A, bPredlozakFaktura.IspisFakturaBojaDole.R, bPredlozakFaktura.IspisFakturaBojaDole.G, bPredlozakFaktura.IspisFakturaBojaDole.B))

            End If

            ' The side borders run from row 0 through the header and item rows only, stopping
            ' before the counted totals rows.
            If bPredlozakFaktura.FakturaGraniceRubovi Then
                table.SetEdge(0, 0, 1, table.Rows.Count - (_linija_ukupno - _IspisuijeSeNekiUkupnoDvaRedka), Edge.Left, BorderStyle.Single, Unit.FromPoint(bPredlozakFaktura.FakturaRuboviSirina / 2), MigraDoc.DocumentObjectModel.Colors.Black)
                table.SetEdge(table.Columns.Count - 1, 0, 1, table.Rows.Count - (_linija_ukupno - _IspisuijeSeNekiUkupnoDvaRedka), Edge.Right, BorderStyle.Single, Unit.FromPoint(bPredlozakFaktura.FakturaRuboviSirina / 2), MigraDoc.DocumentObjectModel.Colors.Black)
            End If

            section.AddParagraph()
            '############################################  REKAPITULACIJA POREZA ############################################
            'rekapitulacija poreza
            If bPredlozakFaktura.IspisRekapitulacijaPoreza = True And Not _Ino Then


                ' The tax recap, built only when enabled and for domestic rows, lists the rows of
                ' TablicaArtikli1 for this invoice. When there are no rows, no table is added.
                Dim _RedoviPorez() As DataRow
                _RedoviPorez = kPrintanje.TablicaArtikli1.Select("IDFakture = " & _Row.Item("ID").ToString)

                If _RedoviPorez.Length > 0 Then
                    table = section.AddTable

                    Dim columns As Columns = table.Columns

                    ' Three columns, each a quarter of the usable width; the two amount columns
                    ' are right-aligned.
                    table.AddColumn(Unit.FromMillimeter(_visina_dokumenta / 4))

                    table.AddColumn(Unit.FromMillimeter(_visina_dokumenta / 4)).Format.Alignment = ParagraphAlignment.Right

                    table.AddColumn(Unit.FromMillimeter(_visina_dokumenta / 4)).Format.Alignment = ParagraphAlignment.Right

                    'zaglavlje
                    _row_ = table.AddRow
                    _row_.Cells(0).AddParagraph("Porez").Format.Font = FakturaFontUkupno.Clone

                    _row_.Cells(1).AddParagraph("Osnovica").Format.Font = FakturaFontUkupno.Clone

                    _row_.Cells(2).AddParagraph("Iznos").Format.Font = FakturaFontUkupno.Clone

                    For po = 0 To _RedoviPorez.Length - 1
                        Dim _row_porez As DataRow
                        _row_porez = _RedoviPorez(po)

                        _row_ = table.AddRow

                        _row_.Cells(0).AddParagraph(_row_porez.Item("Naziv").ToString).Format.Font = FakturaFontM.Clone

                        ' With StriktnoRacunanje, the base and the tax use FakturaCijenaDecimala,
                        ' and the tax is first rounded with ZaokruzivanjeDecimala as the midpoint
                        ' rule. Otherwise both are printed with 2 decimals.
                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            _row_.Cells(1).AddParagraph(FormatNumber(_row_porez.Item("Osnovica"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ItemValuta).Format.Font = FakturaFontM.Clone

                            _row_.Cells(2).AddParagraph(FormatNumber(Math.Round(CDec(_row_porez.Item("Porez")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ItemValuta).Format.Font = FakturaFontM.Clone

                        Else
                            _row_.Cells(1).AddParagraph(FormatNumber(_row_porez.Item("Osnovica"), 2) & " " & _ItemValuta).Format.Font = FakturaFontM.Clone

                            _row_.Cells(2).AddParagraph(FormatNumber(Math.Round(CDec(_row_porez.Item("Porez")), 2), 2) & " " & _ItemValuta).Format.Font = FakturaFontM.Clone

                        End If

                        ' In the second-currency mode each tax row gets a converted row, using the
                        ' same divide-or-multiply rule and 2-decimal rounding as the items and
                        ' labelled with _ispisValutePon.
                        If _JeIspisanaValuta = True AndAlso bOpcijeOperater.InozemniValutaZadano = True Then
                            If bOpcijeOperater.InozemniPitajValutaNacin = 3 Then
                                'biram u koloni po artiklima, dodajem dodatno u dodatnom redu ispis stvarne pdv osnovice i stvarnog iznosa poreza
                                _row_ = table.AddRow()

                                Dim _porez_osnovica As Decimal
                                Dim _porez_iznos As Decimal

                                If _ValutaJeManjaOdOsnovne = False Then
                                    _porez_osnovica = Math.Round(CDec(_row_porez.Item("Osnovica")) / (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                                    _porez_iznos = Math.Round(CDec(_row_porez.Item("Porez")) / (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                                Else
                                    _porez_osnovica = Math.Round(CDec(_row_porez.Item("Osnovica")) * (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                                    _porez_iznos = Math.Round(CDec(_row_porez.Item("Porez")) * (CDec(_Row.Item("Tecaj")) / CDec(_Row.Item("TecajJedinica"))), 2)
                                End If

                                If bOpcijeTvrtka.StriktnoRacunanje Then


                                    _row_.Cells(1).AddParagraph(FormatNumber(_porez_osnovica, bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ispisValutePon).Format.Font = FakturaInoKombiniraniFont.Clone

                                    _row_.Cells(2).AddParagraph(FormatNumber(Math.Round(_porez_iznos, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & _ispisValutePon).Format.Font = FakturaInoKombiniraniFont.Clone
                                Else
                                    _row_.Cells(1).AddParagraph(FormatNumber(_porez_osnovica, 2) & " " & _ispisValutePon).Format.Font = FakturaInoKombiniraniFont.Clone

                                    _row_.Cells(2).AddParagraph(FormatNumber(Math.Round(_porez_iznos, 2), 2) & " " & _ispisValutePon).Format.Font = FakturaInoKombiniraniFont.Clone
                                End If


                            End If

                        End If


                    Next

                    ' The recap's edges are always black, whatever colours the item table uses:
                    ' above the header, above the first tax row and below the last row.
                    table.SetEdge(0, 0, table.Columns.Count, 1, Edge.Top, BorderStyle.Single, Unit.FromPoint(bPredlozakFaktura.FakturaVrhSirina / 2), MigraDoc.DocumentObjectModel.Colors.Black)
                    table.SetEdge(0, 1, table.Columns.Count, 1, Edge.Top, BorderStyle.Single, Unit.FromPoint(bPredlozakFaktura.FakturaGornjaSirina / 2), MigraDoc.DocumentObjectModel.Colors.Black)
                    table.SetEdge(0, table.Rows.Count - 1, table.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, Unit.FromPoint(bPredlozakFaktura.FakturaDonjaSirina / 2), MigraDoc.DocumentObjectModel.Colors.Black)
                End If

                ' An empty paragraph follows the recap, so the next element does not touch the
                ' table.
                _paragraph = section.AddParagraph
            End If
            '############################################  REKAPITULACIJA POREZA ############################################


            If _IspisPDF417 = True AndAlso bPredlozakFaktura.PDFBarcode = True AndAlso bPredlozakFaktura.PDFBarcodePozicija > 3 Then
                'pdf417 jest uključen
                _image = section.AddImage(Path.GetTempPath() & _dostringJs)
                If bPredlozakFaktura.PDFBarcodeMarginTop > 0 Then
                    _image.WrapFormat.DistanceTop = Unit.FromMillimeter(bPredlozakFaktura.PDFBarcodeMarginTop)
                End If
                If bPredlozakFaktura.PDFBarcodeMarginBottom > 0 Then
                    _image.WrapFormat.DistanceBottom = Unit.FromMillimeter(bPredlozakFaktura.PDFBarcodeMarginBottom)
                End If

                _image.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                _image.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph

                ' Positions 4 and 5 place the barcode after the tax recap, and 5 aligns it to the
                ' right.
                If bPredlozakFaktura.PDFBarcodePozicija = 5 Then
                    _image.Left = MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right


                End If

            End If

            ' RacunTXTDodatni goes through the same DokumentDajKomentar substitution as the text
            ' before the items.
            If bPredlozakFaktura.RacunTXTDodatni.Length > 0 Then
                Dim stringDodatni As String = kGlavna.DokumentDajKomentar(bPredlozakFaktura.RacunTXTDodatni, _Row, _FiskalString, Tipovi.Class1.ArtikalDodatnoParent.Faktura)

                section.AddParagraph(stringDodatni)
            End If

            section.AddParagraph()

            ' The stamp is added only when enabled and when its file, as resolved by
            ' bOpcijeLokalno.DajLogoPath, exists.
            If bPredlozakFaktura.FakturaPECAT = True And File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakFaktura.PecatPathString)) Then
                'fakturaPecat
                'FakturaPecatPozicija
                'FakturaPecatPathSet
                'FakturaAutoPecatSize
                'FakturaPecatSirina
                'FakturaPecatVisina

                Dim _imagePecat As MigraDoc.DocumentObjectModel.Shapes.Image = section.AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakFaktura.PecatPathString))
                Dim _pecatX1 As Double
                ' _pecatX1 is the stamp width in centimetres. When FakturaAutoPecatSize is on, it
                ' is the template's width, and the image is also sized to the template's width and
                ' height. Otherwise it is the image's own width, read through PdfSharp in points
                ' and converted.
                If bPredlozakFaktura.FakturaAutoPecatSize Then
                    _pecatX1 = bPredlozakFaktura.FakturaPecatSirina
                    Dim _pecatY1 As Double = bPredlozakFaktura.FakturaPecatVisina

                    _imagePecat.SetValue("Height", Unit.FromCentimeter(bPredlozakFaktura.FakturaPecatVisina))
                    _imagePecat.SetValue("Width", Unit.FromCentimeter(bPredlozakFaktura.FakturaPecatSirina))
                Else
                    'očitavanje postojećih veličina kako slika ne bi iskočila rubnik
                    Dim Xn1 As PdfSharp.Drawing.XImage
                    Xn1 = PdfSharp.Drawing.XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakFaktura.PecatPathString))
                    _pecatX1 = PdfSharp.Drawing.XUnit.FromPoint(Xn1.Size.Width).Centimeter
                    Dim _pecatY1 As Double = PdfSharp.Drawing.XUnit.FromPoint(Xn1.Size.Height).Centimeter
                    Xn1.Dispose()
                End If

                ' Horizontal placement is measured from the left margin. Position 0 right-aligns
                ' the stamp: a 17 cm usable width and a 4 cm stamp give Left 13 cm. Position 1
                ' centres it: 8.5 − 2 = 6.5 cm. Position 2 puts it at the margin. Through wrapping
                ' lets the text run across it.
                Select Case bPredlozakFaktura.FakturaPecatPozicija
                    Case 0
                        _imagePecat.Left = Unit.FromCentimeter(Unit.FromMillimeter(_visina_dokumenta).Centimeter - _pecatX1)
                    Case 1
                        _imagePecat.Left = Unit.FromCentimeter((Unit.FromMillimeter(_visina_dokumenta).Centimeter / 2) - (_pecatX1 / 2))
                    Case 2
                        _imagePecat.Left = Unit.FromMillimeter(0)

                End Select
                _imagePecat.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                _imagePecat.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph
                _imagePecat.WrapFormat.Style = WrapStyle.Through

            End If

            ' The director's signature text sits in a right-aligned frame half the usable width
            ' wide, centred, anchored to the paragraph, with WrapStyle.None.
            If bPredlozakFaktura.FakturaPotpisDirektora = True AndAlso bOpcijeTvrtka.PotpisDirektor.Length > 0 Then
                Dim _textFrameDirektor As TextFrame
                _textFrameDirektor = section.AddTextFrame
                _paragraph = _textFrameDirektor.AddParagraph(bOpcijeTvrtka.PotpisDirektor)
                _textFrameDirektor.RelativeVertical = RelativeVertical.Paragraph
                _textFrameDirektor.RelativeHorizontal = RelativeHorizontal.Margin
                _paragraph.Format.Font = FakturaFontM.Clone
                _paragraph.Format.Alignment = ParagraphAlignment.Center

                _textFrameDirektor.Left = ShapePosition.Right
                _textFrameDirektor.WrapFormat.Style = WrapStyle.None
                _textFrameDirektor.Width = Unit.FromMillimeter(_visina_dokumenta / 2)

                _textFrameDirektor.MarginTop = Unit.FromMillimeter(0)
            End If

            section.AddParagraph()

            ' Two frames hold the receiving and handing-over signatures, at the left and right
            ' margins. Each is as wide as the underline string measured in the content font. When
            ' the director's signature is printed, both frames move down by the height of its
            ' text.
            If bPredlozakFaktura.FakturaRobuPreuzeo = True Then

                measure.Font = FakturaFontM.Clone
                Dim _textFrame As TextFrame
                _textFrame = section.AddTextFrame()
                _textFrame.Width = Unit.FromMillimeter(measure.MeasureString("_______________________________", UnitType.Millimeter).Width)
                _textFrame.RelativeVertical = RelativeVertical.Paragraph
                _textFrame.RelativeHorizontal = RelativeHorizontal.Margin
                _textFrame.Top = ShapePosition.Top
                _textFrame.Left = ShapePosition.Left

                _textFrame.WrapFormat.Style = WrapStyle.None
                _paragraph.Format.Font = FakturaFontM.Clone
                If bPredlozakFaktura.FakturaPotpisDirektora = True AndAlso bOpcijeTvrtka.PotpisDirektor.Length > 0 Then
                    _textFrame.MarginTop = Unit.FromMillimeter(measure.MeasureString(bOpcijeTvrtka.PotpisDirektor, UnitType.Millimeter).Height)
                End If

                _paragraph = _textFrame.AddParagraph("Robu preuzeo :")
                _paragraph.AddLineBreak()
                _paragraph.AddLineBreak()
                _paragraph.AddText("_______________________________")

                _paragraph.Format.Alignment = ParagraphAlignment.Center


                _textFrame = section.AddTextFrame()
                _textFrame.Width = Unit.FromMillimeter(measure.MeasureString("_______________________________", UnitType.Millimeter).Width)
                _textFrame.RelativeVertical = RelativeVertical.Paragraph
                _textFrame.RelativeHorizontal = RelativeHorizontal.Margin
                _textFrame.Top = ShapePosition.Top
                _textFrame.Left = ShapePosition.Right
                _textFrame.WrapFormat.Style = WrapStyle.None
                _paragraph.Format.Font = FakturaFontM.Clone

                If bPredlozakFaktura.FakturaPotpisDirektora = True AndAlso bOpcijeTvrtka.PotpisDirektor.Length > 0 Then
                    _textFrame.MarginTop = Unit.FromMillimeter(measure.MeasureString(bOpcijeTvrtka.PotpisDirektor, UnitType.Millimeter).Height)
                End If

                _paragraph = _textFrame.AddParagraph("Robu predao :" & vbNewLine & vbNewLine & "_______________________________")
                _paragraph.Format.Alignment = ParagraphAlignment.Center

            End If


            ' FakturaFooter runs last for the section and returns the footer height in
            ' millimetres, which becomes the bottom margin. measure still holds whichever font was
            ' assigned to it last above.
            section.PageSetup.BottomMargin = Unit.FromMillimeter(FakturaFooter(section, measure, _visina_dokumenta, FakturaFontFooter))


        Next

        'render pdf file
        Try
            ' An existing output file is deleted first. If it cannot be deleted, the exception
            ' lands in the Catch and the method returns False.
            If File.Exists(_filename) Then File.Delete(_filename)

            ' file_format 0 renders PDF through PdfDocumentRenderer, created with True for Unicode
            ' text. Any other value writes RTF through RtfDocumentRenderer, with no working
            ' directory given.
            If file_format = 0 Then
                'pdf
                Dim renderer As PdfDocumentRenderer = New PdfDocumentRenderer(True) With {.Document = Document}

                renderer.RenderDocument()
                renderer.Save(_filename)
            Else
                'rtf
                Dim rtf As New MigraDoc.RtfRendering.RtfDocumentRenderer
                rtf.Render(Document, _filename, Nothing)
            End If

            ' The finished file is opened through OtvoriDatoteku only when pokreni is True, which
            ' is the default.
            If pokreni = True Then
                OtvoriDatoteku(_filename)
            End If

            Return True

        Catch ex As Exception
            ' Any failure while writing or opening the file is shown to the user as its message
            ' text and reported to the caller as False.
            MsgBox(ex.Message)
            Return False
        End Try

    End Function

End Class
