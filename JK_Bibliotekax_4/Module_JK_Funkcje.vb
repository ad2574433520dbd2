Imports System.Text

Public Module Module_JK_Funkcje
    Public _Serwer As String = ""
    Public _Serwer_Integrated_Security As Boolean = True
    Public _Serwer_User As String = ""
    Public _Serwer_Haslo As String = ""
    Public _Wspolpraca_Z_Optima As Boolean = False
    Public _Sprawdzac_Wersje As Boolean = False

    Public Enum _Tlo
        _Tlo_brak
        _Tlo_Niebieskie
    End Enum

    Public Enum _Ikona
        _Information
        _Error
    End Enum

    ''' <summary>
    ''' Reads the server settings and sets _Form.Tag to True when the program may go on. The
    ''' cooperation flag and the module list are those of the program's login; no server is asked
    ''' here.
    ''' </summary>
    Public Sub Ustal_Connection(ByVal _Form As Form, ByVal _Czy_Optima As Boolean, ByVal _Moduly As String, ByVal _Czy_Komunikat As Boolean)
        Try
            _Serwer = JK_Rejestry.Rejestr_Odczytaj("Serwer").Trim
            _Serwer_Integrated_Security = JK_Rejestry.Rejestr_Odczytaj("Serwer_Integrated_Security").Trim.ToUpper <> "NIE"
            _Serwer_User = JK_Rejestry.Rejestr_Odczytaj("Serwer_User").Trim
            _Serwer_Haslo = JK_Rejestry.Rejestr_Odczytaj("Serwer_Haslo").Trim
            _Form.Tag = True
        Catch ex As Exception
            If _Czy_Komunikat Then JK_Komunikat(_Tlo._Tlo_Niebieskie, _Ikona._Error, "Błąd odczytu ustawień!", ex.Message)
            _Form.Tag = False
        End Try
    End Sub

    ''' <summary>
    ''' Fills the form's ComboBox_Bazy_Wielofirmowosc with the configured company, the one company
    ''' of licence version 1.
    ''' </summary>
    Public Sub JK_OPT_Wielofirmowosc(ByVal _Form As Object)
        Dim _ComboBox As ComboBox = _Form.ComboBox_Bazy_Wielofirmowosc
        _ComboBox.Items.Clear()
        _ComboBox.Items.Add(JK_Rejestry.Rejestr_Odczytaj("Serwer_Baza_Akronim").Trim)
        _ComboBox.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The text, ending in _Znak.
    ''' </summary>
    Public Function JK_LastChar(ByVal _Tekst As String, ByVal _Znak As String) As String
        If _Tekst.EndsWith(_Znak) Then Return _Tekst
        Return _Tekst & _Znak
    End Function

    ''' <summary>
    ''' A stored value in a plain reversible encoding, Base64 of its UTF-8 bytes: JK_Kr(text, True)
    ''' encodes and JK_Kr(text) decodes.
    ''' </summary>
    Public Function JK_Kr(ByVal _Tekst As String, Optional ByVal _Czy_Koduj As Boolean = False) As String
        If _Czy_Koduj Then Return Convert.ToBase64String(Encoding.UTF8.GetBytes(_Tekst))
        Return Encoding.UTF8.GetString(Convert.FromBase64String(_Tekst))
    End Function

    ''' <summary>
    ''' A message to the user; "|" breaks the line.
    ''' </summary>
    Public Sub JK_Komunikat(ByVal _Tlo_Okna As _Tlo, ByVal _Ikona_Okna As _Ikona, ByVal _Tytul As String, ByVal _Tresc As String)
        Using _Okno As New Form_Komunikat
            _Okno.Text = _Tytul
            _Okno.Label_Tresc.Text = _Tresc.Replace("|", vbCrLf)
            If _Tlo_Okna = _Tlo._Tlo_Niebieskie Then _Okno.BackColor = Color.LightSteelBlue
            _Okno.PictureBox_Ikona.Image = If(_Ikona_Okna = _Ikona._Error, SystemIcons.Error, SystemIcons.Information).ToBitmap
            _Okno.ShowDialog()
        End Using
    End Sub

    Public Sub JK_Progres_Pokaz_Center_Form(ByVal _Form As Form, ByVal _Progres As JK_Progress)
        _Progres.StartPosition = FormStartPosition.Manual
        _Progres.Location = New Point(_Form.Left + (_Form.Width - _Progres.Width) \ 2, _Form.Top + (_Form.Height - _Progres.Height) \ 2)
        _Progres.Show()
        _Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(ByVal _Progres As JK_Progress)
        _Progres.Hide()
    End Sub

    ''' <summary>
    ''' Does nothing: the place for a breakpoint in the Catch blocks.
    ''' </summary>
    Public Sub oo()
    End Sub
End Module
