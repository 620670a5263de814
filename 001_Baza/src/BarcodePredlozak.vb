Imports System.ComponentModel

''' <summary>
''' Holds barcode settings as bindable properties. Each setter stores the value first and then calls
''' the inherited NotifyPropertyChanged with the property's own name, so a listener that reads the
''' property during the event sees the new value.
''' </summary>
Public Class BarcodePredlozak
    Inherits RedosljedIspisKolona

    Private _PDFBarcode As Boolean
    Private _PDFBarcodePozicija As Integer
    Private _PDFBarcodeMarginTop As Decimal
    Private _PDFBarcodeMarginBottom As Decimal
    ''' <summary>
    ''' Integer flag behind PDFBarcodeNEHRBool. That Boolean view treats only the value 1 as set.
    ''' </summary>
    Private _PDFBarcodeNEHR As Integer

    ''' <summary>
    ''' The QR settings follow the same pattern as the PDF ones, but have no margins and no NEHR
    ''' flag.
    ''' </summary>
    Private _QRBarcode As Boolean
    Private _QRBarcodePozicija As Integer

    Public Property PDFBarcode As Boolean
        Get
            Return _PDFBarcode
        End Get
        Set(value As Boolean)
            _PDFBarcode = value
            NotifyPropertyChanged("PDFBarcode")
        End Set
    End Property

    Public Property PDFBarcodePozicija As Integer
        Get
            Return _PDFBarcodePozicija
        End Get
        Set(value As Integer)
            _PDFBarcodePozicija = value
            NotifyPropertyChanged("PDFBarcodePozicija")
        End Set
    End Property

    Public Property PDFBarcodeMarginTop As Decimal
        Get
            Return _PDFBarcodeMarginTop
        End Get
        Set(value As Decimal)
            _PDFBarcodeMarginTop = value
            NotifyPropertyChanged("PDFBarcodeMarginTop")
        End Set
    End Property

    Public Property PDFBarcodeMarginBottom As Decimal
        Get
            Return _PDFBarcodeMarginBottom
        End Get
        Set(value As Decimal)
            _PDFBarcodeMarginBottom = value
            NotifyPropertyChanged("PDFBarcodeMarginBottom")
        End Set
    End Property

    Public Property PDFBarcodeNEHR As Integer
        Get
            Return _PDFBarcodeNEHR
        End Get
        Set(value As Integer)
            _PDFBarcodeNEHR = value
            NotifyPropertyChanged("PDFBarcodeNEHR")
        End Set
    End Property

    ''' <summary>
    ''' Category groups this property under Opcija in a PropertyGrid. It stores nothing of its own
    ''' and reads through to _PDFBarcodeNEHR. The getter treats only 1 as True, so 0, 2 or -1 all
    ''' read as False.
    ''' </summary>
    <Category("Opcija")>
    Public Property PDFBarcodeNEHRBool As Boolean
        Get
            If _PDFBarcodeNEHR = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
        Set(value As Boolean)
            ' The setter writes only 0 or 1, so a stored 2 becomes 0 after setting False. Both
            ' names are raised because both properties now read a new value.
            If value Then
                _PDFBarcodeNEHR = 1
            Else
                _PDFBarcodeNEHR = 0
            End If
            NotifyPropertyChanged("PDFBarcodeNEHRBool")
            NotifyPropertyChanged("PDFBarcodeNEHR")
        End Set
    End Property

    Public Property QRBarcode As Boolean
        Get
            Return _QRBarcode
        End Get
        Set(value As Boolean)
            _QRBarcode = value
            NotifyPropertyChanged("QRBarcode")
        End Set
    End Property

    Public Property QRBarcodePozicija As Integer
        Get
            Return _QRBarcodePozicija
        End Get
        Set(value As Integer)
            _QRBarcodePozicija = value
            NotifyPropertyChanged("QRBarcodePozicija")
        End Set
    End Property

End Class
