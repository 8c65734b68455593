' Stand-in for the music portal server that the player talks to (the real one can't be had here).
' It answers getplaylist.php, getsong.php and getdownload.php as the player reads them, and serves
' the songs' files. Start: dotnet run --project stubs/MusicPortal -- 8080
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Module Program

    Sub Main(args As String())

        Dim myFolder As String = AppContext.BaseDirectory
        Dim myCounts As New Dictionary(Of String, Integer) From {{"musicplayer/getsong.php", 0}, {"musicplayer/getdownload.php", 0}}

        Dim myListener As New HttpListener()
        myListener.Prefixes.Add("http://localhost:" & args(0) & "/")
        myListener.Start()
        Console.WriteLine("Music portal stand-in on http://localhost:" & args(0) & "/")

        Do
            Dim myContext As HttpListenerContext = myListener.GetContext()
            Dim myPath As String = myContext.Request.Url.AbsolutePath.TrimStart("/"c)
            Dim myFile As String = Path.Combine(myFolder, myPath)
            Dim myAnswer As Byte() = Nothing

            If myContext.Request.HttpMethod = "POST" Then

                Dim myForm = HttpUtility.ParseQueryString(New StreamReader(myContext.Request.InputStream).ReadToEnd())

                If myPath = "musicplayer/getplaylist.php" Then
                    myAnswer = Encoding.ASCII.GetBytes(Playlist(Path.Combine(myFolder, "playlist.txt")))
                ElseIf myCounts.ContainsKey(myPath) Then
                    myCounts(myPath) += 1
                    Console.WriteLine(myPath & " " & myCounts(myPath) & ": ProgramID=" & myForm("ProgramID") & " Version=" & myForm("Version"))
                    myAnswer = Encoding.ASCII.GetBytes(myCounts(myPath).ToString())
                End If

            ElseIf myContext.Request.HttpMethod = "GET" AndAlso File.Exists(myFile) Then
                myAnswer = File.ReadAllBytes(myFile)
            End If

            If myAnswer Is Nothing Then
                myContext.Response.StatusCode = 404
            Else
                myContext.Response.ContentLength64 = myAnswer.Length
                myContext.Response.OutputStream.Write(myAnswer, 0, myAnswer.Length)
            End If

            myContext.Response.Close()
        Loop

    End Sub

    ''' <summary>
    ''' playlist.txt (version, then creator|title|path|lbpme|length|new) in the player's format:
    ''' version**creator||title||path||lbpme||length||new** with the four texts in Base64
    ''' </summary>
    Function Playlist(myFile As String) As String

        Dim myLines As String() = File.ReadAllLines(myFile)
        Dim myResult As New StringBuilder(myLines(0).Trim() & "**")

        For Each myLine As String In myLines.Skip(1)
            If myLine.Trim() = "" Then Continue For
            Dim myFields As String() = myLine.Split("|"c)
            For i = 0 To 3
                myResult.Append(Convert.ToBase64String(Encoding.ASCII.GetBytes(myFields(i))) & "||")
            Next
            myResult.Append(myFields(4) & "||" & myFields(5) & "**")
        Next

        Return myResult.ToString()

    End Function

End Module
