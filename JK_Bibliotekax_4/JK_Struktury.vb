Public Module JK_Struktury
    ''' <summary>
    ''' The settings that a form registers. The description of a setting is also its key in
    ''' JK_Rejestry, and a registered setting reads as its default until the user sets it.
    ''' </summary>
    Public Class MyApp_Par_Dodatkowe_Class
        Inherits List(Of Par_Dodatkowy)

        Public Class Par_Dodatkowy
            Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                _TEKST
                _LISTA_WYBORU
            End Enum

            ''' <summary>
            ''' Stored through JK_Kr, as the operator's password is.
            ''' </summary>
            Public Szyfrowany As Boolean
            Public Opis As String
            Public Podpowiedz As String
            Public Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow
            Public Lista() As String

            Public Property Wartosc As String
                Get
                    Dim _Tekst As String = JK_Rejestry.Rejestr_Odczytaj(Opis)
                    Return If(Szyfrowany, JK_Kr(_Tekst), _Tekst)
                End Get
                Set(value As String)
                    JK_Rejestry.Rejestr_Zapisz(Opis, If(Szyfrowany, JK_Kr(value, True), value))
                End Set
            End Property
        End Class

        Public Sub AddNew(ByVal _Szyfrowany As Boolean, ByVal _Opis As String, ByVal _Domyslna As String, Optional ByVal _Podpowiedz As String = "", Optional ByVal _Typ As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow = Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow._TEKST, Optional ByVal _Lista() As String = Nothing)
            Dim _Par As New Par_Dodatkowy With {.Szyfrowany = _Szyfrowany, .Opis = _Opis, .Podpowiedz = _Podpowiedz, .Typ = _Typ, .Lista = _Lista}
            Add(_Par)
            If Not JK_Rejestry.Rejestr_Czy_jest(_Opis) Then _Par.Wartosc = _Domyslna
        End Sub
    End Class
End Module
