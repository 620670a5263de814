' Stand-in for MigraDoc's PdfDocumentRenderer: hands the document to MigraDocCore's
' PdfDocumentRenderer, which lays it out and writes the PDF.
Imports MR = MigraDocCore.Rendering

Namespace MigraDoc.Rendering

    Public Class PdfDocumentRenderer
        Private ReadOnly _core As MR.PdfDocumentRenderer
        Private _document As DocumentObjectModel.Document

        Public Sub New(unicode As Boolean)
            _core = New MR.PdfDocumentRenderer(unicode)
        End Sub

        Public Property Document As DocumentObjectModel.Document
            Get
                Return _document
            End Get
            Set(value As DocumentObjectModel.Document)
                _document = value
                _core.Document = value.Core
            End Set
        End Property

        Public Sub RenderDocument()
            _core.RenderDocument()
        End Sub

        Public Sub Save(path As String)
            _core.Save(path)
        End Sub
    End Class

End Namespace
