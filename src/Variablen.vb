''' <summary>
''' Globale Variablen des Programms
''' </summary>
Public Module Variablen

    ' Version des Programms, wird mit jeder Anfrage gesendet und mit der Playlist verglichen
    Public myVersion As String = "1.0.0"

    ' ID des Anwenders, wird von SetProgramID gesetzt
    Public myProgramID As String = ""

    ' Adresse des Servers, mit Slash am Ende (Einstellung ServerID, wie SetProgramID im Registry des Anwenders)
    Public myServerID As String = GetSetting("LBPMusicPlayer", "Settings", "ServerID", "https://musicportal.example/")

    ' Download: Quelle (URL) und Ziel (Datei)
    Public myCopyPathA As String = ""
    Public myCopyPathB As String = ""

End Module
