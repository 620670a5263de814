' Stand-in for MigraDoc's TextMeasurement: measures a string in a font through MigraDocCore's
' TextMeasurement, on a measuring context of its own (MigraDocCore asks for one, MigraDoc did not),
' and hands the size back as a System.Drawing.SizeF.
Imports M = MigraDocCore.DocumentObjectModel
Imports PdfSharpCore.Drawing

Namespace MigraDoc.DocumentObjectModel

    Public Class TextMeasurement
        Private ReadOnly _core As M.TextMeasurement

        Public Sub New(font As Font)
            Engine.Prepare()
            _core = New M.TextMeasurement(XGraphics.CreateMeasureContext(New XSize(2000, 2000), XGraphicsUnit.Point, XPageDirection.Downwards), font.Core)
        End Sub

        Public Property Font As Font
            Get
                Return New Font(_core.Font)
            End Get
            Set(value As Font)
                _core.Font = value.Core
            End Set
        End Property

        Public Function MeasureString(text As String, unitType As UnitType) As System.Drawing.SizeF
            Dim s = _core.MeasureString(text, CType(CInt(unitType), M.UnitType))
            Return New System.Drawing.SizeF(CSng(s.Width), CSng(s.Height))
        End Function
    End Class

End Namespace
