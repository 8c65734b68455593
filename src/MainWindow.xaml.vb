' Loads a song playlist from a server in the background, shows it grouped by creator in ListSongs,
' and plays entries through the myLBPMusicPlayer media element while a 200 ms timer refreshes the
' progress bar and elapsed time. Window_Loaded runs SetProgramID before starting the worker,
' because every server call goes through ReadWebText, which posts Variablen.myProgramID and the
' version. The playback handlers find the current song by comparing the player's unescaped source
' path with "/" plus each Song.Path. Previous, next and end-of-song then move to a neighbouring
' index of ListSongs.Items, whose order comes from the sort set up after loading. Each
' user-started playback change stamps myStopTimeStamp, which MusicPlayerEnded reads to decide
' whether to auto-advance.
Imports System.ComponentModel
Imports System.Net
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Security.Principal
Imports System.Runtime.InteropServices

Public Class MainWindow

#Region "Custom Code"

    ''' <summary>
    ''' Die Klasse mySongs als Liste 
    ''' </summary>
    Public Property mySongs As List(Of Song)

    ''' <summary>
    ''' Set to DateTime.Now by every user-started play, stop, skip or pick; MusicPlayerEnded
    ''' measures the time since this stamp and only auto-advances when enough time has passed.
    ''' </summary>
    Public myStopTimeStamp As DateTime

    ''' <summary>
    ''' Ein neuer Datetimer 
    ''' </summary>
    Public myTimer As DispatcherTimer

    ''' <summary>
    ''' Used with GetWindowLong in Window_Loaded to rewrite the native style bits of this window's
    ''' handle.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetWindowLong")>
    Private Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Private Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
    End Function

#End Region

#Region "Constructors"

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs once the window has loaded, when WindowInteropHelper can return a native handle for the
    ''' style change below.
    ''' </summary>
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' GWL_STYLE = -16, WS_MAXIMIZEBOX = &H10000
        Dim myHwnd As IntPtr = New System.Windows.Interop.WindowInteropHelper(Me).Handle
        Dim windowStyle As Long = GetWindowLong(myHwnd, -16)
        ' Only the maximize-box bit is cleared, and all other style bits are kept, so the maximize
        ' button is removed but the window otherwise keeps its behaviour; the value is narrowed
        ' back to Integer for the native call.
        windowStyle = windowStyle And (Not &H10000L)
        SetWindowLong(myHwnd, -16, CInt(windowStyle))

        lblStatusVersion.Text = "Ver. " + Variablen.myVersion

        myLBPMusicPlayer.Volume = 1

        ' Must run before the worker starts, because ReadWebText sends Variablen.myProgramID in
        ' every request body.
        SetProgramID()

        ' The download runs off the UI thread; RunWorkerCompleted is raised back on the UI thread,
        ' so worker_RunWorkerCompleted can touch controls directly.
        Dim myBackgroundWorker = New BackgroundWorker()
        AddHandler myBackgroundWorker.DoWork, AddressOf worker_DoWork
        AddHandler myBackgroundWorker.RunWorkerCompleted, AddressOf worker_RunWorkerCompleted
        myBackgroundWorker.RunWorkerAsync()

        ' Timer 
        myTimer = New DispatcherTimer
        ' Five ticks per second, so the progress bar and time text lag playback by at most about
        ' 200 ms.
        myTimer.Interval = TimeSpan.FromMilliseconds(200)
        AddHandler myTimer.Tick, AddressOf TimerTick
        myTimer.Start()

    End Sub

#End Region

    ''' <summary>
    ''' Asynchrones Einlesen der Songliste 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub worker_DoWork(sender As System.Object, e As DoWorkEventArgs)

        ' ReadWebText returns "" on any failure, which the completed handler reports as no
        ' connection.
        e.Result = ReadWebText(Variablen.myServerID & "musicplayer/getplaylist.php")

    End Sub

#Region "BackgroundWorker ReadWebText - Check for Updates & Display on Playlist"

    ''' <summary>
    ''' Parses the playlist text into Song objects, binds and sorts them, sums the play time and
    ''' shows status, then compares the server version with the local one. Example:
    ''' "2.1**a||b||c||d||185||1**" splits on "**" into "2.1", the six-field song chunk, and an
    ''' empty trailing chunk, which has no "||" and is skipped.
    ''' </summary>
    Private Sub worker_RunWorkerCompleted(sender As System.Object, e As RunWorkerCompletedEventArgs)

        Dim myMainArray() As String

        Dim myCount As Integer
        Dim myTimeSeconds As Integer

        Dim i As Integer
        Dim myCounter As Integer

        Dim myLastCreator As String
        Dim myPlaytime As String

        Dim mySongInfo() As String

        Dim myNewSong As String

        '' Format:
        '' version**
        '' creator||title||path||lbpme||lenght||flags**
        '' creator||title||path||lbpme||lenght||flags**

        ' Version
        Dim myAvailableVersion As String = Variablen.myVersion

        ' Defaults to the local version, so when the response cannot be parsed the version check
        ' at the end shows no update prompt.
        Dim myResult As String = e.Result.ToString()

        myTimeSeconds = 0
        myCount = 0
        myCounter = 0

        myLastCreator = ""
        myPlaytime = "0h 0min 0sec"

        ' A blank or whitespace-only response leaves mySongs and the list binding unchanged and
        ' only sets the error status.
        If Trim(myResult) = "" Then

            ' No Connection==================================================================================
            lblStatusBar.Text = "!!! Could not connect to server !!!"
            ' ===============================================================================================

        Else

            ' Web Success=====================================================================================

            mySongs = New List(Of Song)

            ' Without any "**" separator nothing is added, and the empty list later leads to the
            ' error status.
            If InStr(myResult, "**") > 0 Then

                myMainArray = Split(myResult, "**")

                ' Version
                myAvailableVersion = myMainArray(0)

                ' **
                For i = 1 To myMainArray.Count - 1

                    ' Chunks without "||", such as the empty piece after a trailing "**", are
                    ' skipped.
                    If InStr(myMainArray(i), "||") > 0 Then

                        ' ||
                        mySongInfo = Split(myMainArray(i), "||")

                        ' Only chunks with exactly six fields become songs; any other count drops
                        ' the entry silently.
                        If mySongInfo.Count = 6 Then

                            ' Counter
                            If myLastCreator <> Base64ToString(mySongInfo(0)) Then
                                myLastCreator = Base64ToString(mySongInfo(0))
                                myCounter += 1
                            End If

                            ' New Tag
                            If mySongInfo(5) = "1" Then
                                myNewSong = "new"
                            Else
                                myNewSong = ""
                            End If

                            ' Playtime summarized
                            myTimeSeconds += Val(mySongInfo(4))

                            ' Add Songs to myPlaylist
                            mySongs.Add(New Song() _
                                            With {.Creator = Base64ToString(mySongInfo(0)),
                                            .Songtitle = Base64ToString(mySongInfo(1)),
                                            .Length = mySongInfo(4),
                                            .Path = Base64ToString(mySongInfo(2)),
                                            .LBPme = Base64ToString(mySongInfo(3)),
                                            .NewSong = myNewSong,
                                            .Placeholder = ""})

                        End If

                    End If

                Next

            End If

            ' Binding replaces the previous list, so a new default view is created and gets fresh
            ' grouping and sorting below.
            ListSongs.ItemsSource = mySongs

            ' Playtime
            If myTimeSeconds > 0 Then

                myCount = myTimeSeconds
                ' Splits total seconds into hours, minutes and seconds. Example: 3725 gives
                ' Int(3725/3600)=1 for "1h ", leaving 125; Int(125/60)=2 for "2min ", leaving 5,
                ' which makes "1h 2min 5sec".
                myPlaytime = Int(myCount / 3600) & "h "

                myCount = myCount - Int(myCount / 3600) * 3600
                myPlaytime &= Int(myCount / 60) & "min "

                myCount = myCount - Int(myCount / 60) * 60
                myPlaytime &= myCount & "sec"

            End If

            ' Grouping ListSongs by Creator
            Dim groupList As CollectionView = CollectionViewSource.GetDefaultView(ListSongs.ItemsSource)
            Dim groupDescription As PropertyGroupDescription = New PropertyGroupDescription("Creator")
            groupList.GroupDescriptions.Add(groupDescription)
            groupList.SortDescriptions.Add(New SortDescription("Creator", ListSortDirection.Ascending))
            groupList.SortDescriptions.Add(New SortDescription("Songtitle", ListSortDirection.Ascending))

            ' Statues
            If ListSongs.Items.Count = 0 Or myCounter = 0 Then

                ' No Songs available in Playlist=================================================================
                lblStatusBar.Text = "!!! Could not connect to server !!!"
                ' ===============================================================================================

            Else

                lblStatusBar.Text = "Connected to server musicportal.example:   "

                ' Picks singular or plural wording for the count.
                If ListSongs.Items.Count = 1 Then
                    lblStatusBar2.Text = "1 song available" + " (" + myPlaytime + ")"
                Else
                    lblStatusBar2.Text = ListSongs.Items.Count & " songs available" + " (" + myPlaytime + ")"
                End If

            End If

        End If

        ' Version Check
        If Not (myAvailableVersion = Variablen.myVersion) Then
            MessageBox.Show("Please update to the newest version:" & vbNewLine & "PELVIREN Music Player Ver. " & myAvailableVersion & vbNewLine & vbNewLine & "Visit www.musicportal.example for more details...", "PELVIREN Music Player", MessageBoxButton.OK, MessageBoxImage.Error)
        End If

    End Sub

#End Region

#Region "Timer"

    ''' <summary>
    ''' NaturalDuration has no TimeSpan until media is opened, and reading it then throws; the Catch
    ''' resets the display to zero, just as the Else branch does.
    ''' </summary>
    Private Sub TimerTick(sender As Object, e As EventArgs)

        ' Playtime
        Try

            If myLBPMusicPlayer.NaturalDuration.TimeSpan.TotalSeconds > 0 And myLBPMusicPlayer.Position.TotalSeconds > 0 Then

                ' Percentage of the song played, truncated. Example: 90 s into a 360 s song gives
                ' 25.
                ProgressLaenge.Value = Int((myLBPMusicPlayer.Position.TotalSeconds / myLBPMusicPlayer.NaturalDuration.TimeSpan.TotalSeconds) * 100)

                Dim myTime As Integer = Int(myLBPMusicPlayer.Position.TotalSeconds)
                Dim myString As String = ""

                ' Builds mm:ss with a leading zero below ten minutes. Examples: 5 s gives
                ' "0"+"0:"+"0"+"5" = "00:05"; 75 s gives "0"+"1:"+"15" = "01:15"; 700 s gives
                ' "11:40".
                If myTime < 600 Then myString &= "0"
                If myTime < 60 Then
                    myString &= "0:"
                Else
                    myString &= Int(myTime / 60) & ":"
                End If

                If myTime Mod 60 < 10 Then myString &= "0"
                myString &= myTime Mod 60

                txtJetzt.Text = myString

            Else

                ProgressLaenge.Value = 0
                txtJetzt.Text = "00:00"

            End If

        Catch ex As Exception
            ProgressLaenge.Value = 0
            txtJetzt.Text = "00:00"
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Timer beim Schliessen anhalten
    ''' </summary>
    Private Sub WindowClosing()

        ' Timer aus
        Try
            myTimer.Stop()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' MusicPlayerPrev Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Abspielen des vorherigen Songs</remarks>
    Private Sub MusicPlayerPrev()

        Try

            myStopTimeStamp = DateTime.Now

            For i = 1 To ListSongs.Items.Count - 1
                ' A song is matched to the playing source by comparing "/" plus Song.Path with the
                ' unescaped URI path. This relies on the source being Variablen.myServerID followed
                ' by Path.
                If "/" & DirectCast(ListSongs.Items(i), Song).Path = Uri.UnescapeDataString(myLBPMusicPlayer.Source.AbsolutePath) Then

                    'http://musicportal.example/songs/xxx.ogg
                    Dim myPath As String = Variablen.myServerID & DirectCast(ListSongs.Items(i - 1), Song).Path

                    ' Every occurrence of "https" in the built address is replaced, so the stream
                    ' is always requested over plain http.
                    myLBPMusicPlayer.Source = New Uri(Microsoft.VisualBasic.Replace(myPath, "https", "http"), UriKind.Absolute)
                    myLBPMusicPlayer.Play()

                    ' Count Playtime
                    ReadWebText(Variablen.myServerID & "musicplayer/getsong.php")

                    ' Stops after the first match, so duplicate paths always resolve to the
                    ' earliest one.
                    Exit Sub

                End If
            Next

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' MusicPlayerStop Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Anhalten des Musikplayers</remarks>
    Private Sub MusicPlayerStop()

        Try

            myStopTimeStamp = DateTime.Now

            myLBPMusicPlayer.Stop()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' MusicPlayerPlay Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Abspielen des Musikplayers</remarks>
    Private Sub MusicPlayerPlay()

        Try

            ' Stop before Play restarts the current source from the beginning instead of resuming
            ' it.
            myStopTimeStamp = DateTime.Now

            myLBPMusicPlayer.Stop()
            myLBPMusicPlayer.Play()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' MusicPlayerNext Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Abspielen des naechsten Songs</remarks>
    Private Sub MusicPlayerNext()

        Try

            myStopTimeStamp = DateTime.Now

            For i = 0 To ListSongs.Items.Count - 2
                If "/" & DirectCast(ListSongs.Items(i), Song).Path = Uri.UnescapeDataString(myLBPMusicPlayer.Source.AbsolutePath) Then

                    'http://musicportal.example/songs/xxx.ogg
                    Dim myPath As String = Variablen.myServerID & DirectCast(ListSongs.Items(i + 1), Song).Path

                    myLBPMusicPlayer.Source = New Uri(Microsoft.VisualBasic.Replace(myPath, "https", "http"), UriKind.Absolute)
                    myLBPMusicPlayer.Play()

                    ' Count Playtime
                    ReadWebText(Variablen.myServerID & "musicplayer/getsong.php")

                    Exit Sub

                End If
            Next

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' MusicPlayerRand Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Abspielen des Musikplayers (Random)</remarks>
    Private Sub MusicPlayerRand()

        ' Rnd returns values in [0, 1), so myRandomNumber ranges from 1 to Count and may pick the song
        ' already playing. With an empty list, index -1 throws and the Try swallows it.
        Randomize(Timer)

        ' Zufallszahl zwischen 1 und Anzahl der Songs
        Dim myRandomNumber As Integer = Int(Rnd() * ListSongs.Items.Count) + 1

        Try

            myStopTimeStamp = DateTime.Now

            ' myRandomNumber is one-based, so 1 is subtracted to index the list.
            Dim myPath As String = Variablen.myServerID & DirectCast(ListSongs.Items(myRandomNumber - 1), Song).Path

            myLBPMusicPlayer.Source = New Uri(Microsoft.VisualBasic.Replace(myPath, "https", "http"), UriKind.Absolute)
            myLBPMusicPlayer.Play()

            ' Count Playtime
            ReadWebText(Variablen.myServerID & "musicplayer/getsong.php")

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' MusicPlayerOpenLBPme Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Öffnen der LBPme Webseite des laufenden Songs</remarks>
    Private Sub MusicPlayerOpenLBPme(ByVal sender As System.Object, ByVal args As System.Windows.Input.MouseButtonEventArgs)

        ' Opens the LBPme link of the song now playing, but only when IsWebLink accepts it as an
        ' http or https address.
        Try

            For i = 0 To ListSongs.Items.Count - 1
                If "/" & DirectCast(ListSongs.Items(i), Song).Path = Uri.UnescapeDataString(myLBPMusicPlayer.Source.AbsolutePath) Then
                    Dim myLBPme As String = DirectCast(ListSongs.Items(i), Song).LBPme
                    If Not (Trim(myLBPme) = "") AndAlso IsWebLink(myLBPme) Then Process.Start(myLBPme)
                    Exit Sub
                End If
            Next

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' MusicPlayerOpened Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Anzeigen von Creator und Songtitel des geöffneten Songs</remarks>
    Private Sub MusicPlayerOpened()

        Dim i As Integer
        Dim mySongFound As Boolean = False

        Try

            For i = 0 To ListSongs.Items.Count - 1
                If "/" & DirectCast(ListSongs.Items(i), Song).Path = Uri.UnescapeDataString(myLBPMusicPlayer.Source.AbsolutePath) Then
                    txtCreator.Text = DirectCast(ListSongs.Items(i), Song).Creator
                    txtSongtitel.Text = DirectCast(ListSongs.Items(i), Song).Songtitle
                    ' Selecting the row also keeps ListSongs.SelectedItem in line with the song
                    ' that is playing.
                    ListSongs.SelectedIndex = i
                    mySongFound = True
                    Exit For
                End If
            Next

        Catch ex As Exception
        End Try

        ' This also covers a failed lookup, because the Catch leaves mySongFound False.
        If mySongFound = False Then
            txtCreator.Text = "---"
            txtSongtitel.Text = "---"
        End If

    End Sub

    ''' <summary>
    ''' MusicPlayerEnded Klasse
    ''' </summary>
    ''' <remarks>Funktion zum informieren, wenn der Song zu Ende ist - Continue Playing</remarks>
    Private Sub MusicPlayerEnded()

        Dim i As Integer
        Dim myDiff As Long = 0

        Try

            ' Ticks are 100 ns each, so dividing by 1,000,000 gives tenths of a second, rounded
            ' into a Long. Example: 3 s is 30,000,000 ticks, which becomes 30 and advances; about
            ' 0.1 s becomes 1 and does not.
            myDiff = (DateTime.Now.Ticks - myStopTimeStamp.Ticks) / 1000000

            ' Stop resets the player, while Source still points to the finished song, so the
            ' lookup below still finds it.
            myLBPMusicPlayer.Stop()

            If (myDiff > 1) Then

                ' The last item has no successor, so playback stops after the final song in sort
                ' order.
                For i = 0 To ListSongs.Items.Count - 2
                    If "/" & DirectCast(ListSongs.Items(i), Song).Path = Uri.UnescapeDataString(myLBPMusicPlayer.Source.AbsolutePath) Then

                        'http://musicportal.example/songs/xxx.ogg
                        Dim myPath As String = Variablen.myServerID & DirectCast(ListSongs.Items(i + 1), Song).Path

                        myLBPMusicPlayer.Source = New Uri(Microsoft.VisualBasic.Replace(myPath, "https", "http"), UriKind.Absolute)
                        myLBPMusicPlayer.Play()

                        ' Count Playtime
                        ReadWebText(Variablen.myServerID & "musicplayer/getsong.php")

                        Exit For

                    End If
                Next

            End If

        Catch ex As Exception
        End Try

    End Sub

