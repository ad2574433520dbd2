''' <summary>
''' The settings of a Form_Pusta: each registered setting with its current value, the list ones as
''' lists. "Zapisz" writes them with JK_Rejestry.
''' </summary>
Public Class Form_Opcje
    Inherits UserControl
    ''' <summary>
    ''' Two equal columns hold the description and then the field, so each pair that Pokaz adds
    ''' fills one row.
    ''' </summary>
    Public TableLayoutPanel_Opcje As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True, .BackColor = SystemColors.Control}
    Public Button_Zapisz As New Button With {.Text = "Zapisz", .Dock = DockStyle.Bottom}
    Public Button_Zamknij As New Button With {.Text = "Zamknij", .Dock = DockStyle.Bottom}
    Private ReadOnly Podpowiedzi As New ToolTip

    Public Sub New()
        TableLayoutPanel_Opcje.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        TableLayoutPanel_Opcje.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        Controls.AddRange({TableLayoutPanel_Opcje, Button_Zapisz, Button_Zamknij})
        AddHandler Button_Zapisz.Click, AddressOf Zapisz
        AddHandler Button_Zamknij.Click, Sub() Visible = False
    End Sub

    ''' <summary>
    ''' Rebuilds the rows on every call, so each field shows the value its setting reads from the
    ''' registry now. The control must sit on a Form_Pusta, because this reads that form's settings
    ''' list.
    ''' </summary>
    Public Sub Pokaz()
        TableLayoutPanel_Opcje.Controls.Clear()
        For Each _Par In CType(FindForm(), Form_Pusta).MyApp_Par_Dodatkowe
            Dim _Pole As Control
            If _Par.Typ = JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow._LISTA_WYBORU Then
                Dim _Lista As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                _Lista.Items.AddRange(_Par.Lista)
                _Lista.SelectedItem = _Par.Wartosc
                _Pole = _Lista
            Else
                _Pole = New TextBox With {.Text = _Par.Wartosc}
            End If
            ' The Tag marks a field for Zapisz and names its setting; the labels have no Tag, so
            ' Zapisz skips them.
            _Pole.Tag = _Par
            _Pole.Dock = DockStyle.Fill
            Podpowiedzi.SetToolTip(_Pole, _Par.Podpowiedz)
            TableLayoutPanel_Opcje.Controls.Add(New Label With {.Text = _Par.Opis, .AutoSize = True})
            TableLayoutPanel_Opcje.Controls.Add(_Pole)
        Next
        Dock = DockStyle.Fill
        Visible = True
        ' Docked to fill and brought to the front, the panel covers the rest of the form until it
        ' is hidden again.
        BringToFront()
    End Sub

    Private Sub Zapisz()
        For Each _Pole As Control In TableLayoutPanel_Opcje.Controls
            ' Assigning Wartosc writes the field's text to the registry at once through the
            ' property's setter, which encodes the value first for a Szyfrowany setting.
            If TypeOf _Pole.Tag Is JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy Then _Pole.Tag.Wartosc = _Pole.Text
        Next
        Visible = False
    End Sub
End Class
