Public Module Module_JK_Tabele
    ''' <summary>
    ''' The command that runs the program's SQL on the chosen company's database.
    ''' </summary>
    Public Tabela_WykonajPolecenie_Baza_Command As SqlClient.SqlCommand
End Module