#Region "Manuelle Postion im MusicPlayer bestimmen"

    ''' <summary>
    ''' Seeks to the clicked point on the progress bar. Example: a click at x=150 on a 300-wide bar
    ''' with a 240000 ms duration sets the position to 120000 ms. Without a known duration the
    ''' exception is swallowed and nothing moves.
    ''' </summary>
    Private Sub MusicPlayerPosition(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Try

            Dim clickPoint As Point = e.GetPosition(ProgressLaenge)

            Dim myProcent As Double = clickPoint.X / ProgressLaenge.ActualWidth

            Dim myPosition As Integer = CInt(myLBPMusicPlayer.NaturalDuration.TimeSpan.TotalMilliseconds * myProcent)

            ' Zeit für Position in Millisekunden senden
            myLBPMusicPlayer.Position = New TimeSpan(0, 0, 0, 0, myPosition)

        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "ListSongs Menü"

    ''' <summary>
    ''' SongDoubleClick Klasse
    ''' </summary>
    ''' <remarks>Prozedur für Doppeklick auf Song in Playlist (Musik Player)</remarks>
    Private Sub SongDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Try

            myStopTimeStamp = DateTime.Now

            'http://musicportal.example/songs/xxx.ogg
            Dim myPath As String = Variablen.myServerID & DirectCast(ListSongs.SelectedItem, Song).Path

            myLBPMusicPlayer.Stop()
            myLBPMusicPlayer.Source = New Uri(Microsoft.VisualBasic.Replace(myPath, "https", "http"), UriKind.Absolute)
            myLBPMusicPlayer.Play()

            ' Count Playtime
            ReadWebText(Variablen.myServerID & "musicplayer/getsong.php")

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' PlayListOpenLBPme Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Öffnen der LBPme Webseite</remarks>
    Private Sub PlayListOpenLBPme()

        Try

            ' With no selection the exception is swallowed, so no message appears; only a set link
            ' that passes IsWebLink is opened.
            If Not IsNothing(DirectCast(ListSongs.SelectedItem, Song).LBPme) AndAlso IsWebLink(DirectCast(ListSongs.SelectedItem, Song).LBPme) Then
                Process.Start(DirectCast(ListSongs.SelectedItem, Song).LBPme)
            Else
                MessageBox.Show("Sorry, no link available...", "LBPMusicPlayer", MessageBoxButton.OK, MessageBoxImage.Error)
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Prüft, ob ein Link eine http- oder https-Adresse ist
    ''' </summary>
    Private Function IsWebLink(ByVal myLink As String) As Boolean

        Dim myUri As Uri = Nothing
        If Not Uri.TryCreate(Trim(myLink), UriKind.Absolute, myUri) Then Return False
        Return myUri.Scheme = Uri.UriSchemeHttp Or myUri.Scheme = Uri.UriSchemeHttps

    End Function

    ''' <summary>
    ''' PlayThisSong Klasse
    ''' </summary>
    ''' <remarks>Prozedur zum Abspielen des ausgewählten Songs (Playlist)</remarks>
    Private Sub PlayThisSong()

        Try

            myStopTimeStamp = DateTime.Now

            'http://musicportal.example/songs/xxx.ogg
            Dim myPath As String = Variablen.myServerID & DirectCast(ListSongs.SelectedItem, Song).Path

            myLBPMusicPlayer.Stop()
            myLBPMusicPlayer.Source = New Uri(Microsoft.VisualBasic.Replace(myPath, "https", "http"), UriKind.Absolute)
            myLBPMusicPlayer.Play()

            ' Count Playtime
            ReadWebText(Variablen.myServerID & "musicplayer/getsong.php")

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' DownloadSong Klasse
    ''' </summary>
    ''' <remarks>Prozedur für Download ausgewählter Song aus Playlist</remarks>
    Private Sub DownloadSong()

        Try

            Dim myPath As String = Variablen.myServerID & DirectCast(ListSongs.SelectedItem, Song).Path

            If Not (myPath = "") Then

                Dim saveFileDialog1 As New SaveFileDialog()

                saveFileDialog1.Filter = "Music file (*.mp3)|*.mp3"
                ' Suggests a file name by stripping the server prefix and "music/LBPMusic_".
                ' Example: a path of "music/LBPMusic_abc.mp3" suggests "abc.mp3"; a path in
                ' another form leaves the full address as the name.
                saveFileDialog1.FileName = Microsoft.VisualBasic.Replace(myPath, Variablen.myServerID & "music/LBPMusic_", "")

                If saveFileDialog1.ShowDialog() = True Then

                    ' Window2 reads the source and target from these shared fields, so both must
                    ' be set before it is shown.
                    Variablen.myCopyPathA = myPath
                    Variablen.myCopyPathB = saveFileDialog1.FileName

                    ' Download-Window
                    Dim myWin2 As New Window2

                    ' Show Window
                    myWin2.ShowDialog()

                    ' Count Playtime
                    ReadWebText(Variablen.myServerID & "musicplayer/getdownload.php")

                End If

            End If

        Catch ex As Exception
            ' Any failure lands here, including having no song selected.
            MessageBox.Show("ERROR: Could not download the song", "LBPMusicPlayer", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try

    End Sub

#End Region

#Region "Main Menü"

    ''' <summary>
    ''' MenuFileExitClick Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Beenden des Programms</remarks>
    Private Sub MenuFileExitClick()
        Close()
    End Sub

    ''' <summary>
    ''' MenuInfoAboutClick Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Öffnen des Info Window (About)</remarks>
    Private Sub MenuInfoAboutClick()

        ' Info-Window
        Dim myWin1 As New Window1

        ' Show Window
        myWin1.ShowDialog()

    End Sub

    ''' <summary>
    ''' MenuLinksFansitesPELVIRENClick Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Öffnen der PELVIREN Webseite</remarks>
    Private Sub MenuLinksFansitesPELVIRENClick()

        Try
            ' Opens the server base address with the shell's default handler.
            Process.Start(Variablen.myServerID)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' MenuLinksFansitesLBPCentralClick Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Öffnen der LBPCentral Webseite</remarks>
    Private Sub MenuLinksFansitesLBPCentralClick()

        Try
            Process.Start("https://forum.musicportal.example/")
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Like the other link handlers, it starts a fixed web address through the shell and ignores
    ''' any failure.
    ''' </summary>
    Private Sub MenuLinksFansitesLBForumClick()

        Try
            Process.Start("https://www.littlebigforum.net/")
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' MenuLinksFansitesSackinimaClick Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Öffnen der Sackinima Webseite</remarks>
    Private Sub MenuLinksFansitesSackinimaClick()

        Try
            Process.Start("https://www.sackinima.com/")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MenuLinksYouTubeLBPClick()

        Try
            Process.Start("https://www.youtube.com/user/LittleBigPlanet")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MenuLinksYouTubeLBPlanetorialsClick()

        Try
            Process.Start("https://www.youtube.com/user/LBPlanetorials")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MenuLinksYouTubeLBPodcastClick()

        Try
            Process.Start("https://www.youtube.com/user/TheLittleBigPodcast")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MenuLinksYouTubeLBAudioClick()

        Try
            Process.Start("https://www.youtube.com/user/LittleBigAudio")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MenuLinksYouTubeSackinimaClick()

        Try
            Process.Start("https://www.youtube.com/user/Sackinima")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MenuLinksYouTubeLBPSpeedArtsClick()

        Try
            Process.Start("https://www.youtube.com/user/LittleBigPlaye")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MenuLinksYouTubeLBP3TutsClick()

        Try
            Process.Start("https://www.youtube.com/channel/UCY8dLOiyyuD8FuwY15yXFBA")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MenuLinksTwitterLBPClick()

        Try
            Process.Start("https://twitter.com/LittleBigPlanet")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MenuLinksTwitterStevenIClick()

        Try
            Process.Start("https://twitter.com/ExampleDesigner")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MenuLinksSonyUKClick()

        Try
            Process.Start("https://community.eu.playstation.com/t5/LittleBigPlanet/bd-p/b_EN_GAMES_general_lbp")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MenuLinksSonyDEClick()

        Try
            Process.Start("https://community.eu.playstation.com/t5/LittleBigPlanet/bd-p/bDE_g_gen_lbp")
        Catch ex As Exception
        End Try

    End Sub

#End Region

    Private Sub MenuLinksSonyLBPmeClick()

        Try
            Process.Start("https://lbp.me/")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub MenuLinksSonyLBPcomClick()

        Try
            Process.Start("https://www.littlebigplanet.com/")
        Catch ex As Exception
        End Try

    End Sub

#Region "Extra Menü"

    ''' <summary>
    ''' MenuViewOpenClick Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Ausklappen aller Expander</remarks>
    Private Sub MenuViewOpenClick()
        ' Starts at the window so every Expander in its visual tree is reached, including group
        ' headers in the playlist.
        SetExpandersRecursive(Me, True)
    End Sub

    ''' <summary>
    ''' MenuViewCloseClick Klasse
    ''' </summary>
    ''' <remarks>Funktion zum Einklappen aller Expander</remarks>
    Private Sub MenuViewCloseClick()
        SetExpandersRecursive(Me, False)
    End Sub

    ''' <summary>
    ''' SetExpandersRecursive Klasse
    ''' </summary>
    ''' <param name="parent"></param>
    ''' <param name="isExpanded"></param>
    ''' <remarks>Funktion zum Ein- und Ausklappen aller Expander</remarks>
    Private Sub SetExpandersRecursive(ByVal parent As System.Windows.DependencyObject, ByVal isExpanded As Boolean)

        ' Walks the visual tree depth first and sets IsExpanded on every Expander it meets.
        Dim numVisuals As Integer

        ' Matches the exact type name, so classes derived from Expander are not changed.
        If parent.GetType().ToString = "System.Windows.Controls.Expander" Then
            Try
                DirectCast(parent, System.Windows.Controls.Expander).IsExpanded = isExpanded
            Catch ex As Exception
            End Try
        End If

        numVisuals = VisualTreeHelper.GetChildrenCount(parent)

        If numVisuals > 0 Then
            For i As Integer = 0 To numVisuals - 1
                SetExpandersRecursive(VisualTreeHelper.GetChild(parent, i), isExpanded)
            Next
        End If

    End Sub

#End Region

#Region "ReadWebText"

    ''' <summary>
    ''' Posts the same form body (PLZ, ProgramID, Version) to any endpoint and returns the whole
    ''' response body as text, or "" if any step throws.
    ''' </summary>
    Public Function ReadWebText(ByVal myWebadresse As String) As String

        Dim dataStream As Stream
        Dim responseStream As StreamReader
        Dim responseString As String

        Try

            ' TSL aktivieren (TLS 1.2)
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' Daten zusammenstellen
            Dim odaten As String = "PLZ=1" & "&ProgramID=" & Variablen.myProgramID & "&Version=" & Variablen.myVersion.Replace(".", "-")

            ' Dots in the version become hyphens before encoding. Example: "1.2.3" is sent as
            ' "1-2-3".
            Dim postBuffer As Byte() = System.Text.Encoding.UTF8.GetBytes(odaten)

            Dim objRequest As HttpWebRequest = HttpWebRequest.Create(myWebadresse)
            objRequest.Method = "POST"
            objRequest.KeepAlive = False
            objRequest.ContentType = "application/x-www-form-urlencoded"
            objRequest.UserAgent = "LBPMusicPlayerV" & Variablen.myVersion
            ' ContentLength is set before the request stream is opened and matches the number of
            ' bytes written.
            objRequest.ContentLength = postBuffer.Length
            dataStream = objRequest.GetRequestStream()

            ' Daten übergeben
            dataStream.Write(postBuffer, 0, postBuffer.Length)
            dataStream.Close()

            ' Schreiben
            Dim objResponse As HttpWebResponse = objRequest.GetResponse()
            responseStream = New StreamReader(objResponse.GetResponseStream())
            responseString = responseStream.ReadToEnd()
            responseStream.Close()
            objResponse.Close()
            ReadWebText = responseString

        Catch ex As Exception
            ReadWebText = ""
        End Try

    End Function

#End Region

#Region "Base64ToString / StringToBase64"

    ''' <summary>
    ''' Decodes a Base64 field as ASCII, so bytes above 127 cannot arrive intact; umlauts, sharp s
    ''' and apostrophes are expected as the HTML entities replaced below. Invalid Base64 makes it
    ''' return "".
    ''' </summary>
    Private Function Base64ToString(ByVal Base64String As String) As String

        Dim myResult As String = ""

        Try

            Dim myResultasBytes() As Byte = Convert.FromBase64String(Base64String)
            myResult = System.Text.Encoding.ASCII.GetString(myResultasBytes)

            ' HTML-Entities in Sonderzeichen umwandeln
            myResult = Replace(myResult, "&Auml;", "Ä")
            myResult = Replace(myResult, "&Ouml;", "Ö")
            myResult = Replace(myResult, "&Uuml;", "Ü")
            myResult = Replace(myResult, "&auml;", "ä")
            myResult = Replace(myResult, "&ouml;", "ö")
            myResult = Replace(myResult, "&uuml;", "ü")
            myResult = Replace(myResult, "&szlig;", "ß")
            myResult = Replace(myResult, "&apos;", "'")

        Catch ex As Exception

        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Encodes the trimmed text as UTF-8 Base64, then swaps "+", "/" and "=" for "-", "_" and "~"
    ''' so the result can travel in a form field. Example: padding "==" becomes "~~". It returns ""
    ''' on failure.
    ''' </summary>
    Private Function StringToBase64(ByVal myString As String) As String

        Try

            Dim myData As Byte() = System.Text.Encoding.UTF8.GetBytes(Trim(myString))
            Dim myResult As String = Convert.ToBase64String(myData)

            ' Sonderzeichen immer in A-Z0-9
            myResult = Replace(myResult, "+", "-")
            myResult = Replace(myResult, "/", "_")
            myResult = Replace(myResult, "=", "~")

            Return myResult

        Catch ex As Exception
            Return ""
        End Try

    End Function

#End Region

#Region "SetProgramID"

    ''' <summary>
    ''' SetProgramID Klasse
    ''' </summary>
    ''' <remarks>Setzt oder liest die myProgramID der Anwender</remarks>
    Private Sub SetProgramID()

        Try

            Variablen.myProgramID = GetSetting("LBPMusicPlayer", "Settings", "ProgramID", "dW5rbm93bg~~")

            ' If only the default marker was read, a new ID is built from the current Windows
            ' account name, encoded, saved, and then read back so the value in use matches the
            ' stored one.
            If Variablen.myProgramID = "dW5rbm93bg~~" Then

                ' Neue myProgramID erzeugen 
                Dim WinIdentify As WindowsPrincipal = New WindowsPrincipal(WindowsIdentity.GetCurrent())
                Dim myID As String = Trim(WinIdentify.Identity.Name)     ' Domain/Name

                myID = Trim(StringToBase64(myID))

                ' An empty encoding falls back to the marker value, so an empty ID is never saved.
                If myID = "" Then myID = "dW5rbm93bg~~"
                SaveSetting("LBPMusicPlayer", "Settings", "ProgramID", myID)
                Variablen.myProgramID = GetSetting("LBPMusicPlayer", "Settings", "ProgramID", "dW5rbm93bg~~")

            End If

        Catch ex As Exception
            Variablen.myProgramID = "dW5rbm93bg~~"
        End Try

        ' Guarantees a non-blank ID for ReadWebText even if the stored setting is blank.
        If Trim(Variablen.myProgramID) = "" Then Variablen.myProgramID = "dW5rbm93bg~~"

    End Sub

#End Region

End Class
