''' <summary>
''' The licence of this copy. There is no licence key: the program runs as the demo with licence
''' version 1.
''' </summary>
Public Module Module_JK_Licencja
    Public _Czy_Wersja_Demo As Boolean = True
    Public ReadOnly _Licencja_WersjaNr As Integer = 1
End Module
