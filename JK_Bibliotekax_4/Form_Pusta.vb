''' <summary>
''' The base form of the program's windows: status strips at the top and bottom, and the settings
''' (_Form_Opcje), which "Ustawienia" in the top strip opens.
''' </summary>
Public Class Form_Pusta
    Inherits Form
    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .Visible = False}
    Public SS_Dolny As New StatusStrip With {.Visible = False}
    Public TSL_Status As New ToolStripStatusLabel With {.Spring = True}
    Public TSL_Opcje As New ToolStripStatusLabel With {.Text = "Ustawienia", .IsLink = True}
    Public _Form_Opcje As New Form_Opcje With {.Visible = False}
    Public MyApp_Par_Dodatkowe As New JK_Struktury.MyApp_Par_Dodatkowe_Class

    Public Sub New()
        SS_Gorny.Items.Add(TSL_Opcje)
        SS_Dolny.Items.Add(TSL_Status)
        Controls.AddRange({_Form_Opcje, SS_Gorny, SS_Dolny})
        AddHandler TSL_Opcje.Click, Sub() _Form_Opcje.Pokaz()

        ' The settings that the login and Ustal_Connection read.
        MyApp_Par_Dodatkowe.AddNew(False, "Nakladka_Operator", "", "Operator programu księgowego")
        MyApp_Par_Dodatkowe.AddNew(True, "Nakladka_Haslo", "", "Hasło operatora")
        MyApp_Par_Dodatkowe.AddNew(False, "Serwer_Baza_Akronim", "", "Firma")
        MyApp_Par_Dodatkowe.AddNew(False, "Sciezka_Optima", "", "Folder programu księgowego")
        MyApp_Par_Dodatkowe.AddNew(False, "Serwer_HASP", "", "Serwer klucza")
        MyApp_Par_Dodatkowe.AddNew(False, "Serwer", "", "Serwer SQL")
        MyApp_Par_Dodatkowe.AddNew(False, "Serwer_Integrated_Security", "Tak", "", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow._LISTA_WYBORU, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew(False, "Serwer_User", "", "Użytkownik SQL")
        MyApp_Par_Dodatkowe.AddNew(False, "Serwer_Haslo", "", "Hasło użytkownika SQL")
    End Sub
End Class
