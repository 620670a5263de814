' Builds parts of a MigraDoc invoice table: an item picture is decoded from a data row, optionally
' rescaled, saved as a PNG named after the row ID and placed in a cell. The column helpers create
' one table column per visible Kolona and then fill a header row with their titles. Both helpers
' filter on Vidljiva and sort by RedniBroj, so the header cells line up with the columns only when
' both get the same list. Option Compare Text makes the Select Case on column names ignore letter
' case.
Option Compare Text

Imports System.IO
Imports System.Drawing.Printing
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Shapes
Imports Baza.Tipovi
Imports Baza.Baza

Partial Public Class Exporter
    Implements System.IDisposable
    ''' <summary>
    ''' Writes the base64 Slika picture to Slike/&lt;ID&gt;.png and adds that file to the cell.
    ''' FakturaArtikliSlikaAutoSize 0 rescales the pixels here, while 1 and 2 size the MigraDoc
    ''' image in centimetres.
    ''' </summary>
    Private Function DodajSlikuUCelijuFaktura(cell As Cell, redak As DataRow) As Byte
        Dim i As Byte

        Dim MyMemStream As New MemoryStream(Convert.FromBase64String(redak("Slika").ToString()))
        Dim imagex1 As System.Drawing.Image = System.Drawing.Image.FromStream(MyMemStream)
        Dim bounds As Rectangle
        ' Pixels are treated as display units (hundredths of an inch) and converted to tenths of a
        ' millimetre, so dpi is roughly pixels per millimetre. For example, 100 px becomes 254
        ' tenths, which is 25.4 mm, giving about 3.94.
        bounds = PrinterUnitConvert.Convert(New Rectangle(0, 0, imagex1.Width, imagex1.Height), PrinterUnit.Display, PrinterUnit.TenthsOfAMillimeter)
        Dim dpi = imagex1.Width / (bounds.Width / 10)

        ' An old file for the same ID is deleted. The folder is created only when no such file
        ' exists.
        If IO.File.Exists(bOpcijeLokalno.DatabaseTvrtkaDirectory + "/Slike/" + redak("ID").ToString() + ".png") = True Then
            IO.File.Delete(bOpcijeLokalno.DatabaseTvrtkaDirectory + "/Slike/" + redak("ID").ToString() + ".png")
        Else
            If IO.Directory.Exists(bOpcijeLokalno.DatabaseTvrtkaDirectory + "/Slike") = False Then
                IO.Directory.CreateDirectory(bOpcijeLokalno.DatabaseTvrtkaDirectory + "/Slike")
            End If
        End If

        If bPredlozakFaktura.FakturaArtikliSlikaAutoSize = 0 Then

            Dim imagex As New MemoryStream(Convert.FromBase64String(redak("Slika").ToString()))

            imagex1.Dispose()
            imagex1 = System.Drawing.Image.FromStream(imagex)
            Dim hight As Single
            Dim width As Single
            Dim rtz As Single
            hight = CInt(imagex1.Height * imagex1.VerticalResolution / (dpi * 10))
            width = CInt(imagex1.Width * imagex1.HorizontalResolution / (dpi * 10))
            ' Each step shrinks both sides by a thousandth of their starting size, which keeps the
            ' aspect ratio. A picture already under the target is never enlarged.
            rtz = hight / 1000
            Dim rtz1 As Single
            rtz1 = width / 1000

            ' The target side is FakturaArtikliSlikaVisina in cm, times 10 for mm, times dpi. For
            ' example, 2 cm gives about 79 px.
            Do Until hight <= CSng((bPredlozakFaktura.FakturaArtikliSlikaVisina * 10) * dpi)
                hight -= rtz
                width -= rtz1
            Loop

            ' A landscape picture can still be too wide once its height fits, so shrinking
            ' continues until the width fits too.
            If width > CSng((bPredlozakFaktura.FakturaArtikliSlikaVisina * 10) * dpi) Then 'kada je horizontalna
                Do Until width <= CSng((bPredlozakFaktura.FakturaArtikliSlikaVisina * 10) * dpi)
                    hight -= rtz
                    width -= rtz1
                Loop
            End If

            ' The square canvas has the target side, and the picture is drawn at the scaled size
            ' from the top-left corner, so it fits inside the square.
            Dim newImage1 = New Bitmap(CInt((bPredlozakFaktura.FakturaArtikliSlikaVisina * 10) * dpi), CInt((bPredlozakFaktura.FakturaArtikliSlikaVisina * 10) * dpi))
            Dim graph As Graphics = Graphics.FromImage(newImage1)
            graph.DrawImage(imagex1, 0.0F, 0.0F, width, hight)
            graph.Dispose()
            imagex1.Dispose()
            imagex.Dispose()
            imagex1 = newImage1
        End If


        imagex1.Save(bOpcijeLokalno.DatabaseTvrtkaDirectory + "/Slike/" + redak("ID").ToString() + ".png", Imaging.ImageFormat.Png)

        Dim image = cell.AddImage(bOpcijeLokalno.DatabaseTvrtkaDirectory + "/Slike/" + redak("ID").ToString() + ".png")

        ' With 1, the aspect ratio is locked and only the longer side is set. With 2, both sides
        ' are set, which forces a square. With 0, the pre-scaled canvas is used as it is.
        Select Case bPredlozakFaktura.FakturaArtikliSlikaAutoSize
            Case 1
                image.LockAspectRatio = True
                If imagex1.Height > imagex1.Width Then
                    image.Height = Unit.FromCentimeter(Convert.ToDouble(bPredlozakFaktura.FakturaArtikliSlikaVisina))
                Else
                    image.Width = Unit.FromCentimeter(Convert.ToDouble(bPredlozakFaktura.FakturaArtikliSlikaVisina))
                End If

            Case 2
                image.Height = Unit.FromCentimeter(Convert.ToDouble(bPredlozakFaktura.FakturaArtikliSlikaVisina))
                image.Width = Unit.FromCentimeter(Convert.ToDouble(bPredlozakFaktura.FakturaArtikliSlikaVisina))
            Case 0
        End Select
        image.RelativeHorizontal = RelativeHorizontal.Column
        image.RelativeVertical = RelativeVertical.Paragraph
        image.WrapFormat.Style = WrapStyle.Through

        imagex1.Dispose()
        MyMemStream.Dispose()
        Return i
    End Function
    ''' <summary>
    ''' Adds columns in RedniBroj order, each as wide as its share of koloneUkupnoFillWeight.
    ''' PDFKolona is passed by value, so the caller's variable stays unchanged.
    ''' </summary>
    Private Function RedosljedKolonaNapraviPDFKolone(inRedosljedKolona As SortableBindingList(Of Kolona), PDFTablica As MigraDoc.DocumentObjectModel.Tables.Table, PDFKolona As Column,
                                                     marginePostoSirina As Single, koloneUkupnoFillWeight As Single) As Boolean

        Dim fillWeightProc As Single
        For Each redKol As Kolona In (From k As Kolona In inRedosljedKolona Where k.Vidljiva Order By k.RedniBroj Select k)
            ' FillWeight becomes a percent of the total. A weight of 25 out of 200 gives 12.5, and
            ' with marginePostoSirina 1.8 the column is 22.5 mm wide.
            fillWeightProc = (redKol.FillWeight / (koloneUkupnoFillWeight / 100))
            PDFKolona = PDFTablica.AddColumn(Unit.FromMillimeter(marginePostoSirina * fillWeightProc))
            Select Case redKol.NazivKolone
                Case "RedniBroj", "Mjera"
                    PDFKolona.Format.Alignment = ParagraphAlignment.Center
                Case "Sifra", "KataloskiBroj", "Naziv", "Dodatno8", "Dodatno7", "Dodatno6", "Dodatno5", "Dodatno4", "Dodatno3", "Dodatno2", "Dodatno1"
                    PDFKolona.Format.Alignment = ParagraphAlignment.Left
                Case Else
                    PDFKolona.Format.Alignment = ParagraphAlignment.Right
            End Select
        Next

        Return True
    End Function
    ''' <summary>
    ''' Writes titles into consecutive cells starting at indCell. Because indCell is passed by
    ''' value, the caller's index does not advance.
    ''' </summary>
    Private Function RedosljedKolonaPopuniNazivePDFKolone(inRedosljedKolona As SortableBindingList(Of Kolona), PdfRedak As MigraDoc.DocumentObjectModel.Tables.Row, cell As Cell,
                                                          indCell As Integer, _IspisUOsnovnomJeziku As Boolean) As Boolean

        For Each redKol As Kolona In (From k As Kolona In inRedosljedKolona Where k.Vidljiva Order By k.RedniBroj Select k)
            cell = PdfRedak.Cells(indCell)

            If _IspisUOsnovnomJeziku = False Then
                cell.AddParagraph(DajNazivInoKolone(redKol.NazivKolone, redKol.DisplayName))
            Else
                cell.AddParagraph(redKol.DisplayName)
            End If

            indCell += 1
        Next

        Return True
    End Function
End Class
