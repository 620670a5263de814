' Counts the columns of the delivery-note article table by adding one for each optional column
' that bPredlozakOtpremnica marks visible and one for each of three columns counted
' unconditionally; the result is a plain integer for the export code to use.
Imports NPOI.OOXML.XSSF
Imports NPOI.XSSF.UserModel.Extensions
Imports NPOI.SS.UserModel
Imports NPOI.SS.Formula
Imports NPOI.HSSF.Extractor
Imports NPOI.XSSF.Extractor
Imports NPOI.HSSF.UserModel
Imports NPOI.XSSF.UserModel


Partial Public Class ExportExcelNPOI

#Region "Otpremnica Kolona Broj"
    ''' <summary>
    ''' The result ranges from 3, when no optional column is visible, to 14, when all eleven
    ''' optional columns are visible; for example, with only Sifra and Iznos visible it returns 5.
    ''' </summary>
    Private Function OtpremnicaBrojKolona() As Integer
        Dim brojKolona As Integer = 0
        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("RedniBroj") = True Then ' Artikal
            brojKolona += 1
        End If
        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Sifra") = True Then ' Artikal
            brojKolona += 1
        End If
        ' Naziv is counted without a visibility check, so it is never dropped.
        brojKolona += 1 ' Artikal - Naziv
        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("KataloskiBroj") = True Then ' Artikal
            brojKolona += 1
        End If
        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Mjera") = True Then ' Artikal
            brojKolona += 1
        End If
        ' Količina is likewise always counted.
        brojKolona += 1 ' Artikal - Količina
        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Rabat") = True Then ' Vrijednost
            brojKolona += 1
        End If
        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("RabatPosto") = True Then ' Vrijednost
            brojKolona += 1
        End If
        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("CijenaRabat") = True Then ' Vrijednost
            brojKolona += 1
        End If
        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("PopustPosto") = True Then ' Vrijednost
            brojKolona += 1
        End If
        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Popust") = True Then ' Vrijednost
            brojKolona += 1
        End If
        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("PoreznaStopa") = True Then ' Vrijednost
            brojKolona += 1
        End If
        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Iznos") = True Then ' Vrijednost
            brojKolona += 1
        End If
        ' Cijena is always counted, although it is added after all the optional value columns.
        brojKolona += 1 ' Vrijednost - Cijena
        Return brojKolona
    End Function
#End Region


End Class
