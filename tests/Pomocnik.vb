Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Text
Imports System.Threading
Imports JK_Bibliotekax_4

''' <summary>
''' Runs the tests on one window thread, as the program runs, and answers the program's windows.
''' </summary>
Public Module Pomocnik
    Private Watek As Control

    Public Sub NaWatkuUI(ByVal Akcja As Action)
        If Watek Is Nothing Then
            Dim Gotowe As New ManualResetEvent(False)
            Dim t As New Thread(Sub()
                                    Watek = New Control
                                    Dim Uchwyt = Watek.Handle
                                    Gotowe.Set()
                                    Application.Run()
                                End Sub) With {.IsBackground = True}
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            Gotowe.WaitOne()
        End If
        Dim Blad As Exception = Nothing
        Watek.Invoke(Sub()
                         Try
                             Akcja()
                         Catch ex As Exception
                             Blad = ex
                         End Try
                     End Sub)
        If Blad IsNot Nothing Then ExceptionDispatchInfo.Capture(Blad).Throw()
    End Sub

    ''' <summary>
    ''' The settings of a first run, then the main window as the program opens it.
    ''' </summary>
    Public Function NowyForm1(Optional ByVal Operator_ As String = "ADMIN") As Form1
        JK_Rejestry.Rejestr_Zapisz("Nakladka_Operator", Operator_)
        JK_Rejestry.Rejestr_Zapisz("Nakladka_Haslo", JK_Kr("tajne", True))
        JK_Rejestry.Rejestr_Zapisz("Serwer_Baza_Akronim", "CDN_Firma")
        JK_Rejestry.Rejestr_Zapisz("Sciezka_Optima", Path.GetTempPath)
        Dim Okno As New Form1
        Okno.Show()
        Return Okno
    End Function

    Private Function Pole(ByVal Obiekt As Object, ByVal Typ As Type, ByVal Nazwa As String) As Object
        Return Typ.GetField(Nazwa, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Obiekt)
    End Function

    ''' <summary>
    ''' Runs the action while a user answers its windows: each file dialog gets the next file
    ''' (Nothing cancels it), and each message is read and closed. Returns the messages.
    ''' </summary>
    Public Function Odpowiadaj(ByVal Akcja As Action, ParamArray Pliki() As String) As List(Of String)
        Dim Komunikaty As New List(Of String)
        Dim Kolejka As New Queue(Of String)(Pliki)
        Dim Zegar As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler Zegar.Tick,
            Sub()
                For Each Okno As Form In Application.OpenForms.Cast(Of Form).ToList
                    If TypeOf Okno Is Form_Komunikat AndAlso Okno.Visible Then
                        Komunikaty.Add(CType(Okno, Form_Komunikat).Label_Tresc.Text)
                        CType(Okno, Form_Komunikat).Button_OK.PerformClick()
                    ElseIf Okno.GetType.Name = "DialogForm" AndAlso Okno.Visible Then
                        Dim Dialog = Pole(Okno, Okno.GetType, "owner")
                        Dim Plik = Kolejka.Dequeue
                        If Plik Is Nothing Then
                            CType(Pole(Dialog, GetType(FileDialog), "cancelButton"), Button).PerformClick()
                        Else
                            CType(Pole(Dialog, GetType(FileDialog), "fileNameComboBox"), ComboBox).Text = Plik
                            CType(Pole(Dialog, GetType(FileDialog), "openSaveButton"), Button).PerformClick()
                        End If
                    End If
                Next
            End Sub
        Zegar.Start()
        Try
            Akcja()
        Finally
            Zegar.Dispose()
        End Try
        Return Komunikaty
    End Function

    ''' <summary>
    ''' A file of the given lines in a new folder.
    ''' </summary>
    Public Function Plik(ByVal Linie As IEnumerable(Of String), Optional ByVal Kodowanie As Encoding = Nothing) As String
        Dim Sciezka = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Directory.CreateDirectory(Sciezka)
        Sciezka = Path.Combine(Sciezka, "jpk.txt")
        File.WriteAllLines(Sciezka, Linie, If(Kodowanie, New UTF8Encoding(False)))
        Return Sciezka
    End Function

    ''' <summary>
    ''' A JPK FA row as Dodaj_Vat_new reads it: date in 7, document in 8, name in 9, street in 10,
    ''' NIP in 16, 23 % net and VAT in 18 and 19, 8 % in 21 and 22, exempt net in 31.
    ''' </summary>
    Public Function FA(ByVal Nip As String, ByVal Nazwa As String, ByVal Dokument As String, Optional ByVal Netto23 As String = "", Optional ByVal Vat23 As String = "",
                       Optional ByVal Netto8 As String = "", Optional ByVal Vat8 As String = "", Optional ByVal NettoZW As String = "") As String
        Dim Pola(31) As String
        Pola(0) = "F"
        Pola(7) = "2024-03-15"
        Pola(8) = Dokument
        Pola(9) = Nazwa
        Pola(10) = "ul. Długa 1"
        Pola(16) = Nip
        Pola(18) = Netto23
        Pola(19) = Vat23
        Pola(21) = Netto8
        Pola(22) = Vat8
        Pola(31) = NettoZW
        Return String.Join("|", Pola)
    End Function

    ''' <summary>
    ''' A JPK V7 row: document in 10, document type in 13, and a mark in each given column of 14 to 40.
    ''' </summary>
    Public Function V7(ByVal Dokument As String, ByVal TypDokumentu As String, ParamArray Znaczniki() As Integer) As String
        Dim Pola(40) As String
        Pola(0) = "V"
        Pola(10) = Dokument
        Pola(13) = TypDokumentu
        For Each Kolumna In Znaczniki
            Pola(Kolumna) = "1"
        Next
        Return String.Join("|", Pola)
    End Function

    ''' <summary>
    ''' Loads the FA and V7 files through their buttons, starts the import, and returns what the
    ''' accounting program stored (its standard output) and the status window's text.
    ''' </summary>
    Public Function Importuj(ByVal Okno As Form1, ByVal PlikFA As String, ByVal PlikV7 As String) As String()
        Odpowiadaj(Sub() Okno.Button_Wczytaj_FA.PerformClick(), PlikFA)
        Odpowiadaj(Sub() Okno.Button_Wczytaj_V7.PerformClick(), PlikV7)
        Return Rozpocznij(Okno)
    End Function

    ''' <summary>
    ''' Starts the import of what is loaded; returns as Importuj does.
    ''' </summary>
    Public Function Rozpocznij(ByVal Okno As Form1) As String()
        Dim Wyjscie As New StringWriter
        Dim Konsola = Console.Out
        Console.SetOut(Wyjscie)
        Try
            Okno.Button_Zapisz.PerformClick()
        Finally
            Console.SetOut(Konsola)
        End Try
        Return {Wyjscie.ToString, _Form_Status.RichTextBox_Opis.Text}
    End Function
End Module
