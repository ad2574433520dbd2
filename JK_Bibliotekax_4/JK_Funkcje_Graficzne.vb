Public Module JK_Funkcje_Graficzne
    ''' <summary>
    ''' The buttons of the control and of its children show the border colour that the designer
    ''' set (FlatAppearance.BorderColor) while the mouse is over them.
    ''' </summary>
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(ByVal _Kontrolka As Control)
        For Each _Element As Control In _Kontrolka.Controls
            If TypeOf _Element Is Button Then
                AddHandler _Element.MouseEnter, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Flat
                AddHandler _Element.MouseLeave, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Standard
            End If
            JK_Dodaj_Handler_MouseEnter_Leave(_Element)
        Next
    End Sub
End Module
