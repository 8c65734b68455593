''' <summary>
''' Ein Song der Playlist
''' </summary>
Public Class Song

    ''' <summary>
    ''' All seven members are unvalidated strings, Length included, so any text a caller assigns is
    ''' kept as is.
    ''' </summary>
    Public Property Creator As String
    Public Property Songtitle As String
    Public Property Length As String
    Public Property Path As String
    Public Property LBPme As String
    Public Property NewSong As String
    Public Property Placeholder As String

End Class
