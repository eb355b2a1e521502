''' <summary>
''' End-to-end tests that run App.exe against a ListServer and check the outcome on disk. RunApp
''' writes the settings file and the list, then waits for App.exe to exit and for the marker to
''' appear. Each test builds its files in a fresh folder under appDir and deletes that folder
''' afterwards.
''' </summary>
Public Class AppTests

    ' App.exe lands beside the tests' assembly; the paths in its lists are relative to that folder.
    Private Shared ReadOnly appDir As String = AppDomain.CurrentDomain.BaseDirectory

    ' Runs App.exe, as a user does, with a settings file whose list (lines with {0} for the server's
    ' host/) is served by a ListServer beside the files, and waits for the application
    ' (/usr/bin/touch) to create the marker file that the argument names.
    Private Shared Function RunApp(ByVal dir As String, ByVal files As Dictionary(Of String, Byte()), _
            ByVal ParamArray lines() As String) As Boolean
        Dim marker As String = Path.Combine(dir, "marker")
        Using server As New ListServer(files)
            files("/app.txt") = Encoding.UTF8.GetBytes("[update]" + vbCrLf + _
                String.Format(String.Join(vbCrLf, lines), server.Url.Substring(7)) + vbCrLf)
            ' The section and ; lines, the lowercase execute key and the quoted List1 exercise
            ' readIni and the trimming in getUpdateInfo.
            File.WriteAllText(Path.Combine(dir, "my.ini"), "[tora3]" + vbLf + "; settings for the test" + vbLf + _
                "AppName=App" + vbLf + "execute=/usr/bin/touch" + vbLf + "User=u" + vbLf + "Password=p" + vbLf + _
                "List1=""" + server.Url + "app.txt""" + vbLf + "Offline=0" + vbLf)
            Dim app As Process = Process.Start(Path.Combine(appDir, "App.exe"), _
                String.Format("""MyConf:{0}"" ""{1}""", Path.Combine(dir, "my.ini"), marker))
            ' The server is disposed only after App.exe has exited, or after the 60-second wait
            ' has failed the test.
            Assert.True(app.WaitForExit(60000))
        End Using
        Dim waited As Integer = 0
        ' The marker may appear after App.exe exits, so it is polled every 100 ms for up to 5
        ' seconds.
        While Not File.Exists(marker) AndAlso waited < 5000
            Threading.Thread.Sleep(100)
            waited += 100
        End While
        Return File.Exists(marker)
    End Function

    <Fact>
    Public Sub StartsTheApplicationWithItsArgumentWhenAllIsUpToDate()
        Dim dir As String = "t" + Guid.NewGuid().ToString("N")
        Dim full As String = Directory.CreateDirectory(Path.Combine(appDir, dir)).FullName
        Try
            File.WriteAllText(Path.Combine(full, "a.txt"), "12345")
            File.SetLastWriteTime(Path.Combine(full, "a.txt"), New DateTime(2020, 1, 2, 3, 4, 6))

            ' a.txt matches the list's size of 5 and its time exactly, so nothing should be
            ' downloaded; the dictionary serves no files, so any download would fail.
            Assert.True(RunApp(full, New Dictionary(Of String, Byte()), _
                dir + "/a.txt" + vbTab + "{0}a.tx_" + vbTab + "2020/01/02 03:04:06" + vbTab + "5"))
        Finally
            Directory.Delete(full, True)
        End Try
    End Sub

    <Fact>
    Public Sub DownloadsWhatIsOutOfDateThenStartsTheApplication()
        Dim dir As String = "t" + Guid.NewGuid().ToString("N")
        Dim full As String = Directory.CreateDirectory(Path.Combine(appDir, dir)).FullName
        Try
            File.WriteAllText(Path.Combine(full, "old.txt"), "old")
            File.SetLastWriteTime(Path.Combine(full, "old.txt"), New DateTime(2019, 1, 1))
            Dim files As New Dictionary(Of String, Byte())
            files("/new.tx_") = Encoding.UTF8.GetBytes("new file")
            files("/old.tx_") = Encoding.UTF8.GetBytes("updated")

            ' sub/new.txt is missing, so sub is created. old.txt is 3 bytes against 7 and older,
            ' so it is replaced. The sizes 8 and 7 match the served bytes.
            Assert.True(RunApp(full, files, _
                dir + "/sub/new.txt" + vbTab + "{0}new.tx_" + vbTab + "2020/01/02 03:04:06" + vbTab + "8", _
                dir + "/old.txt" + vbTab + "{0}old.tx_" + vbTab + "2020/01/02 03:04:08" + vbTab + "7"))
            Assert.Equal("new file", File.ReadAllText(Path.Combine(full, "sub/new.txt")))
            Assert.Equal(New DateTime(2020, 1, 2, 3, 4, 6), File.GetLastWriteTime(Path.Combine(full, "sub/new.txt")))
            Assert.Equal("updated", File.ReadAllText(Path.Combine(full, "old.txt")))
            Assert.Equal(New DateTime(2020, 1, 2, 3, 4, 8), File.GetLastWriteTime(Path.Combine(full, "old.txt")))
        Finally
            Directory.Delete(full, True)
        End Try
    End Sub

End Class
