Imports JK_Bibliotekax_4

Public Class ImportTesty
    <Fact>
    Public Sub Rozpocznij_import_ksieguje_wiersz_FA_z_kodami_z_V7()
        NaWatkuUI(
            Sub()
                Dim Okno = NowyForm1()
                ' The V7 row with the same document number supplies the JPK codes: its mark in
                ' column 14 prints as GTU_01, and its type FP follows it.
                Dim Wynik = Importuj(Okno, Plik({FA("1830166138", "Hurtownia Ćma", "FV/1/JOB", "100,00", "23,00")}), Plik({V7("FV/1/JOB", "FP", 14)}))

                ' Standard output gets one line for each counterparty the import creates and one
                ' for each VAT record it writes, each ending with a line feed.
                Assert.Equal("Kontrahent: 1830166138, NIP: 1830166138, nazwa: Hurtownia Ćma" & vbLf &
                             "Zapis VAT: rejestr Sprzedaż, typ 2, dokument FV/1/JOB, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent 1830166138, NIP 1830166138, forma płatności , elementy: 23% 100,00 23,00, kody JPK: GTU_01 FP" & vbLf,
                             Wynik(0))
                Assert.Contains("Logowanie do Optimy poprawne.", Wynik(1))
                Assert.Contains("Liczba dokumentów do przeniesienia: 1", Wynik(1))
                Assert.Contains("Wersja DEMO przenosi max 10 dokumentów.", Wynik(1))
                Assert.Contains("Wylogowano z Optimy.", Wynik(1))
                ' A finished import disables the save button, so the same loaded data can't be
                ' started again from the window; a failed login leaves it enabled.
                Assert.False(Okno.Button_Zapisz.Enabled)
                Okno.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub Kontrahent_znaleziony_zalozony_lub_NIEOKRESLONY()
        NaWatkuUI(
            Sub()
                ' The database already holds a counterparty coded with a NIP that it does not carry.
                Dim Sesja = New CDNBase.Application().Login("ADMIN", "", "Firma").CreateSession()
                ' The acronym is the NIP that FV/5/KNT carries, so the import's own attempt to add
                ' that counterparty fails on the taken code.
                Dim Zajety As CDNHeal.Kontrahent = Sesja.CreateObject("CDN.Kontrahenci").AddNew()
                Zajety.Akronim = "2860913907"
                Sesja.Save()

                Dim Okno = NowyForm1()
                Dim Wynik = Importuj(Okno, Plik({
                    FA("7030-824 620", "Nowy", "FV/1/KNT", "10", "2,3"),
                    FA("7030824620", "Nowy", "FV/2/KNT", "10", "2,3"),
                    FA("1234567890", "Błędny NIP", "FV/3/KNT", "10", "2,3"),
                    FA("9999999991", "Detal", "FV/4/KNT", "10", "2,3"),
                    FA("2860913907", "Zajęty kod", "FV/5/KNT", "10", "2,3")}), Plik({V7("X", "")}))
                ' RemoveEmptyEntries drops the empty piece after the final line feed, so only real
                ' output lines are counted.
                Dim Linie = Wynik(0).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)

                ' Seven lines: FV/1 creates 7030824620 and FV/2 finds it, the invalid NIP creates
                ' a counterparty with an empty NIP, and FV/4 and FV/5 create none.
                Assert.Equal(7, Linie.Length)
                ' The dashes and the space in 7030-824 620 are removed, so FV/2 with the plain
                ' digits reuses this counterparty instead of adding another.
                Assert.Equal("Kontrahent: 7030824620, NIP: 7030824620, nazwa: Nowy", Linie(0))
                Assert.Contains("dokument FV/1/KNT, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent 7030824620, NIP 7030824620,", Linie(1))
                Assert.Contains("dokument FV/2/KNT, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent 7030824620, NIP 7030824620,", Linie(2))
                ' A NIP that fails the check is not stored; the counterparty gets a code of at
                ' least 15 digits instead, and the status window names the rejected NIP.
                Assert.Matches("^Kontrahent: \d{15,}, NIP: , nazwa: Błędny NIP$", Linie(3))
                Assert.Matches("dokument FV/3/KNT, .*, kontrahent \d{15,}, NIP ,", Linie(4))
                ' 9999999991 is the NIP set in the options for !NIEOKREŚLONY!, so its NIP is left
                ' empty, unlike FV/5, which falls back there after the failed add and keeps its
                ' NIP.
                Assert.Contains("dokument FV/4/KNT, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent !NIEOKREŚLONY!, NIP ,", Linie(5))
                Assert.Contains("dokument FV/5/KNT, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent !NIEOKREŚLONY!, NIP 2860913907,", Linie(6))
                Assert.Contains("Błędny NIP: 1234567890 !", Wynik(1))
                Assert.Contains("Błąd dodawania kontrahenta: Zajęty kod , NIP: 2860913907", Wynik(1))
                Okno.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub Opcja_NIEOKRESLONY_i_pusty_NIP_nie_zakladaja_kontrahenta()
        NaWatkuUI(
            Sub()
                Dim Okno = NowyForm1()
                ' With this option every document goes to !NIEOKREŚLONY! and keeps the file's NIP,
                ' if any.
                Okno.RadioButton_Nieokreslony.Checked = True
                Dim Wynik = Importuj(Okno, Plik({FA("8865797544", "Sklep", "FV/1/NIE", "10", "2,3"), FA("", "Osoba", "FV/2/NIE", "10", "2,3")}), Plik({V7("X", "")}))
                Dim Linie = Wynik(0).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)

                ' Two lines and no Kontrahent line show that neither row created a counterparty,
                ' not even the one with a valid NIP.
                Assert.Equal(2, Linie.Length)
                Assert.Contains("dokument FV/1/NIE, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent !NIEOKREŚLONY!, NIP 8865797544,", Linie(0))
                Assert.Contains("dokument FV/2/NIE, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent !NIEOKREŚLONY!, NIP ,", Linie(1))
                Okno.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub Przedzialy_23_8_i_zwolniony_oraz_puste_kwoty()
        NaWatkuUI(
            Sub()
                Dim Okno = NowyForm1()
                ' FV/1 fills all three brackets, with a dot as the decimal separator in the 23%
                ' one; FV/2 has zeros and empty cells; FV/3 has text in its 8% net.
                Dim Wynik = Importuj(Okno, Plik({
                    FA("4231948758", "Stawki", "FV/1/ST", "100.00", "23.00", "43,48", "3,48", "50"),
                    FA("4231948758", "Stawki", "FV/2/ST", "0", "0", "", "", ""),
                    FA("4231948758", "Stawki", "FV/3/ST", "10", "2,3", "abc", "", "")}), Plik({V7("X", "")}))

                ' Brackets are listed as 23%, then 8%, then 0% for the exempt net, joined by a
                ' semicolon; 100.00 is printed as 100,00 and the exempt VAT as 0,00.
                Assert.Contains("dokument FV/1/ST, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent 4231948758, NIP 4231948758, forma płatności , elementy: 23% 100,00 23,00; 8% 43,48 3,48; 0% 50,00 0,00, kody JPK: " & vbLf, Wynik(0))
                ' Zero and empty amounts add no element, but the record itself is still written
                ' with an empty list.
                Assert.Contains("dokument FV/2/ST, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent 4231948758, NIP 4231948758, forma płatności , elementy: , kody JPK: " & vbLf, Wynik(0))
                ' An amount that is not a number fails its record instead of dropping its bracket.
                Assert.DoesNotContain("FV/3/ST", Wynik(0))
                Assert.Contains("Błąd generowania zapisu VAT!", Wynik(1))
                Okno.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub Uklad_o_kolumne_w_lewo_zaklada_kontrahenta_z_wlasnych_kolumn()
        NaWatkuUI(
            Sub()
                Dim Okno = NowyForm1()
                ' With MalyPlik_FA False, a row whose fields all sit one column to the left is
                ' read correctly.
                Okno.MalyPlik_FA = False
                ' The same row with its second field dropped, so every column sits one to the left.
                Dim Wiersz = FA("5260181596", "Stary Układ", "FV/1/OLD", "100,00", "23,00")
                ' The row starts with F, a separator and the empty field 1, so F followed by
                ' Substring(2) turns F|| into F| and removes field 1.
                Dim Wynik = Importuj(Okno, Plik({"F" & Wiersz.Substring(2)}), Plik({V7("X", "")}))

                Assert.Equal("Kontrahent: 5260181596, NIP: 5260181596, nazwa: Stary Układ" & vbLf &
                             "Zapis VAT: rejestr Sprzedaż, typ 2, dokument FV/1/OLD, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent 5260181596, NIP 5260181596, forma płatności , elementy: 23% 100,00 23,00, kody JPK: " & vbLf,
                             Wynik(0))
                Okno.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub Po_wylogowaniu_NIEOKRESLONY_jest_czytany_w_nowej_sesji()
        NaWatkuUI(
            Sub()
                ' Opening and closing the window writes the login settings that the automatic
                ' login below reads.
                NowyForm1().Close()
                Assert.True(JK_CDN_LogowanieAutomatyczne("KB;KP", Nothing))
                Dim Pierwszy = JK_OPT_Uzyj_KNT_Nieokreslony(False, "", "", "Jan", "00-950", "Warszawa", "ul. Krótka 2")
                Wylogowanie()
                Assert.True(JK_CDN_LogowanieAutomatyczne("KB;KP", Nothing))
                ' After logging out, the !NIEOKREŚLONY! counterparty is fetched again in the new
                ' session, so it is not the same object as the one from the first session.
                Assert.NotSame(Pierwszy, JK_OPT_Uzyj_KNT_Nieokreslony(False, "", "", "Ewa", "", "", ""))
                Wylogowanie()
            End Sub)
    End Sub

    <Fact>
    Public Sub Forma_platnosci_z_ustawien_a_nieznana_forma_nie_zapisuje()
        NaWatkuUI(
            Sub()
                Dim Okno = NowyForm1()
                ' With the counterparty card switched off, the payment form comes from the
                ' settings, here przelew.
                JK_Rejestry.Rejestr_Zapisz("Pobieraj formę płatności z karty kontrahenta <Tak/Nie>", "Nie")
                Try
                    Dim Wynik = Importuj(Okno, Plik({FA("8491186253", "Płatnik", "FV/1/FP", "10", "2,3")}), Plik({V7("X", "")}))
                    Assert.Contains("dokument FV/1/FP, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent 8491186253, NIP 8491186253, forma płatności przelew,", Wynik(0))

                    ' czek is not a payment form the database knows, so the record isn't written
                    ' and the status window reports the VAT error.
                    JK_Rejestry.Rejestr_Zapisz("Ustaw formę płatności", "czek")
                    Wynik = Importuj(Okno, Plik({FA("8491186253", "Płatnik", "FV/2/FP", "10", "2,3")}), Plik({V7("X", "")}))
                    Assert.Equal("", Wynik(0))
                    Assert.Contains("Błąd generowania zapisu VAT!", Wynik(1))
                Finally
                    ' Restores both settings, so later tests again take the payment form from the
                    ' card, which prints as empty.
                    JK_Rejestry.Rejestr_Zapisz("Pobieraj formę płatności z karty kontrahenta <Tak/Nie>", "Tak")
                    JK_Rejestry.Rejestr_Zapisz("Ustaw formę płatności", "przelew")
                End Try
                Okno.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub Kody_JPK_z_kolumn_wiersza_V7_o_tym_samym_numerze()
        NaWatkuUI(
            Sub()
                Dim Okno = NowyForm1()
                ' Codes come only from the V7 row whose document matches: FV/9/GTU matches
                ' nothing, and FV/2/GTU has no V7 row, so it gets no codes.
                Dim Wynik = Importuj(Okno, Plik({FA("3760189559", "Kody", "FV/1/GTU", "10", "2,3"), FA("3760189559", "Kody", "FV/2/GTU", "10", "2,3")}),
                                     Plik({V7("FV/9/GTU", "RO", 15), V7("FV/1/GTU", "WEW", 14, 26, 27, 31, 33, 40)}))

                ' The marks in columns 14, 26, 27, 31, 33 and 40 print as six codes, followed by
                ' the row's type WEW.
                Assert.Contains("dokument FV/1/GTU, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent 3760189559, NIP 3760189559, forma płatności , elementy: 23% 10,00 2,30, kody JPK: GTU_01 GTU_13 SW TT_D MR_T MPP WEW" & vbLf, Wynik(0))
                Assert.Contains("dokument FV/2/GTU, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent 3760189559, NIP 3760189559, forma płatności , elementy: 23% 10,00 2,30, kody JPK: " & vbLf, Wynik(0))
                Okno.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub Ponowny_import_tego_samego_pliku_nie_zapisuje_duplikatow()
        NaWatkuUI(
            Sub()
                Dim Okno = NowyForm1()
                Dim PlikFA = Plik({FA("6979711479", "Powtórka", "FV/1/DUP", "10", "2,3")})
                Dim PlikV7 = Plik({V7("X", "")})
                Assert.Contains("dokument FV/1/DUP,", Importuj(Okno, PlikFA, PlikV7)(0))

                ' A second import of the same document number is refused as a duplicate that names
                ' the earlier document, and nothing is written.
                Dim Wynik = Importuj(Okno, PlikFA, PlikV7)
                Assert.Equal("", Wynik(0))
                Assert.Contains("Błąd generowania zapisu VAT! - duplikacja z dokumentem(ami): FV/1/DUP", Wynik(1))
                Okno.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub Bledne_logowanie_nie_ksieguje_niczego()
        NaWatkuUI(
            Sub()
                ' An empty operator name makes the login fail.
                Dim Okno = NowyForm1(Operator_:="")
                Dim Wynik = Importuj(Okno, Plik({FA("2049746501", "Bez logowania", "FV/1/LOG", "10", "2,3")}), Plik({V7("X", "")}))

                Assert.Equal("", Wynik(0))
                Assert.Contains("Błąd logowania do Optimy!", Wynik(1))
                ' The import stops at the login, before any documents are counted.
                Assert.DoesNotContain("Liczba dokumentów", Wynik(1))
                Assert.True(Okno.Button_Zapisz.Enabled)
                Okno.Close()
            End Sub)
    End Sub
End Class
