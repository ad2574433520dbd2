''' <summary>
''' The small window that shows while a file is read.
''' </summary>
Public Class JK_Progress
    Inherits Form
    Public Label As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Text = "Proszę czekać..."}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        ClientSize = New Size(300, 60)
        Controls.Add(Label)
    End Sub
End Class
