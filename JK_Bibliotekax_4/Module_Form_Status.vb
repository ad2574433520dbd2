''' <summary>
''' The status window, which shows the progress of login and import.
''' </summary>
Public Class Form_Status
    Inherits Form
    Public RichTextBox_Opis As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}

    Public Sub New()
        Text = "Status"
        ClientSize = New Size(560, 400)
        Controls.Add(RichTextBox_Opis)
    End Sub
End Class

Public Module Module_Form_Status
    Public _Form_Status As Form_Status

    ''' <summary>
    ''' Appends a line to the status window, which opens on first use. A leading "#C" (errors),
    ''' "#P" (counterparties), "#S" (steps) or "#Z" (payment forms) is not shown and sets the
    ''' line's colour; "|" breaks the line.
    ''' </summary>
    Public Sub Form_Status_Dodaj_Opis(ByVal _Opis As String)
        If _Form_Status Is Nothing OrElse _Form_Status.IsDisposed Then _Form_Status = New Form_Status
        If Not _Form_Status.Visible Then _Form_Status.Show()
        Dim _Kolor As Color = Color.Black
        Select Case Left(_Opis, 2)
            Case "#C"
                _Kolor = Color.Red
            Case "#P"
                _Kolor = Color.Blue
            Case "#S"
                _Kolor = Color.Green
            Case "#Z"
                _Kolor = Color.DarkOrange
        End Select
        If _Kolor <> Color.Black Then _Opis = Mid(_Opis, 3)
        With _Form_Status.RichTextBox_Opis
            .SelectionStart = .TextLength
            .SelectionColor = _Kolor
            .AppendText(_Opis.Replace("|", vbCrLf) & vbCrLf)
            .ScrollToCaret()
        End With
        _Form_Status.Refresh()
    End Sub

    ''' <summary>
    ''' Frames a run: True opens the status window empty for the run's lines and shows the wait
    ''' cursor; False restores the cursor and tells the user that the run has ended.
    ''' </summary>
    Public Sub JK_Powiedz(ByVal _Czy_Start As Boolean)
        If _Czy_Start Then
            If _Form_Status IsNot Nothing AndAlso Not _Form_Status.IsDisposed Then _Form_Status.RichTextBox_Opis.Clear()
            Cursor.Current = Cursors.WaitCursor
        Else
            Cursor.Current = Cursors.Default
            Form_Status_Dodaj_Opis("Zakończono.")
        End If
    End Sub
End Module
