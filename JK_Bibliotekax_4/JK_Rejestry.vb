Imports Microsoft.Win32

''' <summary>
''' The program's settings, kept in the current user's registry key of the program.
''' </summary>
Public Module JK_Rejestry
    Private Function Klucz() As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\" & Application.ProductName)
    End Function

    ''' <summary>
    ''' A missing key reads as an empty string.
    ''' </summary>
    Public Function Rejestr_Odczytaj(ByVal _Nazwa As String) As String
        Using _Klucz = Klucz()
            Return _Klucz.GetValue(_Nazwa, "").ToString
        End Using
    End Function

    ''' <summary>
    ''' A failed write is shown to the user unless _Czy_Komunikat is False.
    ''' </summary>
    Public Sub Rejestr_Zapisz(ByVal _Nazwa As String, ByVal _Wartosc As String, Optional ByVal _Czy_Komunikat As Boolean = True)
        Try
            Using _Klucz = Klucz()
                _Klucz.SetValue(_Nazwa, _Wartosc)
            End Using
        Catch ex As Exception
            If _Czy_Komunikat Then JK_Komunikat(_Tlo._Tlo_Niebieskie, _Ikona._Error, "Błąd zapisu ustawień!", ex.Message)
        End Try
    End Sub

    Public Function Rejestr_Czy_jest(ByVal _Nazwa As String) As Boolean
        Using _Klucz = Klucz()
            Return _Klucz.GetValue(_Nazwa) IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' The accounting program's folder.
    ''' </summary>
    Public Function Rejestr_Odczytaj_Sciezka_Optima() As String
        Return Rejestr_Odczytaj("Sciezka_Optima").Trim
    End Function
End Module
