' Stand-in for the accounting program's COM library CDNBase: the application object, its login and
' the session that hands out the program's objects and saves them. The program, its database and
' its hardware key can't be had here: one company database lives in the process instead (Baza),
' shared by every login and session, and each save prints what it stored on standard output.
Imports System.Text.RegularExpressions

Namespace CDNBase
    Public Class Application
        Public HASPServerCommandLine As String = ""
        ''' <summary>
        ''' Empty: the stand-in has no hardware key to fail.
        ''' </summary>
        Public HASPErrorDesc As String = ""

        ''' <summary>
        ''' Refuses an empty operator or company. Every company name opens the one database.
        ''' </summary>
        Public Function Login(ByVal NazwaOperatora As String, ByVal Haslo As String, ByVal Firma As String,
                              Optional KP As Boolean = False, Optional KH As Boolean = False, Optional KH_plus As Boolean = False,
                              Optional ST As Boolean = False, Optional FA As Boolean = False, Optional MAG As Boolean = False,
                              Optional PK As Boolean = False, Optional PK_plus As Boolean = False, Optional CRM As Boolean = False,
                              Optional ANL As Boolean = False, Optional DET As Boolean = False, Optional BIU As Boolean = False,
                              Optional SRW As Boolean = False, Optional OBD As Boolean = False, Optional KB As Boolean = False,
                              Optional KB_plus As Boolean = False, Optional HA_plus As Boolean = False, Optional CRM_plus As Boolean = False) As Zalogowanie
            If String.IsNullOrEmpty(NazwaOperatora) OrElse String.IsNullOrEmpty(Firma) Then Throw New ArgumentException("Nie podano operatora lub firmy.")
            Return New Zalogowanie
        End Function

        ''' <summary>
        ''' Releases the application; the stand-in holds nothing to release.
        ''' </summary>
        Public Sub UnlockApp()
        End Sub
    End Class

    Public Class Zalogowanie
        Public Function CreateSession() As AdoSession
            Return New AdoSession
        End Function
    End Class

    Public Class AdoSession
        Private ReadOnly Obiekty As New List(Of Obiekt)

        Public Function CreateObject(ByVal Nazwa As String) As Object
            Select Case Nazwa
                Case "CDN.Kontrahenci"
                    Return New Kolekcja(Of CDNHeal.Kontrahent)(Me, Baza.Kontrahenci)
                Case "CDN.RejestryVat"
                    Return New Kolekcja(Of CDNRVAT.VATClass)(Me, Baza.RejestryVat)
                Case "CDN.FormyPlatnosci"
                    Return New Kolekcja(Of CDNHeal.FormaPlatnosci)(Me, Baza.FormyPlatnosci)
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & Nazwa)
        End Function

        Friend Function Dolacz(Of T As Obiekt)(ByVal _Obiekt As T, ByVal _Tabela As List(Of Obiekt)) As T
            _Obiekt.Tabela = _Tabela
            Obiekty.Add(_Obiekt)
            Return _Obiekt
        End Function

        ''' <summary>
        ''' Stores what this session created or changed; nothing else is kept.
        ''' </summary>
        Public Sub Save()
            For Each _Obiekt In Obiekty
                _Obiekt.Zapisz()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The objects of one table, as a session hands them out.
    ''' </summary>
    Public Class Kolekcja(Of T As {Obiekt, New})
        Private ReadOnly Sesja As AdoSession
        Private ReadOnly Tabela As List(Of Obiekt)

        Friend Sub New(ByVal _Sesja As AdoSession, ByVal _Tabela As List(Of Obiekt))
            Sesja = _Sesja
            Tabela = _Tabela
        End Sub

        Public Function AddNew() As T
            Return Sesja.Dolacz(New T, Tabela)
        End Function

        ''' <summary>
        ''' The saved object whose field matches a filter such as "Knt_Kod='A''B'" ('' stands for a
        ''' quote); throws when none does.
        ''' </summary>
        Public Function Item(ByVal Filtr As String) As T
            Dim _Filtr = Regex.Match(Filtr, "^\s*(\w+)\s*=\s*'(.*)'\s*$")
            Dim _Wartosc = _Filtr.Groups(2).Value.Replace("''", "'")
            For Each _Obiekt In Tabela
                If String.Equals(_Obiekt.Pole(_Filtr.Groups(1).Value), _Wartosc, StringComparison.OrdinalIgnoreCase) Then Return Sesja.Dolacz(CType(_Obiekt.Kopia(), T), Tabela)
            Next
            Throw New KeyNotFoundException("Nie znaleziono: " & Filtr)
        End Function
    End Class

    Public MustInherit Class Obiekt
        Friend Id As Integer
        Friend Tabela As List(Of Obiekt)

        Friend Overridable Function Pole(ByVal Nazwa As String) As String
            Throw New ArgumentException("Nieznane pole: " & Nazwa)
        End Function

        ''' <summary>
        ''' What a save prints.
        ''' </summary>
        Friend MustOverride Function Opis() As String

        Friend Overridable Function Kopia() As Obiekt
            Return CType(MemberwiseClone(), Obiekt)
        End Function

        ''' <summary>
        ''' Throws when the object can't be saved as it is.
        ''' </summary>
        Friend Overridable Sub Sprawdz()
        End Sub

        Friend Sub Zapisz()
            Dim _Indeks = Tabela.FindIndex(Function(z) Id <> 0 AndAlso z.Id = Id)
            If _Indeks >= 0 AndAlso Tabela(_Indeks).Opis() = Opis() Then Return
            Sprawdz()
            If _Indeks < 0 Then
                Id = Baza.NoweId()
                Tabela.Add(Kopia())
            Else
                Tabela(_Indeks) = Kopia()
            End If
            Console.WriteLine(Opis())
        End Sub
    End Class

    ''' <summary>
    ''' The company database: at the start the counterparty !NIEOKREŚLONY! and a few payment forms.
    ''' </summary>
    Friend Module Baza
        Friend ReadOnly Kontrahenci As New List(Of Obiekt) From {New CDNHeal.Kontrahent With {.Id = 1, .Akronim = "!NIEOKREŚLONY!", .Nazwa1 = "!NIEOKREŚLONY!"}}
        Friend ReadOnly FormyPlatnosci As New List(Of Obiekt) From {
            New CDNHeal.FormaPlatnosci With {.Id = 2, .Nazwa = "gotówka"},
            New CDNHeal.FormaPlatnosci With {.Id = 3, .Nazwa = "przelew"},
            New CDNHeal.FormaPlatnosci With {.Id = 4, .Nazwa = "karta"}}
        Friend ReadOnly RejestryVat As New List(Of Obiekt)
        Private OstatnieId As Integer = 4

        Friend Function NoweId() As Integer
            OstatnieId += 1
            Return OstatnieId
        End Function
    End Module
End Namespace
