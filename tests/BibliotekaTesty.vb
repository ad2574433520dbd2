Imports JK_Bibliotekax_4

Public Class BibliotekaTesty
    <Fact>
    Public Sub Ustawienia_pokazuja_domyslne_i_zapisuja_to_co_program_potem_czyta()
        NaWatkuUI(
            Sub()
                Dim Okno = NowyForm1()
                Okno.TSL_Opcje.PerformClick()
                ' Each option control carries a Tag whose Opis is the setting's name, so the
                ' dictionary reaches a field by the same key the registry uses; two controls with
                ' the same Opis would make ToDictionary throw.
                Dim Pola = Okno._Form_Opcje.TableLayoutPanel_Opcje.Controls.OfType(Of Control).Where(Function(c) c.Tag IsNot Nothing).ToDictionary(Function(c) CStr(c.Tag.Opis))

                Assert.True(Okno._Form_Opcje.Visible)
                ' NowyForm1 writes the password encoded with JK_Kr, but the options window shows
                ' it decoded as tajne, next to the default NIP and UTF-8.
                Assert.Equal("9999999991", Pola("Podaj NIP dla którego należy użyć kontrahenta !NIEOKREŚLONY!").Text)
                ' The encoding setting is a ComboBox that offers exactly these two values in this
                ' order.
                Dim Lista = Assert.IsType(Of ComboBox)(Pola("Kodowanie znaków <Windows-1250/UTF-8>"))
                Assert.Equal({"Windows-1250", "UTF-8"}, Lista.Items.Cast(Of String))
                Assert.Equal("UTF-8", Lista.Text)
                Assert.Equal("tajne", Pola("Nakladka_Haslo").Text)

                Pola("Podaj NIP dla którego należy użyć kontrahenta !NIEOKREŚLONY!").Text = "1111111111"
                Pola("Nakladka_Haslo").Text = "nowe hasło"
                ' Saving writes every field back to the registry and hides the options window,
                ' which the asserts below check.
                Okno._Form_Opcje.Button_Zapisz.PerformClick()
                Try
                    Assert.False(Okno._Form_Opcje.Visible)
                    Assert.Equal("1111111111", JK_Rejestry.Rejestr_Odczytaj("Podaj NIP dla którego należy użyć kontrahenta !NIEOKREŚLONY!"))
                    ' The password is stored encoded, and the login reads it through JK_Kr.
                    Assert.NotEqual("nowe hasło", JK_Rejestry.Rejestr_Odczytaj("Nakladka_Haslo"))
                    Assert.Equal("nowe hasło", JK_Kr(JK_Rejestry.Rejestr_Odczytaj("Nakladka_Haslo")))

                    ' After a restart the import books that NIP to !NIEOKREŚLONY!.
                    Okno.Close()
                    ' The new window reads the saved NIP, so 1111111111 is booked to
                    ' !NIEOKREŚLONY! instead of getting its own counterparty.
                    Okno = NowyForm1()
                    Dim Wynik = Importuj(Okno, Plik({FA("1111111111", "Detal", "FV/1/OPC", "10", "2,3")}), Plik({V7("X", "")}))
                    Assert.Contains("dokument FV/1/OPC, daty 2024-03-15 2024-03-15 2024-03-15, kontrahent !NIEOKREŚLONY!,", Wynik(0))
                Finally
                    ' Restores the default NIP so that other tests booking 9999999991 to
                    ' !NIEOKREŚLONY! still work; the password needs no restore because NowyForm1
                    ' writes it again.
                    JK_Rejestry.Rejestr_Zapisz("Podaj NIP dla którego należy użyć kontrahenta !NIEOKREŚLONY!", "9999999991")
                End Try
                Okno.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub Przedrostek_statusu_ustala_kolor_i_nie_jest_pokazany()
        NaWatkuUI(
            Sub()
                JK_Powiedz(True)
                ' The first two characters pick the colour and are not shown: #C gives red and #P
                ' blue. The colour covers the whole added text, including the part after the |
                ' that becomes a line break.
                Form_Status_Dodaj_Opis("#CBłąd|druga linia")
                Form_Status_Dodaj_Opis("#PKontrahent")
                Form_Status_Dodaj_Opis("zwykła")
                Dim Opis = _Form_Status.RichTextBox_Opis

                ' The trailing empty entry shows that each added description ends with a line
                ' break.
                Assert.Equal({"Błąd", "druga linia", "Kontrahent", "zwykła", ""}, Opis.Text.Replace(vbCr, "").Split(vbLf))
                Opis.Select(Opis.Text.IndexOf("druga"), 5)
                Assert.Equal(Color.Red.ToArgb, Opis.SelectionColor.ToArgb)
                Opis.Select(Opis.Text.IndexOf("Kontrahent"), 5)
                Assert.Equal(Color.Blue.ToArgb, Opis.SelectionColor.ToArgb)
                Opis.Select(Opis.Text.IndexOf("zwykła"), 5)
                Assert.Equal(Color.Black.ToArgb, Opis.SelectionColor.ToArgb)
            End Sub)
    End Sub
End Class
