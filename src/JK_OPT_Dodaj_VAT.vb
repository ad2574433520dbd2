' Holds VAT register records, contractors and documents in module-level structures, then writes
' each VAT register record to the accounting system through its CDNRVAT and CDNHeal COM objects. A
' record has to be complete before it is appended to JK_RejestryVAT. That means its positions, GTU
' attributes, payments and SumaNettoSYS must already be set, because the structure is copied into
' the array and every later add reallocates the arrays inside it. Dodaj_Vat_Sprzedaz walks
' JK_RejestryVAT and opens a new session for each record. It finds the contractor by NIP or code,
' fills the register header and VAT elements, and saves only when the duplicate check returns an
' empty string. A failure on one record is logged to the status form and the loop goes on with the
' next.
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Reduktor_Pamieci
Imports ValdeLix.Form1
Imports System.Reflection
Imports CDNBase
Imports CDNHeal
Imports CDNRVAT
Imports ValdeLix.Module_OPT_LogowanieAutomatyczne
Imports OP_KASBOLib

Public Module JK_OPT_Dodaj_VAT

#Region "Deklarajca struktur Rejestrów VAT i Dokumentów"

    ''' <summary>
    ''' These module-level stores are shared across the program. Because they are structure fields
    ''' rather than properties, calls such as JK_RejestryVAT.DodajRejestrVAT change the stored data
    ''' in place and not a copy.
    ''' </summary>
    Public JK_Dokument As _Dokument
    Public JK_Kontrahenci As _Kontrahenci
    Public JK_RejestryVAT As _RejestryVAT
    Public _Szukaj_Najpierw_NIP As Boolean = True
    Public Structure _RejestryVAT
        ''' <summary>
        ''' Stays Nothing until the first record is added; each add allocates a new array exactly
        ''' one slot longer.
        ''' </summary>
        Dim RejestryVAT() As _RejestrVAT
        ''' <summary>
        ''' Appends the record unless a stored one has the same NUMER, REJESTR and SumaNettoSYS. All
        ''' three must match, so the same number in another register, or with a different net total,
        ''' is still added. SumaNettoSYS is read from the field, not recomputed from the positions,
        ''' and is compared as an exact Double.
        ''' </summary>
        Sub DodajRejestrVAT_BezDuplikatow_TRANSAKCJA_REJESTR_SumaNettoSYS(ByVal RejestrVAT As _RejestrVAT)
            Try
                If IsNothing(RejestryVAT) Then
                    ' First record: ReDim to upper bound 0 creates a one-element array, and the
                    ' record goes to index 0.
                    ReDim Preserve RejestryVAT(0)
                    RejestryVAT(RejestryVAT.Length - 1) = RejestrVAT
                Else
                    Dim _czy_jest_juz_w_koszyku As Boolean = False
                    For Each _rejestr In RejestryVAT
                        If _rejestr.NUMER = RejestrVAT.NUMER And _rejestr.REJESTR = RejestrVAT.REJESTR And _rejestr.SumaNettoSYS = RejestrVAT.SumaNettoSYS Then
                            _czy_jest_juz_w_koszyku = True
                            Exit For
                        End If
                    Next
                    If Not _czy_jest_juz_w_koszyku Then
                        ' Using the old length as the new upper bound adds exactly one slot. For
                        ' example, 3 records (indices 0-2) become 4, and the new one lands at
                        ' index 3, which is Length - 1.
                        ReDim Preserve RejestryVAT(RejestryVAT.Length)
                        RejestryVAT(RejestryVAT.Length - 1) = RejestrVAT
                    End If
                End If
            Catch ex As Exception
                oo()
            End Try
        End Sub
        ''' <summary>
        ''' Uses the same one-slot growth but has no duplicate test, so the same record can be
        ''' stored any number of times.
        ''' </summary>
        Sub DodajRejestrVAT(ByVal RejestrVAT As _RejestrVAT)
            Try
                If IsNothing(RejestryVAT) Then
                    ReDim Preserve RejestryVAT(0)
                Else
                    ReDim Preserve RejestryVAT(RejestryVAT.Length)
                End If
                RejestryVAT(RejestryVAT.Length - 1) = RejestrVAT
            Catch ex As Exception
                oo()
            End Try
        End Sub
    End Structure
    Public Structure _RejestrVAT
        Dim Czy_Sprzedaz As Boolean
        Dim Czy_Sprzedaz_Paragony As Boolean

        Dim ID_ZRODLA As String
        Dim MODUL As String
        Dim TYP As String
        Dim REJESTR As String
        Dim DATA_WYSTAWIENIA As Date
        Dim DATA_SPRZEDAZY As Date
        Dim DATA_WPLYWU As Date
        Dim TERMIN As Date
        Dim NUMER As String
        Dim KOREKTA As String
        Dim KOREKTA_NUMER As String
        Dim METODA_KASOWA As String
        Dim FISKALNA As String
        Dim DETALICZNA As String
        Dim WEWNETRZNA As String
        Dim EKSPORT As String
        Dim FINALNY As String
        Dim PODATNIK_CZYNNY As String
        Dim IDENTYFIKATOR_KSIEGOWY As String
        Dim TYP_PODMIOTU As String
        Dim PODMIOT As String
        Dim PODMIOT_ID As String
        Dim PODMIOT_NIP As String
        Dim NAZWA1 As String
        Dim NAZWA2 As String
        Dim NAZWA3 As String
        Dim NIP_KRAJ As String
        Dim NIP As String
        Dim KRAJ As String
        Dim WOJEWODZTWO As String
        Dim POWIAT As String
        Dim GMINA As String
        Dim ULICA As String
        Dim NR_DOMU As String
        Dim NR_LOKALU As String
        Dim MIASTO As String
        Dim KOD_POCZTOWY As String
        Dim POCZTA As String
        Dim DODATKOWE As String
        Dim TYP_PLATNIKA As String
        Dim PLATNIK As String
        Dim PLATNIK_ID As String
        Dim PLATNIK_NIP As String
        Dim PESEL As String
        Dim ROLNIK As String
        Dim KATEGORIA As String
        Dim KATEGORIA_ID As String
        Dim OPIS As String
        Dim WALUTA As String
        Dim FORMA_PLATNOSCI As String
        Dim FORMA_PLATNOSCI_ID As String
        Dim DEKLARACJA_VAT7 As String
        Dim DEKLARACJA_VATUE As String
        Dim DEKLARACJA_VAT27 As String
        Dim KURS_WALUTY As String
        Dim NOTOWANIE_WALUTY_ILE As String
        Dim NOTOWANIE_WALUTY_ZA_ILE As String
        Dim DATA_KURSU As String
        Dim KURS_DO_KSIEGOWANIA As String
        Dim KURS_WALUTY_2 As String
        Dim NOTOWANIE_WALUTY_ILE_2 As String
        Dim NOTOWANIE_WALUTY_ZA_ILE_2 As String
        Dim DATA_KURSU_2 As String
        Dim PLATNOSC_VAT_W_PLN As String
        Dim AKCYZA_NA_WEGIEL As String

        ''' <summary>
        ''' Each position becomes one register element in Dodaj_Vat_Sprzedaz, and the OddajSume
        ''' functions total these positions.
        ''' </summary>
        Public PozycjeVAT() As _PozycjaVAT
        ''' <summary>
        ''' Filled only through Dodaj_Atrybuty_GTU; each entry becomes one JPK_V7 code on the saved
        ''' register entry.
        ''' </summary>
        Dim Atrybuty_GTU() As _GTU

        Dim PlatnosciVAT() As _PlatnoscVAT

        Public ATRYBUTY As Object

        ''' <summary>
        ''' The duplicate check in DodajRejestrVAT_BezDuplikatow_TRANSAKCJA_REJESTR_SumaNettoSYS
        ''' compares this field as it stands, so it has to be set before the record is appended.
        ''' </summary>
        Public SumaNettoSYS As Double
        Public SumaVATSYS As Double

        ''' <summary>
        ''' Adds a marker only when the trimmed value is neither blank nor "0" and the code parses
        ''' into Enum_Kod, ignoring case. For example, ("gtu_01", "1") is stored as GTU_01 with
        ''' value "1", while ("GTU_01", "0") or an unrecognised name is dropped without notice.
        ''' </summary>
        Sub Dodaj_Atrybuty_GTU(Kod_GTU As String, Optional Wartosc_GTU As String = "")
            If Wartosc_GTU.Trim <> "" And Wartosc_GTU.Trim <> "0" Then

                Dim _temp_GTU As _GTU = Nothing
                _temp_GTU.kod = _GTU.Enum_Kod._Empty
                If [Enum].TryParse(Kod_GTU, True, _temp_GTU.kod) Then
                    If IsNothing(Atrybuty_GTU) Then
                        ReDim Preserve Atrybuty_GTU(0)
                    Else
                        ReDim Preserve Atrybuty_GTU(Me.Atrybuty_GTU.Length)
                    End If

                    ' wartosc keeps the raw, untrimmed value. For TYP_DOKUMENTU,
                    ' Dodaj_Vat_Sprzedaz sends this text, not the enum name, as the JPK code.
                    _temp_GTU.wartosc = Wartosc_GTU & ""
                    Atrybuty_GTU(Atrybuty_GTU.Length - 1) = _temp_GTU
                End If

            End If

        End Sub

        ''' <summary>
        ''' Appends in place. Structures are copied when passed, so positions must be added before
        ''' the record is handed to DodajRejestrVAT.
        ''' </summary>
        Sub DodajPozycjeVAT(ByVal PozycjaVAT As _PozycjaVAT)
            If IsNothing(PozycjeVAT) Then
                ReDim Preserve PozycjeVAT(0)
            Else
                ReDim Preserve PozycjeVAT(PozycjeVAT.Length)
            End If
            PozycjeVAT(PozycjeVAT.Length - 1) = PozycjaVAT
        End Sub
        ''' <summary>
        ''' Uses the same one-slot growth as DodajPozycjeVAT for payment rows.
        ''' </summary>
        Sub DodajPlatnosciVAT(ByVal PlatnoscVAT As _PlatnoscVAT)
            If IsNothing(PlatnosciVAT) Then
                ReDim Preserve PlatnosciVAT(0)
            Else
                ReDim Preserve PlatnosciVAT(PlatnosciVAT.Length)
            End If
            PlatnosciVAT(PlatnosciVAT.Length - 1) = PlatnoscVAT
        End Sub
        ''' <summary>
        ''' Totals NETTO_SYS over all positions; for example, 100.00 and 50.50 give 150.5, and no
        ''' positions give 0. The return type is not declared, so the Double comes back as Object.
        ''' </summary>
        Function OddajSumeNetto_SYS()
            Try
                If Not IsNothing(PozycjeVAT) Then
                    Dim Suma As Double = 0
                    For Each pozycja In PozycjeVAT
                        Suma += pozycja.NETTO_SYS
                    Next
                    Return Suma
                Else
                    Return 0
                End If
            Catch ex As Exception
                oo()
            End Try
        End Function
        ''' <summary>
        ''' Same summation as OddajSumeNetto_SYS, over VAT_SYS.
        ''' </summary>
        Function OddajSumeVAT_SYS()
            Try
                If Not IsNothing(PozycjeVAT) Then
                    Dim Suma As Double = 0
                    For Each pozycja In PozycjeVAT
                        Suma += pozycja.VAT_SYS
                    Next
                    Return Suma
                Else
                    Return 0
                End If
            Catch ex As Exception
                oo()
            End Try
        End Function
        ''' <summary>
        ''' Totals the plain NETTO values, not the _SYS ones. These NETTO values are the ones
        ''' Dodaj_Vat_Sprzedaz writes into register elements.
        ''' </summary>
        Function OddajSumeNetto_Poz()
            Try
                If Not IsNothing(PozycjeVAT) Then
                    Dim Suma As Double = 0
                    For Each pozycja In PozycjeVAT
                        Suma += pozycja.NETTO
                    Next
                    Return Suma
                Else
                    Return 0
                End If
            Catch ex As Exception
                oo()
            End Try
        End Function
        ''' <summary>
        ''' Same summation over the plain VAT values.
        ''' </summary>
        Function OddajSumeVAT_Poz()
            Try
                If Not IsNothing(PozycjeVAT) Then
                    Dim Suma As Double = 0
                    For Each pozycja In PozycjeVAT
                        Suma += pozycja.VAT
                    Next
                    Return Suma
                Else
                    Return 0
                End If
            Catch ex As Exception
                oo()
            End Try
        End Function

    End Structure
    ''' <summary>
    ''' A contractor list with two keys, NIP and AKRONIM, each with its own add-if-absent method and
    ''' lookup method.
    ''' </summary>
    Public Structure _Kontrahenci
        Dim Kontrahenci() As _KONTRAHENT
        Sub DodajKontrahenta(ByVal Kontrahent As _KONTRAHENT)
            If IsNothing(Kontrahenci) Then
                ReDim Preserve Kontrahenci(0)
            Else
                ReDim Preserve Kontrahenci(Kontrahenci.Length)
            End If
            Kontrahenci(Kontrahenci.Length - 1) = Kontrahent
        End Sub
        ''' <summary>
        ''' Adds only when no stored contractor has a first address whose NIP equals Nip.
        ''' Contractors without addresses never count as matches, and addresses after index 0 are
        ''' not checked here, unlike OddajKontrahenta_NIP, which scans them all. The match is exact,
        ''' so "123-456" and "123456" are different.
        ''' </summary>
        Sub DodajKontrahentaJakGoNieMa_NIP(ByVal Kontrahent As _KONTRAHENT, ByVal Nip As String)
            Try
                Dim _czy_jest_juz As Boolean = False
                If Not IsNothing(Kontrahenci) Then
                    For Each __kontrahent In Kontrahenci
                        If Not IsNothing(__kontrahent.ADRESY) Then
                            If __kontrahent.ADRESY(0).NIP = Nip Then
                                _czy_jest_juz = True
                                Exit For
                            End If
                        End If
                    Next
                End If
                If Not _czy_jest_juz Then
                    If IsNothing(Kontrahenci) Then
                        ReDim Preserve Kontrahenci(0)
                    Else
                        ReDim Preserve Kontrahenci(Kontrahenci.Length)
                    End If
                    Kontrahenci(Kontrahenci.Length - 1) = Kontrahent
                End If
            Catch ex As Exception
                oo()
            End Try
        End Sub
        ''' <summary>
        ''' Same add-if-absent rule, keyed on AKRONIM and compared with the = operator.
        ''' </summary>
        Sub DodajKontrahentaJakGoNieMa_AKRONIM(ByVal Kontrahent As _KONTRAHENT, ByVal Akronim As String)
            Try
                Dim _czy_jest_juz As Boolean = False
                If Not IsNothing(Kontrahenci) Then
                    For Each __kontrahent In Kontrahenci
                        If __kontrahent.AKRONIM = Akronim Then
                            _czy_jest_juz = True
                            Exit For
                        End If
                    Next
                End If
                If Not _czy_jest_juz Then
                    If IsNothing(Kontrahenci) Then
                        ReDim Preserve Kontrahenci(0)
                    Else
                        ReDim Preserve Kontrahenci(Kontrahenci.Length)
                    End If
                    Kontrahenci(Kontrahenci.Length - 1) = Kontrahent
                End If
            Catch ex As Exception
                oo()
            End Try
        End Sub
        ''' <summary>
        ''' Returns the first contractor whose AKRONIM equals Akronim. When none matches, the loop
        ''' ends and the function yields a default _KONTRAHENT whose fields are all Nothing.
        ''' </summary>
        Function OddajKontrahenta_AKRONIM(ByVal Akronim As String) As _KONTRAHENT
            Try
                If Not IsNothing(Kontrahenci) Then
                    For Each __kontrahent In Kontrahenci
                        If __kontrahent.AKRONIM = Akronim Then
                            Return __kontrahent
                        End If
                    Next
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                oo()
            End Try
        End Function
        ''' <summary>
        ''' Unlike the NIP add method, this scans every address of every contractor and returns the
        ''' first contractor that owns an address with a matching NIP.
        ''' </summary>
        Function OddajKontrahenta_NIP(ByVal NIP As String) As _KONTRAHENT
            Try
                If Not IsNothing(Kontrahenci) Then
                    For Each __kontrahent In Kontrahenci
                        If Not IsNothing(__kontrahent.ADRESY) Then
                            For Each __adres In __kontrahent.ADRESY
                                If __adres.NIP = NIP Then
                                    Return __kontrahent
                                End If
                            Next
                        End If
                    Next
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                oo()
            End Try
        End Function
    End Structure
    Public Structure _KONTRAHENT
        Dim AKRONIM As String
        Dim EKSPORT As String
        Dim FINALNY As String
        Dim PLATNIK_VAT As String
        Dim FORMA_PLATNOSCI As String
        Dim KRAJ_ISO As String
        Dim ADRESY() As _ADRES
        Dim ALGORYTM As String
        ''' <summary>
        ''' Appends an address; the address at index 0 is the only one
        ''' DodajKontrahentaJakGoNieMa_NIP checks.
        ''' </summary>
        Sub DodajAdres(ByVal Adres As _ADRES)
            If IsNothing(ADRESY) Then
                ReDim Preserve ADRESY(0)
            Else
                ReDim Preserve ADRESY(ADRESY.Length)
            End If
            ADRESY(ADRESY.Length - 1) = Adres
        End Sub
    End Structure
    Public Structure _Dokument
        Dim Naglowek As _Naglowek
        Dim Pozycje() As _Pozycja
        Sub DodajPozycje(ByVal Pozycja As _Pozycja)
            If IsNothing(Pozycje) Then
                ReDim Preserve Pozycje(0)
            Else
                ReDim Preserve Pozycje(Pozycje.Length)
            End If
            Pozycje(Pozycje.Length - 1) = Pozycja
        End Sub
    End Structure
    Public Structure _ADRES
        Dim STATUS As String
        Dim NAZWA1 As String
        Dim NAZWA2 As String
        Dim NAZWA3 As String
        Dim KRAJ As String
        Dim WOJEWODZTWO As String
        Dim ULICA As String
        Dim NR_DOMU As String
        Dim NR_LOKALU As String
        Dim MIASTO As String
        Dim KOD_POCZTOWY As String
        Dim NIP_KRAJ As String
        Dim NIP As String
        Dim REGON As String
        Dim PESEL As String
        Dim TELEFON1 As String
        Dim TELEFON2 As String
        Dim DODATKOWE As String
    End Structure
    Public Structure _GTU
        Dim kod As Enum_Kod
        Dim wartosc As String
        ''' <summary>
        ''' The numbers are only backing values. Dodaj_Vat_Sprzedaz sends the member name through
        ''' ToString, such as GTU_05 or MPP, so renaming a member changes the code written to the
        ''' register.
        ''' </summary>
        Enum Enum_Kod
            _Empty = 0
            TYP_DOKUMENTU = 1

            GTU_01 = 2
            GTU_02 = 3
            GTU_03 = 4
            GTU_04 = 5
            GTU_05 = 6
            GTU_06 = 7
            GTU_07 = 8
            GTU_08 = 9
            GTU_09 = 10
            GTU_10 = 11
            GTU_11 = 12
            GTU_12 = 13
            GTU_13 = 14

            SW = 15
            EE = 16
            TP = 17
            TT_WNT = 18
            TT_D = 19
            MR_T = 20
            MR_UZ = 21
            I_42 = 22
            I_63 = 23
            B_SPV = 24
            B_SPV_DOSTAWA = 25
            B_MPV_PROWIZJA = 26
            MPP = 27
        End Enum
    End Structure
    Public Structure _Naglowek
        Dim KntID As Integer
        Dim Nip As String
        Dim Akronim As String
        Dim Nazwa As String
        Dim Adres As String
        Dim KodPocztowy As String
        Dim Miasto As String
        Dim DataSprzedazy As Date
        Dim DataWystawienia As Date
        Dim Termin As Date
        Dim NumerObcy As String
        Dim Waluta As String
        Dim FormaPlat As String
    End Structure
    ''' <summary>
    ''' One payment row, stored on a record through DodajPlatnosciVAT.
    ''' </summary>
    Public Structure _PlatnoscVAT
        Dim ID_ZRODLA_PLAT As String
        Dim TERMIN_PLAT As Date
        Dim FORMA_PLATNOSCI_PLAT As String
        Dim FORMA_PLATNOSCI_ID_PLAT As String
        Dim KWOTA_PLAT As Double
        Dim WALUTA_PLAT As String
        Dim KURS_WALUTY_PLAT As String
        Dim NOTOWANIE_WALUTY_ILE_PLAT As Double
        Dim NOTOWANIE_WALUTY_ZA_ILE_PLAT As Double
        Dim KWOTA_PLN_PLAT As Double
        Dim KIERUNEK As String
        Dim PODLEGA_ROZLICZENIU As String
        Dim KONTO As String
        Dim NIE_NALICZAJ_ODSETEK As String
        Dim PRZELEW_SEPA As String
        Dim DATA_KURSU_PLAT As Date
        Dim WALUTA_DOK As String
        Dim PLATNOSC_TYP_PODMIOTU As String
        Dim PLATNOSC_PODMIOT As String
        Dim PLATNOSC_PODMIOT_ID As String
        Dim PLATNOSC_PODMIOT_NIP As String
        Dim PLAT_KATEGORIA As String
        Dim PLAT_KATEGORIA_ID As String
        Dim PLAT_ELIXIR_O1 As String
        Dim PLAT_ELIXIR_O2 As String
        Dim PLAT_ELIXIR_O3 As String
        Dim PLAT_ELIXIR_O4 As String
    End Structure
    Public Structure _Pozycja
        Dim KodTowaru As String
        Dim Nazwa As String
        Dim Ilosc As Double
        Dim Cena As Double
        Dim StawkaVAT As Double
        Dim Opis As String
        Dim EAN As String
    End Structure
    ''' <summary>
    ''' NETTO, VAT and STAWKA_VAT feed the register elements, and CZY_VAT_ODWROCONY = "T" selects
    ''' reverse charge. The _SYS amounts are only summed by the OddajSume functions.
    ''' </summary>
    Public Structure _PozycjaVAT
        Dim KATEGORIA_POS As String
        Dim KATEGORIA_ID_POS As String
        Dim STAWKA_VAT As Double
        Dim STATUS_VAT As String
        Dim NETTO As Double
        Dim VAT As Double
        Dim NETTO_SYS As Double
        Dim VAT_SYS As Double
        Dim NETTO_SYS2 As Double
        Dim VAT_SYS2 As Double
        Dim RODZAJ_SPRZEDAZY As String
        Dim UWZ_W_PROPORCJI As String
        Dim CZY_VAT_ODWROCONY As String
    End Structure
