Public Class Window1

    Public Sub New()
        InitializeComponent()
        lblVersion.Text = "Ver. " & Variablen.myVersion
    End Sub

    ''' <summary>
    ''' ButtonOKClick Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Schliessen des Info Window</remarks>
    Private Sub ButtonOKClick()
        Close()
    End Sub

End Class
