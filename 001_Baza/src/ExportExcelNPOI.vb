' Turns each report built by ExportExcel into an NPOI HSSF workbook (the binary .xls format) and
' saves it to a file. Every public function follows the same path. It calls the matching
' ExportExcel method with String.Empty in place of a file name and reads back an ExcelExportLib
' document and its style dictionary. It passes both to ExcelKonverter.KonvertirajUHSSF with a
' fixed title string, then writes the resulting workbook to file_name. The result is True only
' when the document came back non-Nothing and the write finished; write errors are shown in a
' message box rather than thrown.
Partial Public Class ExportExcelNPOI

    ''' <summary>
    ''' Returns True only after the workbook was written to file_name. The date range, _NabCijenaAVG
    ''' and kPrintanje go unchanged to ExportExcel.RobnoStanjeExportExcel, which decides the
    ''' content, while this method handles only the conversion and the file write.
    ''' </summary>
    Public Function RobnoStanjeExportExcel(file_name As String, _DatumOd As Date, _datumDo As Date, _NabCijenaAVG As Boolean, kPrintanje As Printanje) As Boolean

        ' Left Nothing here and read back after the ExportExcel call; if it is still Nothing
        ' afterwards, no conversion or file write happens and the function returns False.
        Dim MojDocument As ExcelExportLib.ExcelDocument
        ' Handed to KonvertirajUHSSF as a pair with MojDocument, so both must come from the same
        ' ExportExcel call.
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        ' String.Empty goes in place of the path, so the ExportExcel call is not given file_name;
        ' the only write to file_name is the one below.
        Dim Rez As Boolean = New ExportExcel().RobnoStanjeExportExcel(String.Empty, _DatumOd, _datumDo, _NabCijenaAVG, kPrintanje, MojDocument, Styles)

        ' The Boolean from ExportExcel is overwritten here, so the result depends only on the
        ' steps below. For example, a True from ExportExcel with MojDocument still Nothing still
        ' ends as False.
        Rez = False

        If Not MojDocument Is Nothing Then

            ' The conversion sits outside the Try, so an exception thrown by KonvertirajUHSSF is
            ' not caught here and reaches the caller instead of a message box.
            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Robno stanje")

            Try

                ' FileMode.Create makes a new file or truncates an existing one, so an earlier
                ' export at the same path is replaced. The Using block disposes the stream even if
                ' Write throws.
                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                ' Reached only when opening the file and HSSF.Write both completed without
                ' throwing.
                Rez = True

            Catch ex As Exception

                ' Any error from opening or writing, such as a locked file or a missing folder, is
                ' shown to the user and turned into a False result rather than rethrown.
                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        ' Worked cases: a built document and a writable file give True; a document left Nothing
        ' gives False with no message; a failed write gives a message box and False.
        Return Rez

    End Function

    ''' <summary>
    ''' Same path as RobnoStanjeExportExcel. The three Boolean options and kPrintanje only reach
    ''' ExportExcel.RobnaKarticaExportExcelSinglePage, and the title string given to the converter
    ''' is fixed.
    ''' </summary>
    Public Function RobnaKarticaExportExcelSinglePage(file_name As String, _DatumOd As Date, _datumDo As Date, _SviRacuni As Boolean, _SamoIzlazni As Boolean, _UkupnoNabavnaVrijednostProdaje As Boolean, kPrintanje As Printanje) As Boolean


        Dim MojDocument As ExcelExportLib.ExcelDocument
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        Dim Rez As Boolean = New ExportExcel().RobnaKarticaExportExcelSinglePage(String.Empty, _DatumOd, _datumDo, _SviRacuni, _SamoIzlazni, _UkupnoNabavnaVrijednostProdaje, kPrintanje, MojDocument, Styles)

        Rez = False

        If Not MojDocument Is Nothing Then

            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Robna kartica")

            Try

                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                Rez = True

            Catch ex As Exception

                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        Return Rez

    End Function

    ''' <summary>
    ''' Same build, convert and write path; _Veleprodaja is used only by ExportExcel.DnevniUtrzak,
    ''' so changing its meaning needs no edit here.
    ''' </summary>
    Public Function DnevniUtrzak(file_name As String, _DatumOd As Date, _datumDo As Date, _Veleprodaja As Boolean, kPrintanje As Printanje) As Boolean

        Dim MojDocument As ExcelExportLib.ExcelDocument
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        Dim Rez As Boolean = New ExportExcel().DnevniUtrzak(String.Empty, _DatumOd, _datumDo, _Veleprodaja, kPrintanje, MojDocument, Styles)

        Rez = False

        If Not MojDocument Is Nothing Then

            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Dnevni utržak")

            Try

                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                Rez = True

            Catch ex As Exception

                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        Return Rez

    End Function

    ''' <summary>
    ''' Takes only the date range and kPrintanje. As in every function here, False can mean either
    ''' that no document was built or that writing failed, and only the write failure shows a
    ''' message.
    ''' </summary>
    Public Function ObrazacKPI(file_name As String, _DatumOd As Date, _datumDo As Date, kPrintanje As Printanje) As Boolean

        Dim MojDocument As ExcelExportLib.ExcelDocument
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        Dim Rez As Boolean = New ExportExcel().ObrazacKPI(String.Empty, _DatumOd, _datumDo, kPrintanje, MojDocument, Styles)

        Rez = False

        If Not MojDocument Is Nothing Then

            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Knjiga primitaka i izdataka")

            Try

                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                Rez = True

            Catch ex As Exception

                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        Return Rez

    End Function

    ''' <summary>
    ''' _sustav and m_DatumIzradeRacuna pass untouched to ExportExcel.ObrazacIRA, in the same order,
    ''' after kPrintanje. Because the call is positional, any extra argument has to be added to both
    ''' signatures in matching positions.
    ''' </summary>
    Public Function ObrazacIRA(file_name As String, _DatumOd As Date, _datumDo As Date, kPrintanje As Printanje, _sustav As Integer, m_DatumIzradeRacuna As Boolean) As Boolean

        Dim MojDocument As ExcelExportLib.ExcelDocument
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        Dim Rez As Boolean = New ExportExcel().ObrazacIRA(String.Empty, _DatumOd, _datumDo, kPrintanje, _sustav, m_DatumIzradeRacuna, MojDocument, Styles)

        Rez = False

        If Not MojDocument Is Nothing Then

            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Knjiga izlaznih računa")

            Try

                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                Rez = True

            Catch ex As Exception

                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        Return Rez

    End Function

    ''' <summary>
    ''' Has no date parameters; the ExportExcel call receives only String.Empty, kPrintanje and the
    ''' two locals read back afterwards.
    ''' </summary>
    Public Function KnjigeDugovanja(file_name As String, kPrintanje As Printanje) As Boolean

        Dim MojDocument As ExcelExportLib.ExcelDocument
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        Dim Rez As Boolean = New ExportExcel().KnjigeDugovanja(String.Empty, kPrintanje, MojDocument, Styles)

        Rez = False

        If Not MojDocument Is Nothing Then

            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Knjiga dugovanja")

            Try

                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                Rez = True

            Catch ex As Exception

                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        Return Rez

    End Function

    ''' <summary>
    ''' _SviZapisi and _Veleprodaja go to ExportExcel.KnjigaProdajeUsluga unchanged. The file
    ''' written is the HSSF workbook produced by KonvertirajUHSSF, whatever extension file_name
    ''' carries.
    ''' </summary>
    Public Function KnjigaProdajeUsluga(file_name As String, _DatumOd As Date, _datumDo As Date, _SviZapisi As Boolean, _Veleprodaja As Boolean, kPrintanje As Printanje) As Boolean

        Dim MojDocument As ExcelExportLib.ExcelDocument
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        Dim Rez As Boolean = New ExportExcel().KnjigaProdajeUsluga(String.Empty, _DatumOd, _datumDo, _SviZapisi, _Veleprodaja, kPrintanje, MojDocument, Styles)

        Rez = False

        If Not MojDocument Is Nothing Then

            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Knjiga prodaje usluga")

            Try

                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                Rez = True

            Catch ex As Exception

                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        Return Rez

    End Function

    ''' <summary>
    ''' intFilterPlacanje is forwarded as given, and this method applies no check to its value
    ''' before the call.
    ''' </summary>
    Public Function KarticePartneraExportExcelSinglePage(file_name As String, _DatumOd As Date, _datumDo As Date, _SviZapisi As Boolean, intFilterPlacanje As Integer, kPrintanje As Printanje) As Boolean

        Dim MojDocument As ExcelExportLib.ExcelDocument
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        Dim Rez As Boolean = New ExportExcel().KarticePartneraExportExcelSinglePage(String.Empty, _DatumOd, _datumDo, _SviZapisi, intFilterPlacanje, kPrintanje, MojDocument, Styles)


        Rez = False

        If Not MojDocument Is Nothing Then

            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Kartice partnera")

            Try

                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                Rez = True

            Catch ex As Exception

                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        Return Rez

    End Function

    ''' <summary>
    ''' Differs from the SinglePage variant only in which ExportExcel method builds the document.
    ''' Both pass the same title to KonvertirajUHSSF, so the output files differ only by what that
    ''' builder produced.
    ''' </summary>
    Public Function KarticePartneraExportExcelMultiPage(file_name As String, _DatumOd As Date, _datumDo As Date, _SviZapisi As Boolean, intFilterPlacanje As Integer, kPrintanje As Printanje) As Boolean

        Dim MojDocument As ExcelExportLib.ExcelDocument
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        Dim Rez As Boolean = New ExportExcel().KarticePartneraExportExcelMultiPage(String.Empty, _DatumOd, _datumDo, _SviZapisi, intFilterPlacanje, kPrintanje, MojDocument, Styles)

        Rez = False

        If Not MojDocument Is Nothing Then

            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Kartice partnera")

            Try

                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                Rez = True

            Catch ex As Exception

                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        Return Rez

    End Function

    ''' <summary>
    ''' Fifo is forwarded unchanged alongside _SviZapisi; nothing in this method branches on either
    ''' flag.
    ''' </summary>
    Public Function KarticeArtikalaExportExcelSinglePage(file_name As String, _DatumOd As Date, _datumDo As Date, _SviZapisi As Boolean, Fifo As Boolean, kPrintanje As Printanje) As Boolean

        Dim MojDocument As ExcelExportLib.ExcelDocument
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        Dim Rez As Boolean = New ExportExcel().KarticeArtikalaExportExcelSinglePage(String.Empty, _DatumOd, _datumDo, _SviZapisi, Fifo, kPrintanje, MojDocument, Styles)

        Rez = False

        If Not MojDocument Is Nothing Then

            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Kartice artikala")

            Try

                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                Rez = True

            Catch ex As Exception

                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        Return Rez

    End Function

    ''' <summary>
    ''' Multi-page counterpart of KarticeArtikalaExportExcelSinglePage, with the same parameters and
    ''' the same title passed to the converter.
    ''' </summary>
    Public Function KarticeArtikalaExportExcelMultiPage(file_name As String, _DatumOd As Date, _datumDo As Date, _SviZapisi As Boolean, Fifo As Boolean, kPrintanje As Printanje) As Boolean

        Dim MojDocument As ExcelExportLib.ExcelDocument
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        Dim Rez As Boolean = New ExportExcel().KarticeArtikalaExportExcelMultiPage(String.Empty, _DatumOd, _datumDo, _SviZapisi, Fifo, kPrintanje, MojDocument, Styles)

        Rez = False

        If Not MojDocument Is Nothing Then

            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Kartice artikala")

            Try

                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                Rez = True

            Catch ex As Exception

                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        Return Rez

    End Function

    ''' <summary>
    ''' Takes no date range; only kPrintanje reaches ExportExcel.BankaIzvodiExportExcelMultiPage,
    ''' and the HSSF title matches the one used by BankaIzvodiExportExcelSinglePage.
    ''' </summary>
    Public Function BankaIzvodiExportExcelMultiPage(file_name As String, kPrintanje As Printanje) As Boolean

        Dim MojDocument As ExcelExportLib.ExcelDocument
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        Dim Rez As Boolean = New ExportExcel().BankaIzvodiExportExcelMultiPage(String.Empty, kPrintanje, MojDocument, Styles)
        Rez = False

        If Not MojDocument Is Nothing Then

            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Izvodi iz banke")

            Try

                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                Rez = True

            Catch ex As Exception

                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        Return Rez

    End Function

    ''' <summary>
    ''' Same as the multi-page bank export except for the ExportExcel method called, so a caller
    ''' choosing between them gets the same return rules.
    ''' </summary>
    Public Function BankaIzvodiExportExcelSinglePage(file_name As String, kPrintanje As Printanje) As Boolean

        Dim MojDocument As ExcelExportLib.ExcelDocument
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        Dim Rez As Boolean = New ExportExcel().BankaIzvodiExportExcelSinglePage(String.Empty, kPrintanje, MojDocument, Styles)
        Rez = False

        If Not MojDocument Is Nothing Then

            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Izvodi iz banke")

            Try

                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                Rez = True

            Catch ex As Exception

                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        Return Rez

    End Function

    ''' <summary>
    ''' Mirrors ObrazacIRA without its two extra options. The date range and kPrintanje go to
    ''' ExportExcel.ObrazacURA, and the written file replaces any existing one at file_name.
    ''' </summary>
    Public Function ObrazacURA(file_name As String, _DatumOd As Date, _datumDo As Date, kPrintanje As Printanje) As Boolean

        Dim MojDocument As ExcelExportLib.ExcelDocument
        Dim Styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle)

        Dim Rez As Boolean = New ExportExcel().ObrazacURA(String.Empty, _DatumOd, _datumDo, kPrintanje, MojDocument, Styles)

        Rez = False

        If Not MojDocument Is Nothing Then

            Dim HSSF As NPOI.HSSF.UserModel.HSSFWorkbook = New ExcelKonverter().KonvertirajUHSSF(MojDocument, Styles, "Knjiga ulaznih računa")

            Try

                Using fs As IO.FileStream = New IO.FileStream(file_name, IO.FileMode.Create)
                    HSSF.Write(fs)
                    fs.Close()
                End Using

                Rez = True

            Catch ex As Exception

                MsgBox(ex.Message)

                Rez = False

            End Try

        End If

        Return Rez

    End Function

End Class
