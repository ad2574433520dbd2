''' <summary>
''' The window of JK_Komunikat.
''' </summary>
Public Class Form_Komunikat
    Inherits Form
    Public Label_Tresc As New Label With {.AutoSize = True, .Location = New Point(60, 16), .MaximumSize = New Size(420, 0)}
    Public PictureBox_Ikona As New PictureBox With {.Location = New Point(12, 16), .Size = New Size(32, 32)}
    Public Button_OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' With AutoSize and GrowAndShrink the form fits itself to its controls, and the 48-pixel
        ' bottom padding leaves a strip below the text where the Shown handler puts the OK button.
        Padding = New Padding(0, 0, 12, 48)
        Controls.AddRange({Label_Tresc, PictureBox_Ikona, Button_OK})
        AcceptButton = Button_OK
        ' The button is placed when the form is first shown, after its size has been fitted: a
        ' 500×120 client area puts a 75×23 button at (413, 85), 12 pixels from the right and
        ' bottom.
        AddHandler Shown, Sub() Button_OK.Location = New Point(ClientSize.Width - Button_OK.Width - 12, ClientSize.Height - Button_OK.Height - 12)
    End Sub
End Class