#End Region

#Region "Forma Płatności - Podmiana"

    ''' <summary>
    ''' Forma_Platnosci appears only in the status message. Forma_Platnosci_Ustalona is the
    ''' payment-form name looked up for sales receipts, in place of the form read with the record.
    ''' </summary>
    Public Forma_Platnosci As String = ""
    Public Forma_Platnosci_Ustalona As String = ""

#End Region

#Region "Dodawanie zapisów księgowych Sprzedaży i Zakupu Magazyn"


    ''' <summary>
    ''' Writes each record in JK_RejestryVAT to the accounting system as a VAT register entry.
    ''' licznik is a starting count passed by value and raised once per record; it numbers the
    ''' progress messages and drives the demo limit, and its changes do not reach the caller.
    ''' </summary>
    Sub Dodaj_Vat_Sprzedaz(licznik As Integer)
        If JK_RejestryVAT.RejestryVAT.Length > 0 Then

            Dim licz As Integer = JK_RejestryVAT.RejestryVAT.Length
            Form_Status_Dodaj_Opis(IIf(_Czy_Wersja_Demo, "#C", "") & "Liczba dokumentów do przeniesienia: " & licz & IIf(_Czy_Wersja_Demo, " - wersja DEMO przenosi max 10 dokumentów.", ""))
            For Each __rejestrVAT In JK_RejestryVAT.RejestryVAT
                licznik = licznik + 1
                ' In demo mode the loop stops as soon as the counter passes 2. Starting from 0,
                ' records 1 and 2 are processed and the third exits; a caller passing 5 stops
                ' before the first record.
                If _Czy_Wersja_Demo And licznik > 2 Then
                    licznik = 0
                    Exit For
                End If
                Try

                    ' The status label and log are updated on every record, and DoEvents lets the
                    ' form repaint during the long loop.
                    Form1.TSL_Status.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
                    Form1.TSL_Status.Font = New System.Drawing.Font(Form1.TSL_Status.Font.SystemFontName, 8, System.Drawing.FontStyle.Regular)
                    Form_Status_Dodaj_Opis("(" & licznik & " z " & licz & " ) Generuję zapisy VAT dla kontrahenta: " & __rejestrVAT.PODMIOT & " data: " & __rejestrVAT.DATA_WYSTAWIENIA)
                    Form1.TSL_Status.Text = "(" & licznik & " z " & licz & " ) Generuję zapisy VAT dla kontrahenta: " & __rejestrVAT.PODMIOT
                    My.Application.DoEvents()
                    ' A fresh session is created for each record, so each Save below belongs to a
                    ' single record's register entry.
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession()

                    Dim _Rejestr As CDNRVAT.VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew

                    Dim _KontrahentCDN As CDNHeal.Kontrahent

                    Try
                        ' The contractor is looked up by NIP when one is present, otherwise by the
                        ' code in PODMIOT. Spaces and dashes are stripped from the NIP first, so
                        ' "123-456 78-90" becomes "1234567890". Single quotes are doubled so a
                        ' quote in the value stays inside the quoted filter text.
                        If (__rejestrVAT.NIP & "").Trim <> "" Then
                            _KontrahentCDN = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & __rejestrVAT.NIP.ToString.Replace(" ", "").Replace("-", "").Trim.Replace("'", "''") & "'")
                        Else
                            _KontrahentCDN = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & (__rejestrVAT.PODMIOT & "").Replace("'", "''") & "'")
                        End If
                    Catch ex As Exception
                        oo()
                    End Try

                    ' Podmiot and NipE come from the contractor found in the system, not from the
                    ' record's own NIP text.
                    _Rejestr.Podmiot = _KontrahentCDN

                    _Rejestr.NipE = _KontrahentCDN.NipE
                    _Rejestr.Dokument = __rejestrVAT.NUMER
                    _Rejestr.JPK_FA = 1 'To będzie dla faktur automatycznie
                    ' Czy_Sprzedaz sets both the type (2 for sale, 1 for purchase) and the
                    ' register name.
                    _Rejestr.Typ = IIf(__rejestrVAT.Czy_Sprzedaz, 2, 1)
                    _Rejestr.Rejestr = IIf(__rejestrVAT.Czy_Sprzedaz, "SPRZEDAŻ", "ZAKUP")
                    Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & _Rejestr.Rejestr)

                    ' The record and operation dates both come from DATA_SPRZEDAZY. The issue date
                    ' is DATA_WYSTAWIENIA for sales and DATA_WPLYWU for purchases, and all dates
                    ' are written as year-month-day text.
                    _Rejestr.DataZap = Format(__rejestrVAT.DATA_SPRZEDAZY, "yyyy-MM-dd")
                    _Rejestr.DataOpe = Format(__rejestrVAT.DATA_SPRZEDAZY, "yyyy-MM-dd")

                    _Rejestr.DataWys = Format(IIf(__rejestrVAT.Czy_Sprzedaz, __rejestrVAT.DATA_WYSTAWIENIA, __rejestrVAT.DATA_WPLYWU), "yyyy-MM-dd")
                    _Rejestr.Termin = Format(__rejestrVAT.TERMIN, "yyyy-MM-dd")

                    ' Any non-blank KOREKTA marks the entry as a correction, and the same text
                    ' becomes the reference to the corrected document.
                    _Rejestr.Korekta = IIf((__rejestrVAT.KOREKTA & "").Trim <> "", 1, 0)
                    _Rejestr.KorektaDo = __rejestrVAT.KOREKTA
                    oo()
                    ' Each GTU attribute becomes one JPK_V7 code. TYP_DOKUMENTU contributes its
                    ' stored value, and every other attribute contributes its enum member name.
                    If Not IsNothing(__rejestrVAT.Atrybuty_GTU) Then
                        For Each gtu As _GTU In __rejestrVAT.Atrybuty_GTU
                            If gtu.kod = _GTU.Enum_Kod.TYP_DOKUMENTU Then
                                _Rejestr.DodajKodJPKV7Bezwarunkowo(gtu.wartosc.ToString)
                            Else
                                _Rejestr.DodajKodJPKV7Bezwarunkowo(gtu.kod.ToString)
                            End If
                        Next
                    Else
                        oo()
                    End If

                    ' Sales receipts take the replacement payment form and copy each position at
                    ' its own rate with Odliczenia 1 and RodzajZakupu 4. CZY_VAT_ODWROCONY is not
                    ' read on this path.
                    If __rejestrVAT.Czy_Sprzedaz And __rejestrVAT.Czy_Sprzedaz_Paragony Then
                        _Rejestr.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & (Forma_Platnosci_Ustalona & "").Replace("'", "''") & "'")

                        Form_Status_Dodaj_Opis("#ZForma płatności odczytana z pliku: " & __rejestrVAT.FORMA_PLATNOSCI & "  forma do podmiany: " & Forma_Platnosci & " podmieniamy na: " & Forma_Platnosci_Ustalona)

                        For Each _pozycjaVAT In __rejestrVAT.PozycjeVAT
                            Dim _el As CDNRVAT.VATElement = _Rejestr.Elementy.AddNew()

                            _el.Stawka = _pozycjaVAT.STAWKA_VAT
                            _el.Odliczenia = 1
                            _el.RodzajZakupu = 4
                            _el.Netto = _pozycjaVAT.NETTO
                            _el.VAT = _pozycjaVAT.VAT
                        Next
                    Else
                        ' All other documents use the payment form named in the record.
                        _Rejestr.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & (__rejestrVAT.FORMA_PLATNOSCI & "").Replace("'", "''") & "'")


                        For Each _pozycjaVAT In __rejestrVAT.PozycjeVAT
                            ' A position flagged "T", ignoring case and surrounding spaces,
                            ' becomes a net-only element with rate 0, VAT 0 and Odliczenia 0.
                            ' Rodzaj is set on the whole entry and stays set for the later
                            ' positions, so one flagged position marks the entire entry.
                            If (_pozycjaVAT.CZY_VAT_ODWROCONY & "").Trim.ToUpper = "T" Then
                                ' jesli jest to vat odwrócony
                                _Rejestr.Rodzaj = 5    ' odwrotne obciazenie
                                Dim _el As CDNRVAT.VATElement = _Rejestr.Elementy.AddNew()
                                _el.Stawka = 0
                                _el.Odliczenia = 0
                                _el.RodzajZakupu = 4
                                _el.Netto = _pozycjaVAT.NETTO
                                _el.VAT = 0
                            Else
                                Dim _el As CDNRVAT.VATElement = _Rejestr.Elementy.AddNew()

                                _el.Stawka = _pozycjaVAT.STAWKA_VAT
                                _el.Odliczenia = 1
                                _el.RodzajZakupu = 4
                                _el.Netto = _pozycjaVAT.NETTO
                                _el.VAT = _pozycjaVAT.VAT
                            End If
                        Next

                    End If
                    ' The duplicate check returns the conflicting documents as text. Only an empty
                    ' string leads to Save; otherwise the list is logged and this record's session
                    ' is left unsaved.
                    Dim _duplikaty As String = _Rejestr.SprawdzDuplikatVATEx(0)

                    If _duplikaty = "" Then
                        JK_OPT_Sesja.Save()
                        JK_Redukuj_Pamiec()
                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & _duplikaty)
                    End If

                Catch ex As Exception
                    ' Any exception for this record is logged, together with the inner exception's
                    ' message when there is one, and the loop continues with the next record.
                    If Not IsNothing(ex.InnerException) Then
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message)
                    Else
                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message)
                    End If
                End Try
            Next

            If _Czy_Wersja_Demo Then Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.")
            My.Application.DoEvents()
        End If

        ' Runs even when the list is empty, leaving the status label visible and blank.
        Form1.TSL_Status.Visible = True
        Form1.TSL_Status.Text = ""
    End Sub
#End Region
End Module
