''' <summary>
''' Updates local files from the lists named in a settings file and returns whether the application
''' may start. Main reads the settings, fetches the lists with getUpdateInfo, and lets checkUp2Date
''' turn them into download entries and missing directories. It then creates those directories and
''' downloads each entry. A failure inside the Try shows its message and returns 1 only when Offline
''' is 1.
''' </summary>
Module FileDownload

    ' ファイル ダウンローダ: tora3auxForm が更新の必要なときに実行する。
    ' Usage
    ' FileDownload "MyConf:IniFile"
    ' 戻り値 1: アプリケーションを起動してよい、0: 起動しない
    Function Main(ByVal CmdArgs() As String) As Integer
        Dim ini As ClassIniTora3
        ' A single double-quote character, trimmed from the list URLs and from every list field.
        Dim opttag As String = """"
        Dim [resume] As Boolean = True
        Dim updateOK As Boolean = False
        Dim inifile As String = Nothing
        Dim infomsg As String
        Dim listToUpdate As New Stack
        Dim listLNewer As New Stack
        Dim listUpdated As New Stack
        Dim caption As Stack = New Stack
        Dim listtomakedir As Stack = New Stack()

        ' The last argument that starts with MyConf: and names an existing file wins; Substring(7)
        ' cuts off the prefix.
        For Each cmdl As String In CmdArgs
            If cmdl.IndexOf("MyConf:") = 0 AndAlso System.IO.File.Exists(cmdl.Substring(7)) Then
                inifile = cmdl.Substring(7)
            End If
        Next
        ini = New ClassIniTora3(inifile)

        Try
            With ini
                infomsg = getUpdateInfo(.sUser, .sPassword, .sList1, .sList2, .sList3, .nOffline, opttag, [resume])
            End With
            If Not [resume] Then
                Throw New System.Exception(infomsg)
            End If
            checkUp2Date(opttag, listToUpdate, listLNewer, caption, listUpdated, listtomakedir, infomsg, updateOK)

            For Each dir As String In listtomakedir
                System.IO.Directory.CreateDirectory(dir)
            Next
            ' 各エントリは {ローカルファイル, URL, 日時}。ファイルの日時を更新リストの日時に合わせる。
            Using wc As System.Net.WebClient = newWebClient(ini.sUser, ini.sPassword)
                For Each entry As String() In listToUpdate
                    wc.DownloadFile(entry(1), entry(0))
                    ' Giving the file the list's time makes the next check see it as neither older
                    ' nor newer than the list.
                    System.IO.File.SetLastWriteTime(entry(0), parseStamp(entry(2)))
                Next
            End Using
            Return 1

        Catch ex As System.Exception
            System.Windows.Forms.MessageBox.Show( _
                ex.Message, _
                ini.sAppName + "の更新", MessageBoxButtons.OK, _
                MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, _
                MessageBoxOptions.DefaultDesktopOnly)
            Return If(ini.nOffline = 1, 1, 0)
        End Try
    End Function

End Module
