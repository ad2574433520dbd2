Imports System.IO
Imports System.Text
Imports JK_Bibliotekax_4

Public Class WczytywanieTesty
    <Fact>
    Public Sub Przyciski_FA_i_V7_wczytuja_pliki_do_tabel()
        NaWatkuUI(
            Sub()
                Dim Okno = NowyForm1()
                ' Seven rows are written, and the loader keeps and reports five of them.
                Dim PlikFA = Plik(Enumerable.Range(1, 7).Select(Function(i) FA("6260181591", "Zakład Łódź " & i, "FV/" & i)))
                Dim Komunikaty = Odpowiadaj(Sub() Okno.Button_Wczytaj_FA.PerformClick(), PlikFA)

                ' The load count is the only message, with two line breaks in front of it.
                Assert.Equal({vbCrLf & vbCrLf & "Wczytano rekordów: 5"}, Komunikaty)
                Assert.Equal(5, Okno._DataTable_FA.Rows.Count)
                Assert.Equal("Zakład Łódź 1", Okno._DataTable_FA.Rows(0)(9))
                Assert.True(Okno.Button_Zapisz.Enabled)
                ' Neither the copy next to the program nor Schema.ini remains after loading.
                Assert.False(File.Exists(Path.Combine(My.Application.Info.DirectoryPath, "plik1.txt")))
                Assert.False(File.Exists(Path.Combine(My.Application.Info.DirectoryPath, "Schema.ini")))

                Komunikaty = Odpowiadaj(Sub() Okno.Button_Wczytaj_V7.PerformClick(), Plik({V7("FV/1", "FP", 14)}))
                Assert.Equal({vbCrLf & vbCrLf & "Wczytano rekordów: 1"}, Komunikaty)
                Assert.Equal("FV/1", Okno._DataTable_V7.Rows(0)(10))
                Okno.Close()
            End Sub)
    End Sub
End Class

Public Class WczytywanieTrybyTesty
    <Fact>
    Public Sub Tryb_JPK_VAT_wczytuje_i_ksieguje_plik_VAT()
        NaWatkuUI(
            Sub()
                Dim Okno = NowyForm1()
                ' RadioButton3 switches to the JPK VAT mode, which disables the FA and V7 group
                ' and enables only the VAT file button; RadioButton2 below switches back.
                Okno.RadioButton3.Checked = True
                Assert.False(Okno.GroupBox1.Enabled)
                Assert.True(Okno.Button_Wczytaj_VAT.Enabled)

                ' NIP in 7, name in 8, address in 9, document in 10, dates in 11 and 12, net and VAT in 18 and 19.
                Dim Komunikaty = Odpowiadaj(Sub() Okno.Button_Wczytaj_VAT.PerformClick(),
                                            Plik({"V|||||||6281948218|Sklep Ósemka|ul. Krótka 2, 00-950 Warszawa|FV/1/VAT|2024-03-15|2024-03-16||||||100,00|23,00"}))
                Assert.Equal({vbCrLf & vbCrLf & "Wczytano rekordów: 1"}, Komunikaty)
                Assert.Equal("Sklep Ósemka", Okno._DataTable_VAT.Rows(0)(8))
                Assert.True(Okno.Button_Zapisz.Enabled)

                ' A VAT file row is booked in the same form as an FA row, with no codes since no
                ' V7 file is loaded; all three dates print as 2024-03-15, although column 12 holds
                ' 2024-03-16.
                Assert.Equal("Kontrahent: 6281948218, NIP: 6281948218, nazwa: Sklep Ósemka" & vbLf &
                             "Zapis VAT: rejestr Sprzedaż, typ 2, dokument FV/1/VAT, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent 6281948218, NIP 6281948218, forma płatności , elementy: 23% 100,00 23,00, kody JPK: " & vbLf,
                             Rozpocznij(Okno)(0))

                Okno.RadioButton2.Checked = True
                Assert.True(Okno.GroupBox1.Enabled)
                Assert.False(Okno.Button_Wczytaj_VAT.Enabled)
                Okno.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub Anulowany_dialog_i_bledny_plik_nie_wczytuja_niczego()
        NaWatkuUI(
            Sub()
                Dim Okno = NowyForm1()
                ' Nothing in the queue cancels the file dialog, so no message appears and no rows
                ' load.
                Assert.Empty(Odpowiadaj(Sub() Okno.Button_Wczytaj_FA.PerformClick(), CType(Nothing, String)))
                Assert.Equal(0, Okno._DataTable_FA.Rows.Count)
                Assert.False(Okno.Button_Zapisz.Enabled)

                ' The copy next to the program can't be written where a folder has its name.
                Dim Kopia = Path.Combine(My.Application.Info.DirectoryPath, "plik1.txt")
                ' A folder named plik1.txt makes writing the copy fail, which gives one error
                ' message instead of the count and leaves the save button disabled.
                Directory.CreateDirectory(Kopia)
                Try
                    Dim Komunikaty = Odpowiadaj(Sub() Okno.Button_Wczytaj_FA.PerformClick(), Plik({FA("6260181591", "A", "FV/1")}))
                    Assert.Single(Komunikaty)
                    Assert.DoesNotContain("Wczytano", Komunikaty(0))
                    Assert.False(Okno.Button_Zapisz.Enabled)
                Finally
                    ' The folder is deleted recursively, so later loads can write their copy
                    ' again.
                    Directory.Delete(Kopia, True)
                End Try
                Okno.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub Plik_Windows1250_z_ustawieniem_Windows1250_zachowuje_polskie_litery()
        NaWatkuUI(
            Sub()
                Dim Okno = NowyForm1()
                ' The encoding setting is read when the file is loaded, so it can be restored
                ' right after loading and before the assert.
                JK_Rejestry.Rejestr_Zapisz("Kodowanie znaków <Windows-1250/UTF-8>", "Windows-1250")
                Try
                    ' The file is written in Windows-1250, so the Polish letters come back intact
                    ' only if the loader decodes it with the matching setting.
                    Odpowiadaj(Sub() Okno.Button_Wczytaj_FA.PerformClick(), Plik({FA("", "Źródło Gęś Żółć", "FV/1")}, Encoding.GetEncoding(1250)))
                Finally
                    JK_Rejestry.Rejestr_Zapisz("Kodowanie znaków <Windows-1250/UTF-8>", "UTF-8")
                End Try
                Assert.Equal("Źródło Gęś Żółć", Okno._DataTable_FA.Rows(0)(9))
                Okno.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub Pole_brakujace_w_wierszu_jest_puste_a_nie_przesuniete()
        NaWatkuUI(
            Sub()
                Dim Okno = NowyForm1()
                ' The first row has an empty field 1 and X in field 2; the second row ends after
                ' field 1.
                Odpowiadaj(Sub() Okno.Button_Wczytaj_V7.PerformClick(), Plik({"V||X", "V|Y"}))
                Assert.Equal("", Okno._DataTable_V7.Rows(0)(1))
                Assert.Equal("X", Okno._DataTable_V7.Rows(0)(2))
                ' A field missing at the end of a row is DBNull, while an empty field inside a row
                ' is an empty string; neither is filled from a neighbouring field.
                Assert.Equal(DBNull.Value, Okno._DataTable_V7.Rows(1)(2))
                ' The table has 100 columns, although its longest row has only three fields.
                Assert.Equal(100, Okno._DataTable_V7.Columns.Count)
                Okno.Close()
            End Sub)
    End Sub
End Class
