' Stand-in for MigraDoc's PdfDocumentRenderer: hands the document to MigraDocCore's
' PdfDocumentRenderer, which lays it out and writes the PDF.
Imports MR = MigraDocCore.Rendering

Namespace MigraDoc.Rendering

    Public Class PdfDocumentRenderer
        Private ReadOnly _core As MR.PdfDocumentRenderer

        Public Sub New(unicode As Boolean)
            _core = New MR.PdfDocumentRenderer(unicode)
        End Sub

        Public WriteOnly Property Document As DocumentObjectModel.Document
            Set(value As DocumentObjectModel.Document)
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
