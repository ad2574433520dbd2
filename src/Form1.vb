' Loads pipe-delimited text exports into DataTables through the ACE OLEDB text driver, then books
' each invoice row as a sales VAT record through CDN session objects. The load buttons fill
' _DataTable_FA, _DataTable_V7 or _DataTable_VAT and enable Button_Zapisz. Zapisz_PLIK then logs
' in and runs Dodaj_Vat_new, Dodaj_Vat, or Dodaj_Vat on a remapped copy of the VAT table. For each
' invoice the booking methods find the customer by NIP, create one through Dodaj_KNT or fall back
' to the !NIEOKREŚLONY! customer, and add one element per non-zero rate bracket. They then copy
' JPK codes from the V7 row with the same document number and save the record unless a duplicate
' is reported.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports Microsoft.Win32
Imports System.Runtime.Serialization.Formatters.Binary
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_Tablica_zmiany
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_JK_Tabele

Imports JK_Bibliotekax_4

Imports CDNBase
Imports CDNHeal
Imports CDNRVAT


''' <summary>
''' The three DataTables and MalyPlik_FA are what carries data from the load buttons to Zapisz_PLIK;
''' loading a file replaces its table entirely, and booking reads the tables by column index only.
''' </summary>
Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta
    Public GenerujDokumenty_BLAD As Boolean = False
    ''' <summary>
    ''' One progress window is reused by every loader: shown centred on the form before reading, and
    ''' hidden again on success, on error and once more at the end of each loader.
    ''' </summary>
    Public JK_Progres As JK_Bibliotekax_4.JK_Progress = New JK_Bibliotekax_4.JK_Progress

    ''' <summary>
    ''' Replaced with an empty table at the start of Wczytaj_PLIK_VAT_BP; nothing shown here reads
    ''' it.
    ''' </summary>
    Public _DataTable As DataTable = New DataTable

    ''' <summary>
    ''' Holds the Kontrahenci collection that Dodaj_KNT adds new customers to; as Object, its
    ''' members are resolved late, at run time.
    ''' </summary>
    Private Podmioty As Object
    Public _load As Boolean = True
    ''' <summary>
    ''' Shared by Dodaj_KNT and Uzyj_KNT_Nieokreslony, and each call replaces it with a fresh
    ''' session, so a customer object from an earlier call stays tied to the session that was
    ''' current then.
    ''' </summary>
    Dim sesja_KNT As CDNBase.AdoSession
    ''' <summary>
    ''' Stays empty until Form1_Load reads the setting. It is compared with row NIPs after spaces
    ''' and dashes are removed, while the setting itself is only trimmed, so it matches only when
    ''' stored without spaces or dashes.
    ''' </summary>
    Dim _Nip_Nieokreslony As String = ""
    ''' <summary>
    ''' Filled by Wczytaj_PLIK_VAT_BP with one ArrayList per parsed line, each holding 14 strings in
    ''' the order that method adds them.
    ''' </summary>
    Private tbl_Faktury_VAT_old As New ArrayList()
    ''' <summary>
    ''' Invoice rows read by Dodaj_Vat_new or Dodaj_Vat. Its columns come from the text driver, so
    ''' positions, not names, decide which field is which.
    ''' </summary>
    Public _DataTable_FA As DataTable = New DataTable
    ''' <summary>
    ''' Rows are matched to an invoice by column 10 (document number); columns 12 or 13 and 14 to 40
    ''' supply the JPK codes added to the matched record.
    ''' </summary>
    Public _DataTable_V7 As DataTable = New DataTable
    ''' <summary>
    ''' Read only when RadioButton3 is checked; Zapisz_PLIK then copies its rows into
    ''' _DataTable_FA's layout before booking.
    ''' </summary>
    Public _DataTable_VAT As DataTable = New DataTable

    ''' <summary>
    ''' Full paths chosen in the dialogs. The loaders copy the file from here to a temporary file in
    ''' the application folder and read the copy.
    ''' </summary>
    Public FileName_FA As String = ""
    Public FileName_V7 As String = ""
    Public FileName_VAT As String = ""

    ''' <summary>
    ''' True selects the Dodaj_Vat_new layout: date in 7, document in 8, name in 9, street in 10,
    ''' NIP in 16, 23% net/VAT in 18/19, 8% in 21/22 and exempt net in 31.
    ''' </summary>
    Public MalyPlik_FA As Boolean = True

    ''' <summary>
    ''' Counts lines parsed by Wczytaj_PLIK_VAT_BP; reset at each load and shown on Button_Zapisz.
    ''' </summary>
    Dim liczba_faktur As Integer = 0

    Public Sub New()
        InitializeComponent()
        ' Each AddNew registers a user setting with its default. The label text is also the key
        ' later passed to JK_Rejestry.Rejestr_Odczytaj, so changing a label here means changing
        ' every read of it too.
        MyApp_Par_Dodatkowe.AddNew(False, "Podaj NIP dla którego należy użyć kontrahenta !NIEOKREŚLONY!", "9999999991")

        ' The booking methods upper-case and trim this value and compare it with "TAK", so any
        ' other text, not only "Nie", makes the fixed form of payment below apply.
        MyApp_Par_Dodatkowe.AddNew(False, "Pobieraj formę płatności z karty kontrahenta <Tak/Nie>", "Tak", "", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow._LISTA_WYBORU, {"Tak", "Nie"})
        ' Used only when the previous setting is not Tak; the text is looked up as FPl_Nazwa in
        ' CDN.FormyPlatnosci for every record.
        MyApp_Par_Dodatkowe.AddNew(False, "Ustaw formę płatności", "przelew")
        ' The loaders add CharacterSet=65001 to Schema.ini only when this reads UTF-8 (any case).
        ' With any other value the line is omitted and the driver's default character set applies.
        MyApp_Par_Dodatkowe.AddNew(False, "Kodowanie znaków <Windows-1250/UTF-8>", "UTF-8", "", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow._LISTA_WYBORU, {"Windows-1250", "UTF-8"})

        JK_Dodaj_Handler_MouseEnter_Leave(Me)

        _Wspolpraca_Z_Optima = True
        _Sprawdzac_Wersje = False

        ' Me.Tag is tested right after Ustal_Connection; when it is False, End stops the whole
        ' process before the form is shown.
        Ustal_Connection(Me, True, "KB;KP", True)
        If Me.Tag = False Then End
    End Sub
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        _Czy_Wersja_Demo = _Czy_Wersja_Demo

        JK_Rejestry.Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, True), True), False)

        'Wybierz baze danych
        'Znajdź firmy w katalogu: MS SQL Server Management Studio - baza danych:\pod bazami OPTIMY
        'SELECT KGH_Id, KGH_Nr_Konfig, KGH_Nazwa  FROM dbo.Konfigheals ORDER BY KGH_Nr_Konfig
        JK_OPT_Wielofirmowosc(Me)

        ' Lets the form paint before the settings read that follows.
        My.Application.DoEvents()

        ' Read once per load, so a later change to this setting is not seen by the booking methods
        ' until the form is loaded again.
        _Nip_Nieokreslony = JK_Rejestry.Rejestr_Odczytaj("Podaj NIP dla którego należy użyć kontrahenta !NIEOKREŚLONY!").ToString.Trim

        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub
    ''' <summary>
    ''' Takes a row in Dodaj_Vat_new's layout (NIP in 16, name in 9, street in 10). It returns
    ''' either a new customer, saved and read back by its code, or the !NIEOKREŚLONY! customer from
    ''' Uzyj_KNT_Nieokreslony. The callers reach it when the NIP lookup fails or when the NIP equals
    ''' the configured undefined NIP.
    ''' </summary>
    Function Dodaj_KNT(pom_tab_TraNag_row As Object) As CDNHeal.Kontrahent
        Dim rKontrahent_KNT As CDNHeal.Kontrahent = Nothing

        ' Both tests are evaluated (Or, not OrElse). The NIP is normalised first, e.g. "999-999-99
        ' 91" becomes "9999999991", which equals the default setting and selects the placeholder
        ' customer.
        If RadioButton_Nieokreslony.Checked = True Or _Nip_Nieokreslony = (pom_tab_TraNag_row(16) & "").ToString.Replace(" ", "").Replace("-", "").Trim Then
            'Nie zakładaj kontrahenta, użyj KONTRAHENTA NIEOKREŚLONEGO
            Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!")
            rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)
            Return rKontrahent_KNT
        End If

        Dim NIP_KNT As String = (pom_tab_TraNag_row(16) & "").ToString.Replace(" ", "").Replace("-", "").Trim

        'Sprawdz czy kontrahent istnieje
        sesja_KNT = JK_OPT_Login.CreateSession
        ' Any exception from here to the read-back falls through to the placeholder customer. A
        ' failure after Save at 117 therefore still leaves the new customer stored.
        Try
            Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")
            rKontrahent_KNT = Podmioty.addNew

            ' A result of 0 from SprawdzNIP is treated as an invalid NIP. The NIP is then dropped,
            ' so the customer gets a tick-count code and Finalny = 1 instead of a NIP-based code.
            If rKontrahent_KNT.NumerNIP.SprawdzNIP("", NIP_KNT) = 0 Then
                'Błędny NIP
                Form_Status_Dodaj_Opis("#PBłędny NIP: " & NIP_KNT & " !|Akronimem kontrahenta będzie: " & Now.Ticks)
                NIP_KNT = ""
            End If

            If NIP_KNT <> "" Then
                ' The code equals the normalised NIP, which is what lets the read-back at 120 find
                ' this customer by Knt_Kod.
                rKontrahent_KNT.Akronim = NIP_KNT
                rKontrahent_KNT.NipE = NIP_KNT
                rKontrahent_KNT.Finalny = 0
            Else
                rKontrahent_KNT.Akronim = Now.Ticks
                rKontrahent_KNT.Finalny = 1
            End If
            ' The name is cut into three 50-character parts. A 120-character name gives Nazwa1 =
            ' characters 1-50, Nazwa2 = 51-100 and Nazwa3 = 101-120; Mid returns "" past the end,
            ' and anything beyond 150 characters is dropped.
            rKontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row(9) & "").ToString, 1, 50)
            rKontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row(9) & "").ToString, 51, 50)
            rKontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row(9) & "").ToString, 101, 50)
            ' Only the street is set from the row; other address fields keep the values AddNew
            ' gave them.
            rKontrahent_KNT.Adres.Ulica = (pom_tab_TraNag_row(10) & "").ToString

            ' Commits the new customer in sesja_KNT before it is read back.
            sesja_KNT.Save()
            Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & (pom_tab_TraNag_row(9) & "").ToString & " , NIP: " & NIP_KNT)

            ' Quotes in the code are doubled for the filter, e.g. O'X becomes 'O''X'. The object
            ' returned is the stored record, not the one built above.
            rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & rKontrahent_KNT.Akronim.Replace("'", "''") & "'")
            Return rKontrahent_KNT

        Catch ex As Exception
            Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & (pom_tab_TraNag_row(9) & "").ToString & " , NIP: " & NIP_KNT & "|Użyję kontrahenta: !NIEOKREŚLONY!")
            rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)
            Return rKontrahent_KNT
        End Try

    End Function
    ''' <summary>
    ''' Loads the customer whose code is !NIEOKREŚLONY! from a fresh session; the incoming
    ''' rKontrahent_KNT value is discarded. The NIP, name and street are then written onto that
    ''' object, and the method itself saves nothing.
    ''' </summary>
    Private Function Uzyj_KNT_Nieokreslony(rKontrahent_KNT As Kontrahent, pom_tab_TraNag_row As Object) As Kontrahent

        sesja_KNT = JK_OPT_Login.CreateSession

        rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")

        ' The row's NIP goes onto the placeholder unless it is the configured undefined NIP. An
        ' empty NIP cell writes "" (as long as the setting isn't empty). The VAT record later
        ' copies NipE from here, so it carries the buyer's own NIP.
        If _Nip_Nieokreslony <> pom_tab_TraNag_row(16).ToString.Replace(" ", "").Replace("-", "").Trim Then
            rKontrahent_KNT.NipE = (pom_tab_TraNag_row(16).ToString.Replace(" ", "").Replace("-", "").Trim)
        End If
        rKontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row(9) & "").ToString, 1, 50)
        rKontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row(9) & "").ToString, 51, 50)
        rKontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row(9) & "").ToString, 101, 50)

        rKontrahent_KNT.Adres.Ulica = (pom_tab_TraNag_row(10) & "").ToString

        Return rKontrahent_KNT
    End Function
    ''' <summary>
    ''' Books rows in the layout one column left of Dodaj_Vat_new: date in 6, document in 7, name in
    ''' 8, NIP in 15, and net/VAT pairs 17/18, 19/20 and 21/22 for 23%, 8% and 5%. Zapisz_PLIK calls
    ''' it both for MalyPlik_FA False and for the remapped JPK VAT table.
    ''' </summary>
    Sub Dodaj_Vat()
        'dane uzupełniane z pliku
        Dim Licznik_FA As Integer = 0
        Dim Liczba_rekordow As Integer
        ' With an empty table nothing is booked and Wylogowanie is not called; only the status bar
        ' is reset.
        If _DataTable_FA.Rows.Count > 0 Then
            'Generuj dokumenty wynikające z zapisu VAT

            Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & _DataTable_FA.Rows.Count)

            If _Czy_Wersja_Demo Then Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.")

            ' This total includes rows skipped below for an empty column 0, so the "(n z m)"
            ' progress may finish with n below m.
            Liczba_rekordow = _DataTable_FA.Rows.Count

            For Each rRow As DataRow In _DataTable_FA.Rows

                ' Rows with an empty column 0 are skipped without counting toward the progress
                ' number or the demo limit.
                If (rRow(0) & "").ToString.Trim <> "" Then
                    Licznik_FA += 1

                    Form_Status_Dodaj_Opis("(" & Licznik_FA & " z " & Liczba_rekordow & ") Generuję zapisy vat dla kontrahenta: " & rRow(15).ToString.Trim.Replace(" ", "").Replace("-", "") & vbCrLf & rRow(8).ToString.Trim)
                    TSL_Status.Text = "(" & Licznik_FA & " z " & Liczba_rekordow & ") Generuję zapisy vat dla kontrahenta: " & rRow(15).ToString.Trim.Replace(" ", "").Replace("-", "")

                    My.Application.DoEvents()

                    Try
                        ' A new session is created for every record. A record that fails before
                        ' Save stays in a session that is replaced on the next pass and never
                        ' saved.
                        JK_OPT_Sesja = JK_OPT_Login.CreateSession
                        Dim rZapisVatBP As CDNRVAT.VATClass = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew()

                        'przypisanie kontrahenta
                        Dim rKontrahent_KNT As Kontrahent
                        ' Dodaj_KNT and Uzyj_KNT_Nieokreslony read the customer from Dodaj_Vat_new's columns,
                        ' one to the right of this layout's, so they get the row moved by one column.
                        Dim rRow_KNT As Object = {Nothing}.Concat(rRow.ItemArray).ToArray
                        ' Three cases: a non-empty NIP other than the undefined one is looked up;
                        ' the undefined NIP goes to Dodaj_KNT, which takes its placeholder branch;
                        ' an empty NIP goes straight to the placeholder.
                        If rRow(15).ToString.Replace(" ", "").Replace("-", "").Trim <> "" Then
                            If _Nip_Nieokreslony <> rRow(15).ToString.Replace(" ", "").Replace("-", "").Trim Then
                                Try
                                    ' An exception from this lookup is treated as "not found" and
                                    ' the row goes to Dodaj_KNT to be created. Quotes in the NIP
                                    ' are doubled for the filter.
                                    rKontrahent_KNT = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & rRow(15).ToString.Replace(" ", "").Replace("-", "").Trim.Replace("'", "''") & "'")
                                Catch ex As Exception
                                    rKontrahent_KNT = Dodaj_KNT(rRow_KNT)
                                End Try
                            Else
                                'Uzyj KONTRAHENTA NIEOKREŚLONEGO
                                rKontrahent_KNT = Dodaj_KNT(rRow_KNT)
                            End If
                        Else
                            'Uzyj KONTRAHENTA NIEOKREŚLONEGO                
                            rKontrahent_KNT = Uzyj_KNT_Nieokreslony(Nothing, rRow_KNT)
                        End If
                        rZapisVatBP.Podmiot = rKontrahent_KNT
                        ' NipE comes from the customer object, so for the placeholder it is the
                        ' NIP Uzyj_KNT_Nieokreslony copied from the row.
                        rZapisVatBP.NipE = rKontrahent_KNT.NipE
                        rZapisVatBP.JPK_FA = 1
                        ' This trimmed document number is also the key matched against column 10
                        ' of the V7 rows below.
                        rZapisVatBP.Dokument = rRow(7).ToString.Trim
                        rZapisVatBP.Typ = 2 'Typ2 - sprzedaż
                        rZapisVatBP.Rejestr = "Sprzedaż"
                        Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & rZapisVatBP.Rejestr)
                        ' The record date, operation date and issue date all take the same date
                        ' cell.
                        rZapisVatBP.DataZap = rRow(6).ToString.Trim
                        rZapisVatBP.DataOpe = rRow(6).ToString.Trim
                        rZapisVatBP.DataWys = rRow(6).ToString.Trim

                        ' With the default Tak, FormaPlatnosci is left as set when the customer
                        ' was assigned.
                        If JK_Rejestry.Rejestr_Odczytaj("Pobieraj formę płatności z karty kontrahenta <Tak/Nie>").ToString.Trim.ToUpper <> "TAK" Then
                            rZapisVatBP.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & JK_Rejestry.Rejestr_Odczytaj("Ustaw formę płatności").ToString.Trim & "'")
                        End If

                        'Przypisanie wartości zap. VAT 23%
                        Try
                            ' CDbl parses with the current culture, so dots are turned into commas
                            ' first. This assumes a culture whose decimal separator is a comma. An
                            ' empty net cell throws here. The catch below then leaves this rate
                            ' bracket out, while the other brackets and the save still go ahead. A
                            ' net cell that is not empty but can't be booked with its VAT is thrown
                            ' on, so the record is reported and not saved.
                            If CDbl(rRow(17).ToString.Replace(".", ",")) <> 0 Then
                                Dim myVatElement As CDNRVAT.VATElement = rZapisVatBP.Elementy.AddNew()
                                ' Rate = VAT x 100 / net, rounded to a whole number with halves
                                ' away from zero. Net 100,00 and VAT 23,00 give 23; net 100 and
                                ' VAT 7,99 give 7,99, stored as 8; a quotient of 22,5 would give
                                ' 23.
                                myVatElement.Stawka = Math.Round(CDbl(rRow(18).ToString.Replace(".", ",")) * 100 / CDbl(rRow(17).ToString.Replace(".", ",")), 0, MidpointRounding.AwayFromZero)
                                myVatElement.Flaga = 2
                                myVatElement.Odliczenia = 1
                                myVatElement.Netto = rRow(17).ToString.Replace(".", ",")
                                myVatElement.VAT = rRow(18).ToString.Replace(".", ",")
                            End If
                        Catch ex As Exception
                            If (rRow(17) & "").ToString.Trim <> "" Then Throw
                            oo()
                            'Nie przypisuj elementu jeżeli = 0
                        End Try

                        ' The 8% pair follows the same rules as the 23% pair: zero skips the
                        ' element, an empty net cell is skipped through the catch, and any other
                        ' failure is rethrown.
                        Try
                            'Przypisanie wartości zap. VAT 8%
                            If CDbl(rRow(19).ToString.Replace(".", ",")) <> 0 Then
                                Dim myVatElement As CDNRVAT.VATElement = rZapisVatBP.Elementy.AddNew()
                                ' Example: net 50,00 and VAT 4,00 give 4 x 100 / 50 = 8.
                                myVatElement.Stawka = Math.Round(CDbl(rRow(20).ToString.Replace(".", ",")) * 100 / CDbl(rRow(19).ToString.Replace(".", ",")), 0, MidpointRounding.AwayFromZero)
                                myVatElement.Flaga = 2
                                myVatElement.Odliczenia = 1
                                myVatElement.Netto = rRow(19).ToString.Replace(".", ",")
                                myVatElement.VAT = rRow(20).ToString.Replace(".", ",")
                            End If
                        Catch ex As Exception
                            If (rRow(19) & "").ToString.Trim <> "" Then Throw
                            oo()

                            'Nie przypisuj elementu jeżeli = 0
                        End Try
                        ' Same handling for the 5% pair in columns 21 and 22.
                        Try
                            'Przypisanie wartości zap. VAT 5%
                            If CDbl(rRow(21).ToString.Replace(".", ",")) <> 0 Then
                                Dim myVatElement As CDNRVAT.VATElement = rZapisVatBP.Elementy.AddNew()
                                ' Example: net 200,00 and VAT 10,00 give 10 x 100 / 200 = 5.
                                myVatElement.Stawka = Math.Round(CDbl(rRow(22).ToString.Replace(".", ",")) * 100 / CDbl(rRow(21).ToString.Replace(".", ",")), 0, MidpointRounding.AwayFromZero)
                                myVatElement.Flaga = 2
                                myVatElement.Odliczenia = 1
                                myVatElement.Netto = rRow(21).ToString.Replace(".", ",")
                                myVatElement.VAT = rRow(22).ToString.Replace(".", ",")
                            End If
                        Catch ex As Exception
                            If (rRow(21) & "").ToString.Trim <> "" Then Throw
                            oo()

                            'Nie przypisuj elementu jeżeli = 0
                        End Try

                        'Sprawdz czy V7 zawiera GTU dla tego kontrahenta. Jeżeli tak to dodaj GTU dla dokumentu.
                        Dim copy_Row_V7 As DataRow
                        ' Only the first V7 row with this document number is used. Exit For leaves
                        ' copy_Row_V7 on that row for the code loop; when nothing matches, the
                        ' loop variable is not read.
                        Dim DokZawieraGTU As Boolean = False
                        For Each copy_Row_V7 In _DataTable_V7.Rows
                            If (copy_Row_V7(10) & "").ToString.Trim = rZapisVatBP.Dokument.Trim Then
                                DokZawieraGTU = True
                                Exit For
                            End If
                        Next

                        If DokZawieraGTU Then
                            '                      Sprzedaż:
                            '                      GTU_01 - GTU_13
                            '                      SW, EE, TP, TT_WNT, TT_D
                            '                      Zakup:
                            '                      MR_T, MR_UZ
                            '                      Sprzedaz:
                            '                      I_42, I_63, B_SPV, B_SPV_DOSTAWA, B_MPV_PROWIZJA
                            '                      Zakup:
                            '                      MPI_DOSTAWA, MPI_PROWIZJA
                            '                      UWAGA !
                            '                      W dokumencie może być przypisanych max 3 GTU.

                            '                      IPrGTU
                            ''Property DokumentGTU(ByVal GTU As GTU) As Boolean
                            ''Sub DodajGTU(ByVal Nazwa As String)
                            ''Property GTU(ByVal lp As System.Int32) As String

                            Dim my_gtu As String
                            ' Each non-empty cell in columns 14 to 40 of the matched V7 row adds
                            ' one code, whatever text the cell holds. Cells in 14 and 29, for
                            ' example, add GTU_01 and TP; DBNull cells become "" and are skipped.
                            For pole As Integer = 14 To 40
                                If (copy_Row_V7(pole) & "").ToString <> "" Then
                                    my_gtu = ""
                                    Select Case pole
                                        Case 14
                                            my_gtu = "GTU_01"
                                        Case 15
                                            my_gtu = "GTU_02"
                                        Case 16
                                            my_gtu = "GTU_03"
                                        Case 17
                                            my_gtu = "GTU_04"
                                        Case 18
                                            my_gtu = "GTU_05"
                                        Case 19
                                            my_gtu = "GTU_06"
                                        Case 20
                                            my_gtu = "GTU_07"
                                        Case 21
                                            my_gtu = "GTU_08"
                                        Case 22
                                            my_gtu = "GTU_09"
                                        Case 23
                                            my_gtu = "GTU_10"
                                        Case 24
                                            my_gtu = "GTU_11"
                                        Case 25
                                            my_gtu = "GTU_12"
                                        Case 26
                                            my_gtu = "GTU_13"
                                        Case 27
                                            my_gtu = "SW"
                                        Case 28
                                            my_gtu = "EE"
                                        Case 29
                                            my_gtu = "TP"
                                        Case 30
                                            my_gtu = "TT_WNT" 'Tu TT_WNT
                                        Case 31
                                            my_gtu = "TT_D"
                                        Case 33
                                            my_gtu = "MR_T"
                                        Case 34
                                            my_gtu = "MR_UZ"
                                        Case 35
                                            my_gtu = "I_42"
                                        Case 36
                                            my_gtu = "I_63"
                                        Case 37
                                            my_gtu = "B_SPV"
                                        Case 38
                                            my_gtu = "B_SPV_DOSTAWA"
                                        Case 39
                                            my_gtu = "B_MPV_PROWIZJA"
                                        Case 40
                                            my_gtu = "MPP"

                                    End Select
                                    ' Called once per non-empty column, so the number of codes on
                                    ' a record follows the number of filled cells in the V7 row.
                                    rZapisVatBP.DodajKodJPKV7Bezwarunkowo(my_gtu)
                                End If
                            Next
                        End If

                        'Przypisuje TP i B_MPV_PROWIZJA
                        Dim copy_Row_V7_TP As DataRow
                        ' Repeats the document search and again stops at the first match, so
                        ' copy_Row_V7_TP is the same row the code loop used.
                        Dim DokZaw_TP As Boolean = False
                        For Each copy_Row_V7_TP In _DataTable_V7.Rows
                            If (copy_Row_V7_TP(10) & "").ToString.Trim = rZapisVatBP.Dokument.Trim Then
                                DokZaw_TP = True
                                Exit For
                            End If
                        Next
                        If DokZaw_TP Then
                            ' Column 12 holds a code name that is added as written. Dodaj_Vat_new
                            ' reads the same code from column 13.
                            If copy_Row_V7_TP(12) & "" <> "" Then
                                rZapisVatBP.DodajKodJPKV7Bezwarunkowo(copy_Row_V7_TP(12) & "")
                                'B_MPV_PROWIZJA
                            End If
                        End If

                        ' An empty result means no duplicate was found and the record is saved.
                        ' Otherwise the returned text names the conflicting document(s) and the
                        ' record is reported, not saved.
                        Dim my_err As String = rZapisVatBP.SprawdzDuplikatVATEx(0)

                        If my_err = "" Then
                            JK_OPT_Sesja.Save()
                            JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()
                        Else
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & my_err)
                        End If
                    Catch ex As Exception
                        ' The inner exception message is added when there is one; errors from the
                        ' CDN objects often carry their detail there.
                        If Not IsNothing(ex.InnerException) Then
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message)
                        Else
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message)
                        End If
                    End Try
                    ' Checked after every counted row, failed ones included, so a demo run
                    ' attempts at most 10 rows with a non-empty column 0.
                    If Licznik_FA >= 10 And _Czy_Wersja_Demo = True Then
                        Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!")
                        Exit For
                    End If
                End If
            Next
            ' Logs out once, after the last record, and only when the table had rows.
            Wylogowanie()
            My.Application.DoEvents()
        End If
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub


    ''' <summary>
    ''' Books rows in the layout described at MalyPlik_FA and passes rows unchanged to Dodaj_KNT and
    ''' Uzyj_KNT_Nieokreslony. Unlike Dodaj_Vat, its third bracket is the exempt net in column 31;
    ''' column 20 is not read.
    ''' </summary>
    Sub Dodaj_Vat_new()
        'dane uzupełniane z pliku
        Dim Licznik_FA As Integer = 0
        Dim Liczba_rekordow As Integer
        If _DataTable_FA.Rows.Count > 0 Then
            'Generuj dokumenty wynikające z zapisu VAT

            Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & _DataTable_FA.Rows.Count)

            If _Czy_Wersja_Demo Then Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.")

            Liczba_rekordow = _DataTable_FA.Rows.Count

            For Each rRow As DataRow In _DataTable_FA.Rows

                If (rRow(0) & "").ToString.Trim <> "" Then
                    Licznik_FA += 1

                    Form_Status_Dodaj_Opis("(" & Licznik_FA & " z " & Liczba_rekordow & ") Generuję zapisy vat dla kontrahenta: " & rRow(16).ToString.Trim.Replace(" ", "").Replace("-", "") & vbCrLf & rRow(9).ToString.Trim)
                    TSL_Status.Text = "(" & Licznik_FA & " z " & Liczba_rekordow & ") Generuję zapisy vat dla kontrahenta: " & rRow(16).ToString.Trim.Replace(" ", "").Replace("-", "")

                    My.Application.DoEvents()

                    Try
                        JK_OPT_Sesja = JK_OPT_Login.CreateSession
                        Dim rZapisVatBP As CDNRVAT.VATClass = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew()

                        'przypisanie kontrahenta
                        Dim rKontrahent_KNT As Kontrahent
                        ' Same three-way customer choice as in Dodaj_Vat, but with the NIP in
                        ' column 16.
                        If rRow(16).ToString.Replace(" ", "").Replace("-", "").Trim <> "" Then
                            If _Nip_Nieokreslony <> rRow(16).ToString.Replace(" ", "").Replace("-", "").Trim Then
                                Try
                                    ' An exception from this lookup is treated as "not found", so
                                    ' the row goes to Dodaj_KNT.
                                    rKontrahent_KNT = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & rRow(16).ToString.Replace(" ", "").Replace("-", "").Trim.Replace("'", "''") & "'")
                                Catch ex As Exception
                                    rKontrahent_KNT = Dodaj_KNT(rRow)
                                End Try
                            Else
                                'Uzyj KONTRAHENTA NIEOKREŚLONEGO
                                rKontrahent_KNT = Dodaj_KNT(rRow)
                            End If
                        Else
                            'Uzyj KONTRAHENTA NIEOKREŚLONEGO                
                            rKontrahent_KNT = Uzyj_KNT_Nieokreslony(Nothing, rRow)
                        End If
                        rZapisVatBP.Podmiot = rKontrahent_KNT
                        rZapisVatBP.NipE = rKontrahent_KNT.NipE
                        rZapisVatBP.JPK_FA = 1
                        ' The document number here is also the key compared with V7 column 10.
                        rZapisVatBP.Dokument = rRow(8).ToString.Trim
                        rZapisVatBP.Typ = 2 'Typ2 - sprzedaż
                        rZapisVatBP.Rejestr = "Sprzedaż"
                        Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & rZapisVatBP.Rejestr)
                        ' The three dates all come from column 7.
                        rZapisVatBP.DataZap = rRow(7).ToString.Trim
                        rZapisVatBP.DataOpe = rRow(7).ToString.Trim
                        rZapisVatBP.DataWys = rRow(7).ToString.Trim

                        If JK_Rejestry.Rejestr_Odczytaj("Pobieraj formę płatności z karty kontrahenta <Tak/Nie>").ToString.Trim.ToUpper <> "TAK" Then
                            rZapisVatBP.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & JK_Rejestry.Rejestr_Odczytaj("Ustaw formę płatności").ToString.Trim & "'")
                        End If

                        'Przypisanie wartości zap. VAT 23%
                        Try
                            If CDbl(rRow(18).ToString.Replace(".", ",")) <> 0 Then
                                Dim myVatElement As CDNRVAT.VATElement = rZapisVatBP.Elementy.AddNew()
                                ' Example: net 1000 and VAT 230 give 230 x 100 / 1000 = 23.
                                myVatElement.Stawka = Math.Round(CDbl(rRow(19).ToString.Replace(".", ",")) * 100 / CDbl(rRow(18).ToString.Replace(".", ",")), 0, MidpointRounding.AwayFromZero)
                                myVatElement.Flaga = 2
                                myVatElement.Odliczenia = 1
                                myVatElement.Netto = rRow(18).ToString.Replace(".", ",")
                                myVatElement.VAT = rRow(19).ToString.Replace(".", ",")
                            End If
                        Catch ex As Exception
                            If (rRow(18) & "").ToString.Trim <> "" Then Throw
                            oo()
                            'Nie przypisuj elementu jeżeli = 0
                        End Try

                        Try
                            'Przypisanie wartości zap. VAT 8%
                            If CDbl(rRow(21).ToString.Replace(".", ",")) <> 0 Then
                                Dim myVatElement As CDNRVAT.VATElement = rZapisVatBP.Elementy.AddNew()
                                ' Example: net 12,50 and VAT 1,00 give 1 x 100 / 12,5 = 8.
                                myVatElement.Stawka = Math.Round(CDbl(rRow(22).ToString.Replace(".", ",")) * 100 / CDbl(rRow(21).ToString.Replace(".", ",")), 0, MidpointRounding.AwayFromZero)
                                myVatElement.Flaga = 2
                                myVatElement.Odliczenia = 1
                                myVatElement.Netto = rRow(21).ToString.Replace(".", ",")
                                myVatElement.VAT = rRow(22).ToString.Replace(".", ",")
                            End If
                        Catch ex As Exception
                            If (rRow(21) & "").ToString.Trim <> "" Then Throw
                            oo()

                            'Nie przypisuj elementu jeżeli = 0
                        End Try
                        Try
                            'Przypisanie wartości zap. VAT ZW
                            If CDbl(rRow(31).ToString.Replace(".", ",")) <> 0 Then
                                Dim myVatElement As CDNRVAT.VATElement = rZapisVatBP.Elementy.AddNew()
                                ' The exempt element gets rate 0 and VAT 0, with only the net
                                ' amount taken from column 31; an empty cell is skipped through
                                ' the catch as in the other brackets.
                                myVatElement.Stawka = 0
                                myVatElement.Flaga = 2
                                myVatElement.Odliczenia = 1
                                myVatElement.Netto = rRow(31).ToString.Replace(".", ",")
                                myVatElement.VAT = 0
                            End If
                        Catch ex As Exception
                            If (rRow(31) & "").ToString.Trim <> "" Then Throw
                            oo()

                            'Nie przypisuj elementu jeżeli = 0
                        End Try

                        'Sprawdz czy V7 zawiera GTU dla tego kontrahenta. Jeżeli tak to dodaj GTU dla dokumentu.
                        Dim copy_Row_V7 As DataRow
                        ' Only the first V7 row with this document number is used, and Exit For
                        ' leaves copy_Row_V7 on that row for the loop below.
                        Dim DokZawieraGTU As Boolean = False
                        For Each copy_Row_V7 In _DataTable_V7.Rows
                            If (copy_Row_V7(10) & "").ToString.Trim = rZapisVatBP.Dokument.Trim Then
                                DokZawieraGTU = True
                                Exit For
                            End If
                        Next

                        If DokZawieraGTU Then
                            '                      Sprzedaż:
                            '                      GTU_01 - GTU_13
                            '                      SW, EE, TP, TT_WNT, TT_D
                            '                      Zakup:
                            '                      MR_T, MR_UZ
                            '                      Sprzedaz:
                            '                      I_42, I_63, B_SPV, B_SPV_DOSTAWA, B_MPV_PROWIZJA
                            '                      Zakup:
                            '                      MPI_DOSTAWA, MPI_PROWIZJA
                            '                      UWAGA !
                            '                      W dokumencie może być przypisanych max 3 GTU.

                            '                      IPrGTU
                            ''Property DokumentGTU(ByVal GTU As GTU) As Boolean
                            ''Sub DodajGTU(ByVal Nazwa As String)
                            ''Property GTU(ByVal lp As System.Int32) As String

                            Dim my_gtu As String
                            ' Each non-empty cell in columns 14 to 40 adds one code, e.g. column
                            ' 26 adds GTU_13 and column 40 adds MPP.
                            For pole As Integer = 14 To 40
                                If (copy_Row_V7(pole) & "").ToString <> "" Then
                                    my_gtu = ""
                                    Select Case pole
                                        Case 14
                                            my_gtu = "GTU_01"
                                        Case 15
                                            my_gtu = "GTU_02"
                                        Case 16
                                            my_gtu = "GTU_03"
                                        Case 17
                                            my_gtu = "GTU_04"
                                        Case 18
                                            my_gtu = "GTU_05"
                                        Case 19
                                            my_gtu = "GTU_06"
                                        Case 20
                                            my_gtu = "GTU_07"
                                        Case 21
                                            my_gtu = "GTU_08"
                                        Case 22
                                            my_gtu = "GTU_09"
                                        Case 23
                                            my_gtu = "GTU_10"
                                        Case 24
                                            my_gtu = "GTU_11"
                                        Case 25
                                            my_gtu = "GTU_12"
                                        Case 26
                                            my_gtu = "GTU_13"
                                        Case 27
                                            my_gtu = "SW"
                                        Case 28
                                            my_gtu = "EE"
                                        Case 29
                                            my_gtu = "TP"
                                        Case 30
                                            my_gtu = "TT_WNT" 'Tu TT_WNT
                                        Case 31
                                            my_gtu = "TT_D"
                                        Case 33
                                            my_gtu = "MR_T"
                                        Case 34
                                            my_gtu = "MR_UZ"
                                        Case 35
                                            my_gtu = "I_42"
                                        Case 36
                                            my_gtu = "I_63"
                                        Case 37
                                            my_gtu = "B_SPV"
                                        Case 38
                                            my_gtu = "B_SPV_DOSTAWA"
                                        Case 39
                                            my_gtu = "B_MPV_PROWIZJA"
                                        Case 40
                                            my_gtu = "MPP"

                                    End Select
                                    rZapisVatBP.DodajKodJPKV7Bezwarunkowo(my_gtu)
                                End If
                            Next
                        End If

                        'Przypisuje TP i B_MPV_PROWIZJA
                        Dim copy_Row_V7_TP As DataRow
                        ' Repeats the first-match search; copy_Row_V7_TP is read below only when a
                        ' match was found.
                        Dim DokZaw_TP As Boolean = False
                        For Each copy_Row_V7_TP In _DataTable_V7.Rows
                            If (copy_Row_V7_TP(10) & "").ToString.Trim = rZapisVatBP.Dokument.Trim Then
                                DokZaw_TP = True
                                Exit For
                            End If
                        Next
                        If DokZaw_TP Then
                            ' In this layout the extra code is taken from V7 column 13.
                            If copy_Row_V7_TP(13) & "" <> "" Then
                                rZapisVatBP.DodajKodJPKV7Bezwarunkowo(copy_Row_V7_TP(13) & "")
                                'B_MPV_PROWIZJA
                            End If
                        End If

                        ' An empty result means no duplicate, so the record is saved; otherwise
                        ' the conflicting documents are reported and the record is dropped with
                        ' its session.
                        Dim my_err As String = rZapisVatBP.SprawdzDuplikatVATEx(0)

                        If my_err = "" Then
                            JK_OPT_Sesja.Save()
                            JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()
                        Else
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & my_err)
                        End If
                    Catch ex As Exception
                        If Not IsNothing(ex.InnerException) Then
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message)
                        Else
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message)
                        End If
                    End Try
                    ' The demo stops after 10 counted rows, whether they were saved or not.
                    If Licznik_FA >= 10 And _Czy_Wersja_Demo = True Then
                        Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!")
                        Exit For
                    End If
                End If
            Next
            ' Logs out once after the loop, only when the table had rows.
            Wylogowanie()
            My.Application.DoEvents()
        End If
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub

    ''' <summary>
    ''' Reads a pipe-delimited file line by line into tbl_Faktury_VAT_old. Each non-empty line
    ''' becomes 14 strings: fields 11, 12, 10 and 8, three parts cut from field 9, field 7, and
    ''' fields 18 to 23. The first line that fails stops the whole load.
    ''' </summary>
    Private Sub Wczytaj_PLIK_VAT_BP()

        Button_Zapisz.Text = "Rozpocznij import"

        _DataTable = New DataTable
        Button_Zapisz.Enabled = False

        OpenFileDialog1.Filter = "Plik TXT|*.txt"
        ' "*.txt" is a sentinel: when the dialog is cancelled the name stays as set here, and the
        ' test below skips loading.
        OpenFileDialog1.FileName = "*.txt"
        OpenFileDialog1.ShowDialog()
        Refresh()

        tbl_Faktury_VAT_old = New ArrayList
        liczba_faktur = 0
        Dim Err_ As Boolean = False
        If OpenFileDialog1.FileName <> "*.txt" Then
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
            Try
                ' Always decodes as Windows-1250; the encoding setting is not read here.
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Windows-1250")
                Dim StreamReader As New System.IO.StreamReader(OpenFileDialog1.FileName, enc)
                Try
                    Dim licz As Integer = 0
                    '55-Fa|4556|KowalskiX1|####Miejscowosc1####|####Ulica1####|934345677456|20.0|20.0|50.27|10.07|
                    Dim line As String
                    Do
                        line = StreamReader.ReadLine
                        If IsNothing(line) Then Exit Do
                        If line <> "" Then
                            ' A line needs at least 24 fields. A shorter line throws on one of the
                            ' indexes and ends the load with an error message.
                            Dim tab_arr_rekord() As String = line.Split("|")
                            Dim tbl_Faktury_VAT_Rekord As New ArrayList()
                            licz += 1
                            JK_Progres.Label.Text = "Wczytywanie faktur: " & licz
                            Try
                                My.Application.DoEvents()
                                tbl_Faktury_VAT_Rekord.Add(tab_arr_rekord(11).Trim)
                                tbl_Faktury_VAT_Rekord.Add(tab_arr_rekord(12).Trim)
                                tbl_Faktury_VAT_Rekord.Add(tab_arr_rekord(10).Trim)
                                tbl_Faktury_VAT_Rekord.Add(tab_arr_rekord(8).Trim)
                                Dim myTemp As String = ""
                                ' Field 9 is cut three ways. For "A B, 12 C": the text after the
                                ' first comma up to a space gives "12", the text after the last
                                ' comma likewise gives "12", and the text before the first comma
                                ' gives "A B".
                                Dim my_nr As String = tab_arr_rekord(9).Trim

                                Try
                                    ' With no comma InStr returns 0, so Mid starts at 1 and takes
                                    ' the whole field, then cuts at the first space: "A B" gives
                                    ' "A".
                                    myTemp = Mid(my_nr, InStr(my_nr, ",") + 1).Trim
                                    If InStr(myTemp, " ") > 0 Then
                                        myTemp = Mid(myTemp, 1, InStr(myTemp, " ") - 1).Trim
                                    End If
                                    tbl_Faktury_VAT_Rekord.Add(myTemp)
                                Catch ex As Exception
                                    tbl_Faktury_VAT_Rekord.Add("")
                                End Try

                                Try
                                    ' With one comma this equals the previous part; with "X, Y, 7
                                    ' Z" it gives "7" while the previous part gives "Y,".
                                    myTemp = Mid(my_nr, InStrRev(my_nr, ",") + 1).Trim
                                    If InStr(myTemp, " ") > 0 Then
                                        myTemp = Mid(myTemp, 1, InStr(myTemp, " ") - 1).Trim
                                    End If
                                    tbl_Faktury_VAT_Rekord.Add(myTemp)
                                Catch ex As Exception
                                    tbl_Faktury_VAT_Rekord.Add("")
                                End Try

                                Try
                                    ' Without a comma the whole field is kept untrimmed, e.g. "A
                                    ' B" stays "A B".
                                    If InStr(my_nr, ",") > 0 Then
                                        myTemp = Mid(my_nr, 1, InStr(my_nr, ",") - 1).Trim
                                    Else
                                        myTemp = my_nr
                                    End If
                                    tbl_Faktury_VAT_Rekord.Add(myTemp)
                                Catch ex As Exception
                                    tbl_Faktury_VAT_Rekord.Add("")
                                End Try

                                tbl_Faktury_VAT_Rekord.Add(tab_arr_rekord(7).Trim)

                                'Stawka 23 - netto:vat
                                tbl_Faktury_VAT_Rekord.Add(tab_arr_rekord(18).Trim)
                                tbl_Faktury_VAT_Rekord.Add(tab_arr_rekord(19).Trim)
                                'Stawka 8 - netto:vat
                                tbl_Faktury_VAT_Rekord.Add(tab_arr_rekord(20).Trim)
                                tbl_Faktury_VAT_Rekord.Add(tab_arr_rekord(21).Trim)
                                'Stawka 5 - netto:vat
                                tbl_Faktury_VAT_Rekord.Add(tab_arr_rekord(22).Trim)
                                tbl_Faktury_VAT_Rekord.Add(tab_arr_rekord(23).Trim)

                            Catch ex As Exception
                                JK_Progres_Ukryj(JK_Progres)
                                JK_Komunikat(_Tlo._Tlo_Niebieskie, _Ikona._Error, "Błąd dekodowania danych w pliku!", "|" & ex.Message)
                                Button_Zapisz.Text = "Rozpocznij import"
                                Err_ = True
                            End Try
                            ' After the first failed line the loop ends. Lines parsed before it
                            ' stay in tbl_Faktury_VAT_old, but the early Exit Sub below leaves
                            ' Button_Zapisz disabled.
                            If Err_ Then
                                Exit Do
                            Else
                                tbl_Faktury_VAT_old.Add(tbl_Faktury_VAT_Rekord)
                                liczba_faktur += 1
                            End If
                        End If
                    Loop

                    If Err_ Then
                        JK_Progres_Ukryj(JK_Progres)
                        StreamReader.Close()
                        Exit Sub
                    End If

                    ' The count shown is the number of lines parsed, all of which succeeded when
                    ' this is reached.
                    Button_Zapisz.Text = "Rozpocznij import, liczba faktur: " & liczba_faktur
                    Button_Zapisz.Refresh()
                    Button_Zapisz.Enabled = True
                    My.Application.DoEvents()

                Catch ex As Exception
                    JK_Progres_Ukryj(JK_Progres)
                    JK_Komunikat(_Tlo._Tlo_Niebieskie, _Ikona._Error, "Błąd dekodowania danych w pliku!", ex.Message)
                    Button_Zapisz.Text = "Rozpocznij import"
                End Try
                ' Reached after the inner catch too, so the reader is closed whether or not
                ' decoding failed.
                StreamReader.Close()
            Catch ex As Exception
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo._Tlo_Niebieskie, _Ikona._Error, "Błąd odczytu pliku!", ex.Message)
                Button_Zapisz.Text = "Rozpocznij import"
            End Try
            JK_Progres_Ukryj(JK_Progres)
        End If
    End Sub
    Private Sub Button_Wczytaj_FA_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj_FA.Click
        Wczytaj_PLIK_FA_BP()
    End Sub
    Private Sub Button_Wczytaj_V7_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj_V7.Click
        Wczytaj_PLIK_V7()
    End Sub

    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        JK_Powiedz(True)
        Zapisz_PLIK()
        JK_Powiedz(False)
    End Sub

    ''' <summary>
    ''' Does nothing when the automatic login to the database chosen in ComboBox_Bazy_Wielofirmowosc
    ''' fails; the save button then stays enabled for another try.
    ''' </summary>
    Private Sub Zapisz_PLIK()
        If JK_CDN_LogowanieAutomatyczne("KB;KP", Me.ComboBox_Bazy_Wielofirmowosc) = True Then
            ' In JPK VAT mode the file's fields are those Wczytaj_PLIK_VAT_BP reads: NIP in 7, name
            ' in 8, address in 9, document number in 10, issue date in 11 and net/VAT pairs in
            ' 18/19, 20/21 and 22/23. Dodaj_Vat books its rows moved into its own layout.
            ' Otherwise MalyPlik_FA True selects the layout read by Dodaj_Vat_new. False selects
            ' Dodaj_Vat, whose FA columns sit one position to the left.
            If RadioButton3.Checked Then
                ' The loaded FA table is kept aside and restored after booking, so JPK VAT mode
                ' doesn't lose an FA file loaded earlier.
                Dim DataTable_FA As DataTable = _DataTable_FA
                ' Clone copies the VAT table's columns without rows. Each remapped row fills only
                ' the first 23 columns, and the rest stay DBNull.
                _DataTable_FA = _DataTable_VAT.Clone
                For Each rRow As DataRow In _DataTable_VAT.Rows
                    ' Entry i of the list is the source column for target column i: target 6
                    ' (date) is taken from 11, 7 (document) from 10, 8 and 9 (name, address) from
                    ' 8 and 9, 15 (NIP) from 7, and 17-22 from 18-23. Every source row needs at
                    ' least 24 columns.
                    _DataTable_FA.Rows.Add(Array.ConvertAll({0, 1, 2, 3, 4, 5, 11, 10, 8, 9, 10, 11, 12, 13, 14, 7, 16, 18, 19, 20, 21, 22, 23}, Function(k) rRow(k)))
                Next
                Dodaj_Vat()
                _DataTable_FA = DataTable_FA
            ElseIf MalyPlik_FA Then
                Dodaj_Vat_new()
            Else
                Dodaj_Vat()
            End If
            ' Disabled after any booking run, so a file must be loaded again before the next run.
            Button_Zapisz.Enabled = False
        End If
    End Sub

    Private Sub ComboBox_Bazy_Wielofirmowosc_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_Bazy_Wielofirmowosc.SelectedIndexChanged
        ' Licence numbers of 1 or less leave the shared command and its connection as they are.
        If _Licencja_WersjaNr <= 1 Then Exit Sub

        Dim con_string As String

        'Connection string, firma
        'Data Souce=serwer\SQLEXPRESS;initial catalog=firma;

        Dim TablicaBazy() As String
        ' The combo text is split on ";", and the database name is taken from the second part.
        ' Text without a ";" makes TablicaBazy(1) throw.
        TablicaBazy = ComboBox_Bazy_Wielofirmowosc.Text.Split(";")
        ' With combo text "x;BazaFirmy" the catalogue is BazaFirmy. The credentials depend on
        ' _Serwer_Integrated_Security: Windows authentication, or _Serwer_User with _Serwer_Haslo.
        con_string = "Data Source=" & _Serwer & ";" & _
        "Initial Catalog=" & TablicaBazy(1) & ";" & _
        IIf(_Serwer_Integrated_Security = True, "Integrated Security=True", "user id=" & _Serwer_User & ";" _
        & "password=" & _Serwer_Haslo).ToString

        ' The previous connection of the shared command is disposed before a new one is opened; on
        ' the first selection there is no command and nothing is disposed.
        Tabela_WykonajPolecenie_Baza_Command?.Connection?.Dispose()
        Dim myCon As SqlConnection = New SqlConnection(con_string)
        myCon.Open()
        Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command = New SqlCommand()
        Tabela_WykonajPolecenie_Baza_Command.Connection = myCon
        ' Commands run on this shared command time out after 15 seconds.
        Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
        Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text
    End Sub

    ''' <summary>
    ''' Copies the chosen file to plik1.txt in the application folder and writes a Schema.ini there
    ''' describing it. It then reads the copy through the ACE text driver into _DataTable_FA and
    ''' deletes both temporary files.
    ''' </summary>
    Private Sub Wczytaj_PLIK_FA_BP()
        _DataTable_FA = New DataTable

        Button_Zapisz.Enabled = False

        OpenFileDialog1.Filter = "Plik TXT|*.txt"
        OpenFileDialog1.FileName = "*.txt"
        OpenFileDialog1.ShowDialog()
        Refresh()
        ' A cancelled dialog leaves the "*.txt" sentinel, so nothing is loaded, and _DataTable_FA
        ' stays empty from the reset above.
        If OpenFileDialog1.FileName <> "*.txt" Then
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Try
                FileName_FA = OpenFileDialog1.FileName
                ' The driver reads from the application folder under a fixed name, so the copy
                ' also replaces any plik1.txt left there.
                FileCopy(FileName_FA, JK_LastChar(My.Application.Info.DirectoryPath, "\") & "plik1.txt")

                Dim swSchema As New System.IO.StreamWriter(JK_LastChar(My.Application.Info.DirectoryPath, "\") & "Schema.ini")

                swSchema.WriteLine("[plik1.txt]")
                ' Pipe-delimited, with no quote character and no header row, so every line of the
                ' file is a data row and quotes are kept as text.
                swSchema.WriteLine("Format=Delimited(|)")
                swSchema.WriteLine("TextDelimiter=None")
                swSchema.WriteLine("ColNameHeader=False")

                If JK_Rejestry.Rejestr_Odczytaj("Kodowanie znaków <Windows-1250/UTF-8>").ToString.Trim.ToUpper = "UTF-8" Then
                    swSchema.WriteLine("CharacterSet=65001")
                End If

                ' All 100 columns are declared as text, so amounts and dates reach the DataTable
                ' as strings and empty cells as DBNull. The booking methods rely on this when they
                ' swap "." for "," before CDbl.
                For ii = 1 To 100
                    swSchema.WriteLine("Col" & ii & "=CustomerNumber Text Width 500")
                Next
                swSchema.Flush()
                swSchema.Close()

                ' For the text driver the folder is the database and the file name is the table;
                ' IMEX=1 reads mixed columns as text.
                Dim source_con As String = "Provider=Microsoft.ACE.OLEDB.12.0;" & _
                    "Data Source=" & JK_LastChar(My.Application.Info.DirectoryPath, "\") & ";" & _
                    "Extended Properties=""Text;HDR=NO;IMEX=1;"""

                'glowny naglowek
                Dim sql As String = "SELECT " & IIf(_Czy_Wersja_Demo, " TOP  5 ", "") & " * FROM [" & "plik1.txt" & "]"

                Dim source_conn As OleDb.OleDbConnection = New OleDb.OleDbConnection(source_con)
                source_conn.Open()

                Dim da As OleDb.OleDbDataAdapter
                Dim cmd As OleDb.OleDbCommand

                cmd = New OleDb.OleDbCommand(sql, source_conn)
                da = New OleDb.OleDbDataAdapter(cmd)

                da.Fill(_DataTable_FA)

                da.Dispose()
                cmd.Dispose()
                source_conn.Close()
                source_conn.Dispose()

                ' Enabled as soon as this file has loaded, whether or not the V7 file has.
                Button_Zapisz.Enabled = True

                Try
                    ' Failures to delete the temporary copy or Schema.ini are ignored, so they
                    ' don't hide a successful load.
                    File.Delete(JK_LastChar(My.Application.Info.DirectoryPath, "\") & "plik1.txt")
                Catch ex2 As Exception
                    oo()
                End Try
                Try
                    File.Delete(JK_LastChar(My.Application.Info.DirectoryPath, "\") & "Schema.ini")
                Catch ex2 As Exception
                    oo()
                End Try

                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo._Tlo_brak, _Ikona._Information, "Informacja", "||Wczytano rekordów: " & _DataTable_FA.Rows.Count & "")

            Catch Ex As Exception
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo._Tlo_Niebieskie, _Ikona._Error, "", Ex.Message)
            End Try
            JK_Progres_Ukryj(JK_Progres)
        End If
    End Sub
    ''' <summary>
    ''' Works like Wczytaj_PLIK_FA_BP but uses OpenFileDialog2, the temporary name plik2.txt and
    ''' _DataTable_V7. An empty V7 table only means no JPK codes are added during booking.
    ''' </summary>
    Private Sub Wczytaj_PLIK_V7()
        _DataTable_V7 = New DataTable

        Button_Zapisz.Enabled = False

        OpenFileDialog2.Filter = "Plik TXT|*.txt"
        OpenFileDialog2.FileName = "*.txt"
        OpenFileDialog2.ShowDialog()
        Refresh()
        If OpenFileDialog2.FileName <> "*.txt" Then
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Try
                FileName_V7 = OpenFileDialog2.FileName
                ' Wczytaj_PLIK_VAT uses the same plik2.txt name and the same Schema.ini section.
                FileCopy(FileName_V7, JK_LastChar(My.Application.Info.DirectoryPath, "\") & "plik2.txt")

                Dim swSchema As New System.IO.StreamWriter(JK_LastChar(My.Application.Info.DirectoryPath, "\") & "Schema.ini")

                swSchema.WriteLine("[plik2.txt]")
                swSchema.WriteLine("Format=Delimited(|)")
                swSchema.WriteLine("TextDelimiter=None")
                swSchema.WriteLine("ColNameHeader=False")

                If JK_Rejestry.Rejestr_Odczytaj("Kodowanie znaków <Windows-1250/UTF-8>").ToString.Trim.ToUpper = "UTF-8" Then
                    swSchema.WriteLine("CharacterSet=65001")
                End If

                For ii = 1 To 100
                    swSchema.WriteLine("Col" & ii & "=CustomerNumber Text Width 500")
                Next
                swSchema.Flush()
                swSchema.Close()

                Dim source_con As String = "Provider=Microsoft.ACE.OLEDB.12.0;" & _
                    "Data Source=" & JK_LastChar(My.Application.Info.DirectoryPath, "\") & ";" & _
                    "Extended Properties=""Text;HDR=NO;IMEX=1;"""

                'glowny naglowek
                Dim sql As String = "SELECT " & IIf(_Czy_Wersja_Demo, " TOP  5 ", "") & " * FROM [" & "plik2.txt" & "]"

                Dim source_conn As OleDb.OleDbConnection = New OleDb.OleDbConnection(source_con)
                source_conn.Open()

                Dim da As OleDb.OleDbDataAdapter
                Dim cmd As OleDb.OleDbCommand

                cmd = New OleDb.OleDbCommand(sql, source_conn)
                da = New OleDb.OleDbDataAdapter(cmd)

                ' Each V7 line becomes one row. Columns 10, 12 or 13, and 14 to 40 are the ones
                ' booking reads.
                da.Fill(_DataTable_V7)

                da.Dispose()
                cmd.Dispose()
                source_conn.Close()
                source_conn.Dispose()

                ' Also enables saving when only the V7 file is loaded; booking then finds no
                ' invoice rows unless an FA table was loaded too.
                Button_Zapisz.Enabled = True

                Try
                    File.Delete(JK_LastChar(My.Application.Info.DirectoryPath, "\") & "plik2.txt")
                Catch ex2 As Exception
                    oo()
                End Try
                Try
                    File.Delete(JK_LastChar(My.Application.Info.DirectoryPath, "\") & "Schema.ini")
                Catch ex2 As Exception
                    oo()
                End Try

                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo._Tlo_brak, _Ikona._Information, "Informacja", "||Wczytano rekordów: " & _DataTable_V7.Rows.Count & "")

            Catch Ex As Exception
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo._Tlo_Niebieskie, _Ikona._Error, "", Ex.Message)
            End Try
            JK_Progres_Ukryj(JK_Progres)
        End If
    End Sub
    ''' <summary>
    ''' Same steps as Wczytaj_PLIK_V7, filling _DataTable_VAT, which only JPK VAT mode in
    ''' Zapisz_PLIK reads.
    ''' </summary>
    Private Sub Wczytaj_PLIK_VAT()
        _DataTable_VAT = New DataTable

        Button_Zapisz.Enabled = False

        OpenFileDialog2.Filter = "Plik TXT|*.txt"
        OpenFileDialog2.FileName = "*.txt"
        OpenFileDialog2.ShowDialog()
        Refresh()
        If OpenFileDialog2.FileName <> "*.txt" Then
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Try
                FileName_VAT = OpenFileDialog2.FileName
                FileCopy(FileName_VAT, JK_LastChar(My.Application.Info.DirectoryPath, "\") & "plik2.txt")

                Dim swSchema As New System.IO.StreamWriter(JK_LastChar(My.Application.Info.DirectoryPath, "\") & "Schema.ini")

                swSchema.WriteLine("[plik2.txt]")
                swSchema.WriteLine("Format=Delimited(|)")
                swSchema.WriteLine("TextDelimiter=None")
                swSchema.WriteLine("ColNameHeader=False")

                If JK_Rejestry.Rejestr_Odczytaj("Kodowanie znaków <Windows-1250/UTF-8>").ToString.Trim.ToUpper = "UTF-8" Then
                    swSchema.WriteLine("CharacterSet=65001")
                End If

                For ii = 1 To 100
                    swSchema.WriteLine("Col" & ii & "=CustomerNumber Text Width 500")
                Next
                swSchema.Flush()
                swSchema.Close()

                Dim source_con As String = "Provider=Microsoft.ACE.OLEDB.12.0;" & _
                    "Data Source=" & JK_LastChar(My.Application.Info.DirectoryPath, "\") & ";" & _
                    "Extended Properties=""Text;HDR=NO;IMEX=1;"""

                'glowny naglowek
                Dim sql As String = "SELECT " & IIf(_Czy_Wersja_Demo, " TOP  5 ", "") & " * FROM [" & "plik2.txt" & "]"

                Dim source_conn As OleDb.OleDbConnection = New OleDb.OleDbConnection(source_con)
                source_conn.Open()

                Dim da As OleDb.OleDbDataAdapter
                Dim cmd As OleDb.OleDbCommand

                cmd = New OleDb.OleDbCommand(sql, source_conn)
                da = New OleDb.OleDbDataAdapter(cmd)

                ' Rows need at least 24 columns for the remapping in Zapisz_PLIK to read them.
                da.Fill(_DataTable_VAT)

                da.Dispose()
                cmd.Dispose()
                source_conn.Close()
                source_conn.Dispose()

                Button_Zapisz.Enabled = True

                Try
                    File.Delete(JK_LastChar(My.Application.Info.DirectoryPath, "\") & "plik2.txt")
                Catch ex2 As Exception
                    oo()
                End Try
                Try
                    File.Delete(JK_LastChar(My.Application.Info.DirectoryPath, "\") & "Schema.ini")
                Catch ex2 As Exception
                    oo()
                End Try

                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo._Tlo_brak, _Ikona._Information, "Informacja", "||Wczytano rekordów: " & _DataTable_VAT.Rows.Count & "")

            Catch Ex As Exception
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(_Tlo._Tlo_Niebieskie, _Ikona._Error, "", Ex.Message)
            End Try
            JK_Progres_Ukryj(JK_Progres)
        End If
    End Sub
    ''' <summary>
    ''' CheckedChanged fires for both radio buttons on every switch, and each handler acts only for
    ''' its own button when checked, so the two handlers together set both controls.
    ''' </summary>
    Private Sub RadioButton2_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton2.CheckedChanged
        If RadioButton2.Checked Then
            GroupBox1.Enabled = True
            Button_Wczytaj_VAT.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' JPK VAT mode disables GroupBox1 and enables loading the VAT file; Zapisz_PLIK checks
    ''' RadioButton3 before MalyPlik_FA.
    ''' </summary>
    Private Sub RadioButton3_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton3.CheckedChanged
        If RadioButton3.Checked Then
            GroupBox1.Enabled = False
            Button_Wczytaj_VAT.Enabled = True
        End If
    End Sub

    Private Sub Button_Wczytaj_VAT_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj_VAT.Click
        Wczytaj_PLIK_VAT()
    End Sub
End Class
