' Stand-in for the accounting program's COM library CDNHeal: counterparties and payment forms,
' kept in the stand-in's company database (CDNBase.Baza).
Imports System.Text.RegularExpressions

Namespace CDNHeal
    Public Class Kontrahent
        Inherits CDNBase.Obiekt
        Public Property Akronim As String = ""
        Public Property NipE As String = ""
        Public Property Finalny As Integer
        Public Property Nazwa1 As String = ""
        Public Property Nazwa2 As String = ""
        Public Property Nazwa3 As String = ""
        Public Property Adres As New Adres
        Public ReadOnly Property NumerNIP As New NumerNIP

        Friend Overrides Function Pole(ByVal Nazwa As String) As String
            Select Case Nazwa.ToUpper
                Case "KNT_KOD"
                    Return Akronim
                Case "KNT_NIP"
                    Return NipE
            End Select
            Return MyBase.Pole(Nazwa)
        End Function

        Friend Overrides Function Opis() As String
            Return "Kontrahent: " & Akronim & ", NIP: " & NipE & ", nazwa: " & Nazwa1 & Nazwa2 & Nazwa3
        End Function

        Friend Overrides Function Kopia() As CDNBase.Obiekt
            Dim _Kopia = CType(MyBase.Kopia(), Kontrahent)
            _Kopia.Adres = Adres.Kopia()
            Return _Kopia
        End Function

        ''' <summary>
        ''' The code of a counterparty is unique.
        ''' </summary>
        Friend Overrides Sub Sprawdz()
            If Tabela.Exists(Function(z) z.Id <> Id AndAlso String.Equals(z.Pole("Knt_Kod"), Akronim, StringComparison.OrdinalIgnoreCase)) Then
                Throw New InvalidOperationException("Kontrahent o kodzie " & Akronim & " już istnieje.")
            End If
        End Sub
    End Class

    Public Class Adres
        Public Property Ulica As String = ""
        Public Property KodPocztowyZKreska As String = ""
        Public Property Miasto As String = ""
        Public Property Dodatkowe As String = ""

        Friend Function Kopia() As Adres
            Return CType(MemberwiseClone(), Adres)
        End Function
    End Class

    Public Class NumerNIP
        ''' <summary>
        ''' 1 for a NIP of ten digits whose last digit is the check digit (the first nine weighted
        ''' 6 5 7 2 3 4 5 6 7, summed, modulo 11), else 0.
        ''' </summary>
        Public Function SprawdzNIP(ByVal Kraj As String, ByVal Nip As String) As Integer
            If Not Regex.IsMatch(Nip, "^[0-9]{10}$") Then Return 0
            Dim _Wagi() As Integer = {6, 5, 7, 2, 3, 4, 5, 6, 7}
            Dim _Suma As Integer = 0
            For i = 0 To 8
                _Suma += _Wagi(i) * Integer.Parse(Nip(i))
            Next
            Return If(_Suma Mod 11 = Integer.Parse(Nip(9)), 1, 0)
        End Function
    End Class

    Public Class FormaPlatnosci
        Inherits CDNBase.Obiekt
        Public Property Nazwa As String = ""

        Friend Overrides Function Pole(ByVal Nazwa As String) As String
            If Nazwa.ToUpper = "FPL_NAZWA" Then Return Me.Nazwa
            Return MyBase.Pole(Nazwa)
        End Function

        Friend Overrides Function Opis() As String
            Return "Forma płatności: " & Nazwa
        End Function
    End Class
End Namespace
