''' <summary>
''' Logs in to the CDNBase application using an operator, password and database read from the
''' registry, and logs out again. It also supplies a counterparty (kontrahent) object, either a new
''' record built from a NIP and address or the shared "!NIEOKREŚLONY!" record.
''' JK_CDN_LogowanieAutomatyczne must succeed first: the counterparty functions open sessions from
''' JK_OPT_Login. The unspecified record is fetched once, cached in JK_OPT_Nieokreslony and
''' overwritten with new data on each use. Wylogowanie clears the login, the cache and the
''' application object; a later login creates a new application.
''' </summary>
Module Module_OPT_LogowanieAutomatyczne

    ''' <summary>
    ''' Replaced by a new instance on every login and set to Nothing by Wylogowanie.
    ''' </summary>
    Public JK_OPT_Application As New CDNBase.Application

    Public JK_OPT_Sesja
    ''' <summary>
    ''' Holds the login result; both counterparty functions call CreateSession on it, so they need a
    ''' successful login first.
    ''' </summary>
    Public JK_OPT_Login
    ''' <summary>
    ''' Loaded on first use and then reused until Wylogowanie clears it with the login.
    ''' </summary>
    Public JK_OPT_Nieokreslony = Nothing


    ''' <summary>
    ''' Returns True only if no exception occurs and HASPErrorDesc is blank after login; otherwise
    ''' it returns False and writes the reason to the status form. The combo box is read only when
    ''' the licence number is above 1 and may be Nothing.
    ''' </summary>
    Public Function JK_CDN_LogowanieAutomatyczne(ByVal _Moduly As String, ByVal _ComboBox_Bazy_Wielofirmowosc As System.Windows.Forms.ComboBox) As Boolean
        'Logowanie

        Dim _Czy_Poprawnie_Zalogowano As Boolean = False

        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("Rozpoczynam logowanie do Optimy...")

        Try 'Logowanie do optimy wg ustawień operatora
            Dim LoginOperatora As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Nakladka_Operator")
            Dim HasloOperatora As String = JK_Bibliotekax_4.JK_Kr(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Nakladka_Haslo"))

            Dim BazaOperatora As String = ""
            If JK_Bibliotekax_4._Licencja_WersjaNr > 1 Then 'More
                If Not IsNothing(_ComboBox_Bazy_Wielofirmowosc) Then 'do formularza przekazano combobox z bazami
                    ' The database is the text before the first ";", e.g. "FIRMA1;opis" gives
                    ' "FIRMA1"; empty combo text gives "". In the other branches "CDN_Firma"
                    ' becomes "Firma".
                    Dim TablicaBazaOperator() As String = _ComboBox_Bazy_Wielofirmowosc.Text.Split(";")
                    BazaOperatora = TablicaBazaOperator(0)
                Else 'formularz nie przekazał combo z baza
                    BazaOperatora = Replace(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Serwer_Baza_Akronim"), "CDN_", "")
                End If
            Else
                'ma być więcej jak jedna dlatego zdjęcie prefiksu CDN_
                BazaOperatora = Replace(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Serwer_Baza_Akronim"), "CDN_", "")
            End If

            'ustawienie odpowiedniej ścieżki
            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj_Sciezka_Optima()
            ' The working directory is set to the registry path before the new Application object
            ' is created below.
            Environment.CurrentDirectory = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj_Sciezka_Optima()
            My.Computer.FileSystem.CurrentDirectory = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj_Sciezka_Optima()
            'Utworzenie app i login
            JK_OPT_Application = New CDNBase.Application

            ' The HASP server line is applied only when the key exists and is not blank after
            ' trimming.
            If JK_Bibliotekax_4.JK_Rejestry.Rejestr_Czy_jest("Serwer_HASP") Then
                Dim Serwer_HASP As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Serwer_HASP").ToString.Trim
                If Serwer_HASP <> "" Then
                    JK_OPT_Application.HASPServerCommandLine = Serwer_HASP
                End If
            End If
            'Moduły
            If Not JK_Bibliotekax_4.JK_Rejestry.Rejestr_Czy_jest("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>") Then
                If _Moduly.Trim <> "" Then
                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", _Moduly)
                Else
                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", "")
                End If
            End If
            Try
                If JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>").ToString.Trim <> "" Then
                    ' Only the whole string is trimmed and upper-cased, so "kb;ha+; kp" gives
                    ' "KB", "HA+" and " KP"; " KP" matches no case. Unknown tokens are ignored.
                    Dim TablicaModulow() As String = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>").ToString.Trim.ToUpper.Split(";")

                    Dim KP As Boolean = False
                    Dim KH As Boolean = False
                    Dim ST As Boolean = False
                    Dim FA As Boolean = False
                    Dim MAG As Boolean = False
                    Dim PK As Boolean = False
                    Dim PK_plus As Boolean = False
                    Dim ANL As Boolean = False
                    Dim CRM As Boolean = False
                    Dim CRM_plus As Boolean = False
                    Dim KH_plus As Boolean = False
                    Dim DET As Boolean = False
                    Dim BIU As Boolean = False
                    Dim SRW As Boolean = False
                    Dim OBD As Boolean = False
                    Dim KB As Boolean = False
                    Dim KB_plus As Boolean = False
                    Dim HA_plus As Boolean = False
                    For Each PozycjaModulu As String In TablicaModulow
                        Select Case PozycjaModulu
                            Case "KP"
                                KP = True
                            Case "KH"
                                KH = True
                            Case "ST"
                                ST = True
                            Case "FA"
                                FA = True
                            ' "MAG" and "HA" both set the same flag.
                            Case "MAG", "HA"
                                MAG = True
                            Case "PK"
                                PK = True
                            Case "PK+"
                                PK_plus = True
                            Case "ANL"
                                ANL = True
                            Case "CRM"
                                CRM = True
                            Case "CRM+"
                                CRM_plus = True
                            Case "KH+"
                                KH_plus = True
                            Case "DET"
                                DET = True
                            Case "BIU"
                                BIU = True
                            Case "SRW"
                                SRW = True
                            Case "OBD"
                                OBD = True
                            Case "KB"
                                KB = True
                            Case "KB+"
                                KB_plus = True
                            Case "HA+"
                                HA_plus = True
                        End Select
                    Next
                    ' The flags are passed by position in an order different from their
                    ' declarations, so any change must keep this order.
                    JK_OPT_Login = JK_OPT_Application.Login(LoginOperatora, HasloOperatora, BazaOperatora, KP, KH, KH_plus, ST, FA, MAG, PK, PK_plus, CRM, ANL, DET, BIU, SRW, OBD, KB, KB_plus, HA_plus, CRM_plus)
                Else
                    JK_OPT_Login = JK_OPT_Application.Login(LoginOperatora, HasloOperatora, BazaOperatora)
                End If
            Catch ex As Exception
                ' A failed login with module flags is reported and retried once without them; if
                ' the retry also fails, the outer handler reports it.
                If Not IsNothing(ex.InnerException) Then
                    JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message)
                Else
                    JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message)
                End If

                JK_OPT_Login = JK_OPT_Application.Login(LoginOperatora, HasloOperatora, BazaOperatora)
            End Try
            ' A HASP error returns False, even though JK_OPT_Login has already been assigned.
            If JK_OPT_Application.HASPErrorDesc.Trim <> "" Then
                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CHASPError (sprawdź w konfiguracji aplikacji ustawienia wymaganych modułów): " & JK_OPT_Application.HASPErrorDesc.Trim)
                Exit Function
            End If

            _Czy_Poprawnie_Zalogowano = True

            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("Logowanie do Optimy poprawne.")
        Catch ex As Exception

            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy! " & vbNewLine & ex.Message)
        End Try


        Return _Czy_Poprawnie_Zalogowano

    End Function
    ''' <summary>
    ''' Clears the login and the cached counterparty before unlocking and dropping the application.
    ''' Every exception is swallowed without a message; a second call fails on the Nothing
    ''' application and is silently ignored.
    ''' </summary>
    Public Sub Wylogowanie()
        Try
            JK_OPT_Login = Nothing
            JK_OPT_Nieokreslony = Nothing
            JK_OPT_Application.UnlockApp()
            JK_OPT_Application = Nothing
            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("Wylogowano z Optimy.")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the same cached object on every call, so a reference returned earlier shows the
    ''' newest data. The record is looked up once in its own session, and nothing here calls Save.
    ''' </summary>
    Public Function JK_OPT_Uzyj_KNT_Nieokreslony(ByVal _czy_Dodatkowe As Boolean, ByVal _Dodatkowe As String, ByVal _NIP As String, ByVal _Nazwa As String, ByVal _KodPocztowy As String, ByVal _Miasto As String, ByVal _Ulica As String)
        If IsNothing(JK_OPT_Nieokreslony) Then
            Dim SesjaRobocza = JK_OPT_Login.CreateSession
            JK_OPT_Nieokreslony = SesjaRobocza.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")
        End If
        Dim NowyKontrahent As Object
        NowyKontrahent = JK_OPT_Nieokreslony
        ' Spaces and hyphens are removed, e.g. "123-456-78 90" becomes "1234567890".
        NowyKontrahent.NipE = _NIP.Replace(" ", "").Replace("-", "").Trim
        ' The name is split into 50-character parts: for a 120-character name, Nazwa1 gets 1–50,
        ' Nazwa2 51–100 and Nazwa3 101–120; Mid returns "" past the end, and characters after 150
        ' are dropped.
        NowyKontrahent.Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
        NowyKontrahent.Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
        NowyKontrahent.Nazwa3 = Mid(_Nazwa.Trim, 101, 50)
        ' Only one address group is written, so fields from the other group keep the values set by
        ' an earlier call.
        If _czy_Dodatkowe Then
            NowyKontrahent.Adres.Dodatkowe = _Dodatkowe.Trim
        Else
            NowyKontrahent.Adres.Ulica = _Ulica.Trim
            NowyKontrahent.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
            NowyKontrahent.Adres.Miasto = _Miasto.Trim
        End If
        Return NowyKontrahent


    End Function


    ''' <summary>
    ''' Uses the unspecified record when asked, when the cleaned NIP is empty, when SprawdzNIP
    ''' returns 0, or when any step of adding the record throws. Otherwise it saves a new record
    ''' with the NIP as Akronim.
    ''' </summary>
    Public Function JK_OPT_Dodaj_KNT(ByVal _czy_Nieokreslony As Boolean, ByVal _czy_Dodatkowe As Boolean, ByVal _Dodatkowe As String, ByVal _NIP As String, ByVal _Nazwa As String, ByVal _KodPocztowy As String, ByVal _Miasto As String, ByVal _Ulica As String)

        Dim NowyKontrahent As Object

        If _czy_Nieokreslony Then
            JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!")
            NowyKontrahent = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
        Else
            'dodawanie kontrahenta do bdd
            'bez sprawdzenia czy npwy nie istnieje w bazie
            'bez wartości domyślnych !!

            Dim _NIP_Kontrahenta_Bez_Separatorow As String
            _NIP_Kontrahenta_Bez_Separatorow = _NIP.Replace(" ", "").Replace("-", "").Trim
            If _NIP_Kontrahenta_Bez_Separatorow <> "" Then


                Try   'dodawanie nowego kontrahenta
                    'sesja masterow
                    Dim SesjaMaster = JK_OPT_Login.CreateSession
                    Dim ObiektKontrahenta = SesjaMaster.CreateObject("CDN.Kontrahenci")
                    NowyKontrahent = ObiektKontrahenta.addNew
                    ' SprawdzNIP is called on the new unsaved record, and its result decides
                    ' whether anything is saved.
                    If NowyKontrahent.NumerNIP.SprawdzNIP("", _NIP_Kontrahenta_Bez_Separatorow) = 0 Then 'NIP jest niepoprawny (wartość domyślna)
                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBłędny NIP: " & _NIP_Kontrahenta_Bez_Separatorow & " !|Akronimem kontrahenta będzie: !NIEOKREŚLONY!")
                        _NIP_Kontrahenta_Bez_Separatorow = ""
                        ' The fallback receives the original _NIP, not the variable cleared above.
                        NowyKontrahent = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)

                    Else
                        NowyKontrahent.Akronim = _NIP_Kontrahenta_Bez_Separatorow
                        NowyKontrahent.NipE = _NIP_Kontrahenta_Bez_Separatorow
                        NowyKontrahent.Finalny = 0
                        NowyKontrahent.Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
                        NowyKontrahent.Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
                        NowyKontrahent.Nazwa3 = Mid(_Nazwa.Trim, 101, 50)

                        If _czy_Dodatkowe Then
                            NowyKontrahent.Adres.Dodatkowe = _Dodatkowe.Trim
                        Else
                            NowyKontrahent.Adres.Ulica = _Ulica.Trim
                            NowyKontrahent.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
                            NowyKontrahent.Adres.Miasto = _Miasto.Trim
                        End If

                        SesjaMaster.Save()

                        JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & _Nazwa.Trim & " , NIP: " & _NIP_Kontrahenta_Bez_Separatorow)

                        ' The saved record is fetched again from the same session by Knt_Kod;
                        ' apostrophes are doubled, so the akronim O'X becomes 'O''X'.
                        NowyKontrahent = SesjaMaster.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & CStr(NowyKontrahent.Akronim).Replace("'", "''") & "'")

                    End If


                Catch ex As Exception
                    ' Any exception here, including one thrown after Save, returns the unspecified
                    ' record instead; a record saved before the failure stays in the database.
                    JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & _Nazwa.Trim & " , NIP: " & _NIP_Kontrahenta_Bez_Separatorow & "|Użyję kontrahenta: !NIEOKREŚLONY!")
                    NowyKontrahent = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
                End Try
            Else
                JK_Bibliotekax_4.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (brak NIP-u): " & _Nazwa.Trim & "|Użyję kontrahenta: !NIEOKREŚLONY!")
                NowyKontrahent = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica)
            End If



        End If

        ' The result is untyped, either a COM record from a session or the shared cached record.
        Return NowyKontrahent
    End Function


End Module
