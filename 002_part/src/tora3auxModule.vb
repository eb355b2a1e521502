''' <summary>
''' Shared helpers for the updater: readIni parses settings, getUpdateInfo fetches the update lists
''' through newWebClient, and checkUp2Date compares each listed file with its local copy.
''' getUpdateInfo runs first, since its joined text is the infomsg that checkUp2Date parses.
''' parseStamp gives the times used both for that comparison and, in Main, for setting file times.
''' </summary>
Public Module tora3auxModule

    ' Key=Value lines of a Shift_JIS settings file; lines starting with ";" or "[" are skipped and
    ' keys match without regard to case.
    Friend Function readIni(ByVal filename As String) As Hashtable
        Dim keys As New Hashtable(StringComparer.OrdinalIgnoreCase)
        Using reader As New System.IO.StreamReader(filename, System.Text.Encoding.GetEncoding("Shift_JIS"))
            While reader.Peek() > -1
                Dim line As String = reader.ReadLine()
                Dim eq As Integer = line.IndexOf("=")
                If Not line.StartsWith(";") AndAlso Not line.StartsWith("[") AndAlso 0 < eq Then
                    keys(line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim()
                End If
            End While
        End Using
        Return keys
    End Function

    ' makeList の日時 "yyyy/MM/dd HH:mm:ss"。
    Friend Function parseStamp(ByVal stamp As String) As DateTime
        ' InvariantCulture keeps / and : literal under any locale; any other shape throws
        ' FormatException, which reaches Main's Catch.
        Return DateTime.ParseExact(stamp, "yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ' The settings' user and password go with every request when a user is set.
    Friend Function newWebClient(ByVal sUser As String, ByVal sPassword As String) As System.Net.WebClient
        Dim wc As New System.Net.WebClient
        wc.Encoding = System.Text.Encoding.UTF8
        If sUser <> "" Then
            wc.Credentials = New System.Net.NetworkCredential(sUser, sPassword)
        End If
        Return wc
    End Function

    ' 更新リストを取得する。成功すれば [resume] = True でリストの内容を、失敗すれば False でエラー内容を返す。
    Public Function getUpdateInfo(ByVal sUser As String, ByVal sPassword As String, _
            ByVal sList1 As String, ByVal sList2 As String, ByVal sList3 As String, _
            ByVal nOffline As Integer, ByVal opttag As String, ByRef [resume] As Boolean) As String
        Dim lists As New List(Of String)
        Try
            Using wc As System.Net.WebClient = newWebClient(sUser, sPassword)
                For Each list As String In New String() {sList1, sList2, sList3}
                    Dim url As String = list.Trim(opttag.ToCharArray())
                    If url <> "" Then
                        ' One failed download ends the call with [resume] False and discards the
                        ' lists already fetched.
                        lists.Add(wc.DownloadString(url))
                    End If
                Next
            End Using
            [resume] = True
            ' Each list keeps its own line endings; checkUp2Date splits on LF and trims the
            ' leftover CR.
            Return String.Join(vbLf, lists.ToArray())
        Catch ex As System.Exception
            [resume] = False
            Return ex.Message
        End Try
    End Function

    ' 更新リスト(infomsg)の各行 "パス<TAB>場所<TAB>yyyy/MM/dd HH:mm:ss<TAB>サイズ" をローカルのファイルと比べる。
    ' 終了後 infomsg は更新が要るファイルの一覧(すべてが最新であれば "")。
    Public Sub checkUp2Date(ByVal opttag As String, ByVal listToUpdate As Stack, ByVal listLNewer As Stack, _
            ByVal caption As Stack, ByVal listUpdated As Stack, ByVal listtomakedir As Stack, _
            ByRef infomsg As String, ByRef updateOK As Boolean)
        For Each line As String In infomsg.Split(vbLf.ToCharArray())
            Dim fields() As String = line.Split(vbTab.ToCharArray())
            ' Header lines such as [update] have no tab, so they are skipped; only lines with
            ' exactly four fields count.
            If fields.Length = 4 Then
                For i As Integer = 0 To 3
                    ' Whitespace is trimmed before quotes, so a last field of "5" followed by CR
                    ' becomes "5" and then 5.
                    fields(i) = fields(i).Trim().Trim(opttag.ToCharArray())
                Next
                Dim localPath As String = System.IO.Path.Combine(Application.StartupPath, fields(0))
                Dim localFile As New System.IO.FileInfo(localPath)
                Dim stamp As DateTime = parseStamp(fields(2))
                ' OrElse stops at a missing file before its Length is read; a non-numeric size
                ' makes CLng throw.
                If Not localFile.Exists OrElse localFile.Length <> CLng(fields(3)) _
                        OrElse localFile.LastWriteTime < stamp Then
                    listToUpdate.Push(New String() {localPath, "http://" + fields(1), fields(2)})
                    caption.Push(fields(0))
                    If Not localFile.Directory.Exists AndAlso Not listtomakedir.Contains(localFile.DirectoryName) Then
                        listtomakedir.Push(localFile.DirectoryName)
                    End If
                ElseIf localFile.LastWriteTime > stamp Then
                    ' ローカルの方が新しいファイルはそのままにする。
                    listLNewer.Push(fields(0))
                Else
                    listUpdated.Push(fields(0))
                End If
            End If
        Next
        updateOK = (listToUpdate.Count = 0)
        ' Stack.ToArray gives the latest push first, so entries A then B give B, LF, A.
        infomsg = String.Join(vbLf, caption.ToArray())
    End Sub

End Module
