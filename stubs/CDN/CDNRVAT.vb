' Stand-in for the accounting program's COM library CDNRVAT: the records of the VAT registers and
' their elements, kept in the stand-in's company database (CDNBase.Baza).
Namespace CDNRVAT
    Public Class VAT
        Inherits CDNBase.Obiekt
        Public Property Podmiot As CDNHeal.Kontrahent
        Public Property NipE As String = ""
        Public Property JPK_FA As Integer
        Public Property Dokument As String = ""
        Public Property Typ As Integer
        Public Property Rejestr As String = ""
        Public Property DataZap As Date
        Public Property DataOpe As Date
        Public Property DataWys As Date
        Public Property Termin As Date
        Public Property FormaPlatnosci As CDNHeal.FormaPlatnosci
        Public Property Korekta As Integer
        Public Property KorektaDo As String = ""
        Public Property Rodzaj As Integer
        Public ReadOnly Property Elementy As New Elementy
        Private ReadOnly KodyJPK As New List(Of String)

        Public Sub DodajKodJPKV7Bezwarunkowo(ByVal Kod As String)
            KodyJPK.Add(Kod)
        End Sub

        ''' <summary>
        ''' The document numbers of the saved records with this record's document number and
        ''' counterparty, or "" when there are none.
        ''' </summary>
        Public Function SprawdzDuplikatVATEx(ByVal Tryb As Integer) As String
            Return String.Join(", ", Tabela.Cast(Of VAT).Where(Function(z) z.Dokument = Dokument AndAlso z.Podmiot?.Akronim = Podmiot?.Akronim).Select(Function(z) z.Dokument))
        End Function

        Friend Overrides Function Opis() As String
            Return "Zapis VAT: rejestr " & Rejestr & ", typ " & Typ & ", dokument " & Dokument &
                ", daty " & DataZap.ToString("yyyy-MM-dd") & " " & DataOpe.ToString("yyyy-MM-dd") & " " & DataWys.ToString("yyyy-MM-dd") &
                ", kontrahent " & Podmiot?.Akronim & ", NIP " & NipE & ", forma płatności " & FormaPlatnosci?.Nazwa &
                ", elementy: " & String.Join("; ", Elementy.Select(Function(e) e.Stawka & "% " & e.Netto.ToString("0.00") & " " & e.VAT.ToString("0.00"))) &
                ", kody JPK: " & String.Join(" ", KodyJPK)
        End Function
    End Class

    Public Class VATClass
        Inherits VAT
    End Class

    Public Class Elementy
        Inherits List(Of VATElement)

        Public Function AddNew() As VATElement
            Dim _Element As New VATElement
            Add(_Element)
            Return _Element
        End Function
    End Class

    Public Class VATElement
        Public Property Stawka As Double
        Public Property Flaga As Integer
        Public Property Odliczenia As Integer
        Public Property RodzajZakupu As Integer
        Public Property Netto As Decimal
        Public Property VAT As Decimal
    End Class
End Namespace
