''' <summary>
''' Unit tests that call getUpdateInfo and checkUp2Date directly. A ListServer supplies the lists,
''' and files under Application.StartupPath serve for the local comparisons.
''' </summary>
Public Class UpdateCheckTests

    <Fact>
    Public Sub GetUpdateInfoJoinsTheListsOrReportsTheFailure()
        Dim files As New Dictionary(Of String, Byte())
        files("/one.txt") = Encoding.UTF8.GetBytes("[update]" + vbCrLf + "一")
        files("/two.txt") = Encoding.UTF8.GetBytes("[update]" + vbCrLf + "二")
        Dim [resume] As Boolean = False
        Using server As New ListServer(files)
            ' List1 is quoted, List2 is empty and List3 is plain, which checks quote trimming,
            ' skipping, and the LF join that keeps each list's CRLF.
            Dim text As String = getUpdateInfo("u", "p", """" + server.Url + "one.txt""", "", server.Url + "two.txt", 0, """", [resume])
            Assert.True([resume])
            Assert.Equal("[update]" + vbCrLf + "一" + vbLf + "[update]" + vbCrLf + "二", text)
        End Using

        ' A request that fails gives [resume] False and a non-empty message instead of an
        ' exception.
        Dim message As String = getUpdateInfo("", "", "http://127.0.0.1:1/list.txt", "", "", 0, """", [resume])
        Assert.False([resume])
        Assert.NotEqual("", message)
    End Sub

    <Fact>
    Public Sub CheckUp2DateSortsEachEntryByItsLocalFile()
        Dim dir As String = "t" + Guid.NewGuid().ToString("N")
        Dim full As String = Path.Combine(Application.StartupPath, dir)
        Dim stamp As New DateTime(2020, 1, 2, 3, 4, 6)
        Directory.CreateDirectory(full)
        Try
            For Each name As String In New String() {"older", "newer", "equal", "resized"}
                File.WriteAllText(Path.Combine(full, name), If(name = "resized", "123456", "12345"))
                ' older is 2 s before the list stamp, newer 2 s after it, and equal on it. resized
                ' is also 2 s after, but it is 6 bytes against 5, so its size decides.
                File.SetLastWriteTime(Path.Combine(full, name), If(name = "older", stamp.AddSeconds(-2), _
                    If(name = "equal", stamp, stamp.AddSeconds(2))))
            Next
            Dim entry As String = "{0}/{1}" + vbTab + "example.test/dl/{1}" + vbTab + "2020/01/02 03:04:06" + vbTab + "5" + vbCrLf
            Dim infomsg As String = "[update]" + vbCrLf + String.Format(entry, dir, "new/missing") + _
                String.Format(entry, dir, "older") + String.Format(entry, dir, "newer") + _
                String.Format(entry, dir, "resized") + _
                """" + String.Format(entry, dir, "equal").Replace(vbTab, """" + vbTab + """")
            Dim listToUpdate As New Stack, listLNewer As New Stack, caption As New Stack
            Dim listUpdated As New Stack, listtomakedir As New Stack
            Dim updateOK As Boolean = True

            checkUp2Date("""", listToUpdate, listLNewer, caption, listUpdated, listtomakedir, infomsg, updateOK)
            Assert.False(updateOK)
            ' Captions come out latest first: resized, older, new/missing, while newer and equal
            ' stay out of the list.
            Assert.Equal(dir + "/resized" + vbLf + dir + "/older" + vbLf + dir + "/new/missing", infomsg)
            Assert.Equal(3, listToUpdate.Count)
            Assert.Equal(New String() {Path.Combine(full, "resized"), "http://example.test/dl/resized", "2020/01/02 03:04:06"}, listToUpdate.Pop())
            ' Among the folders, only new is missing, so it alone is to be created.
            Assert.Equal(New Object() {Path.Combine(full, "new")}, listtomakedir.ToArray())
            Assert.Equal(New Object() {dir + "/newer"}, listLNewer.ToArray())
            Assert.Equal(New Object() {dir + "/equal"}, listUpdated.ToArray())

            infomsg = String.Format(entry, dir, "equal")
            ' A single current entry with no header leaves updateOK True and infomsg empty.
            checkUp2Date("""", New Stack, New Stack, New Stack, New Stack, New Stack, infomsg, updateOK)
            Assert.True(updateOK)
            Assert.Equal("", infomsg)
        Finally
            Directory.Delete(full, True)
        End Try
    End Sub

End Class
