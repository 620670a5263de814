''' <summary>
''' The bank statements' side of the program (kBankeIzvodi): the documents already linked to the
''' statement lines being entered, one list of IDs per kind of document, which
''' BankaIzvodiOdabirRacuna leaves out of its choice.
''' </summary>
Public Class BankaIzvodi

    Public Property IgnorirajIDFakture As New List(Of Integer)
    Public Property IgnorirajIDFaktureMalo As New List(Of Integer)
    Public Property IgnorirajIDOtpremnice As New List(Of Integer)
    Public Property IgnorirajIDOtpremniceMalo As New List(Of Integer)
    Public Property IgnorirajIDPonuda As New List(Of Integer)
    Public Property IgnorirajIDUFakture As New List(Of Integer)
    Public Property IgnorirajIDDostavniceDobavljaca As New List(Of Integer)
    Public Property IgnorirajIDNarudzbenice As New List(Of Integer)

    ''' <summary>The IDs as an SQL list, e.g. (3,7,12).</summary>
    Public Function GenerirajIgnorirajString(ByVal lista As List(Of Integer)) As String
        Return "(" & String.Join(",", lista) & ")"
    End Function

End Class
