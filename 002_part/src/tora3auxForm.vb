''' <summary>
''' Acts as a pre-launch updater: Main picks a settings file, asks getUpdateInfo for update data,
''' lets checkUp2Date sort files into stacks, runs FileDownload.exe when anything needs updating,
''' then starts the configured program. The shared flag [resume] carries the outcome of each stage
''' and alone decides whether ini.sExecute is started at the end. Command-line arguments other than
''' "MyConf:" are collected as they arrive and handed on, unchanged, to the launched program.
''' </summary>
Public Class tora3auxForm


    <STAThread()> _
    Public Shared Sub Main(ByVal CmdArgs() As String)

        'ツール　アップデータ　プログラム
        'ini: NPU.ini
        ' Usage
        ' Toolname [ MyConf:IniFile ] [cmdargs]
        Dim ini As ClassIniTora3
        Dim inifld As ClassIniTora3Fld = Nothing
        Dim cmdline As Text.StringBuilder
        Dim opttag As String = """"
        Dim [resume] As Boolean = True
        Dim updateOK As Boolean = False
        Dim inifile, infomsg, UpdaterPath As String
        inifile = Nothing
        infomsg = ""


        ' 更新すべきファイルリストをリストアップする。
        Dim listToUpdate As New Stack
        Dim listLNewer As New Stack
        Dim listUpdated As New Stack
        Dim caption As Stack = New Stack
        Dim listtomakedir As Stack = New Stack()


        ' フィールド用設定ファイルの確認
        Dim fldini As String = Nothing

        ' upd_fld.ini takes precedence over npu_fld.ini; with neither present, the settings are
        ' looked up in the startup folder itself.
        If System.IO.File.Exists(Application.StartupPath + "\upd_fld.ini") Then
            fldini = Application.StartupPath + "\upd_fld.ini"
        Else
            If System.IO.File.Exists(Application.StartupPath + "\npu_fld.ini") Then
                fldini = Application.StartupPath + "\npu_fld.ini"
            End If
        End If

        If fldini Is Nothing Then
            UpdaterPath = System.Windows.Forms.Application.StartupPath
        Else
            inifld = New ClassIniTora3Fld(fldini)
            ' With a field file, the updater folder is a subfolder of the startup folder named by
            ' sUpdaterDir.
            UpdaterPath = System.Windows.Forms.Application.StartupPath + "\" + inifld.sUpdaterDir
        End If

        ' 設定ファイル
        inifile = Nothing
        ' tora3.ini wins over npu.ini; npu.ini is chosen without checking it exists, which is only
        ' tested after the command line is read.
        If System.IO.File.Exists(UpdaterPath + "\tora3.ini") Then
            inifile = UpdaterPath + "\tora3.ini"
        Else
            inifile = UpdaterPath + "\npu.ini"
        End If

        cmdline = New Text.StringBuilder
        Dim cmdl As String

        ' Accept command line argument(s).
        If 0 < CmdArgs.Length Then
            For Each cmdl In CmdArgs
                ' The prefix must start the argument exactly and is case-sensitive; Substring(7)
                ' strips "MyConf:". A MyConf path that does not exist is dropped and not forwarded
                ' either.
                If cmdl.IndexOf("MyConf:") = 0 Then
                    If System.IO.File.Exists(cmdl.Substring(7)) Then
                        inifile = cmdl.Substring(7)
                    End If
                Else
                    ' Each forwarded argument gets a leading space and quotes, e.g. a b gives '
                    ' "a" "b"'; the first space is removed at launch.
                    cmdline.AppendFormat(" ""{0}""", cmdl)
                End If
            Next
        End If

        ' Without a settings file nothing is fetched or launched.
        If System.IO.File.Exists(inifile) Then
            ini = New ClassIniTora3(inifile)
        Else
            System.Windows.Forms.MessageBox.Show( _
                "設定ファイルが見つかりませんでした。" + vbLf + "プログラムの開発元にお問い合わせください。" + vbLf + vbLf + _
                "（" + inifile + "）", _
                "オンライン自動更新プログラム", MessageBoxButtons.OK, _
                MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, _
                MessageBoxOptions.DefaultDesktopOnly)
            Exit Sub
        End If

        'ファイル情報を取得する
        With ini
            ' opttag and [resume] are handed over here and read again afterwards, so the later
            ' steps depend on what this call leaves in them.
            infomsg = getUpdateInfo(.sUser, .sPassword, .sList1, .sList2, .sList3, .nOffline, opttag, [resume])
        End With

        If Not [resume] Then
            'エラーが発生した場合
            If ini.nOffline = 1 Then
                [resume] = True
                System.Windows.Forms.MessageBox.Show( _
                "更新情報の取得ができませんでした。" + vbLf + "しばらく経ってからお試し下さい。" + vbLf + "（" + infomsg + "）" + vbLf + vbLf + _
                ini.sAppName + "は起動します。", _
                ini.sAppName + "の更新", MessageBoxButtons.OK, _
                MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, _
                MessageBoxOptions.DefaultDesktopOnly)
            Else
                System.Windows.Forms.MessageBox.Show( _
                "更新情報の取得ができませんでした。" + vbLf + "しばらく経ってからお試し下さい。" + vbLf + "（" + infomsg + "）" + vbLf + vbLf + _
                "取得できるようになるまで" + ini.sAppName + "は起動できません。", _
                ini.sAppName + "の更新", MessageBoxButtons.OK, _
                MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, _
                MessageBoxOptions.DefaultDesktopOnly)
                System.Windows.Forms.Application.Exit()
                Exit Sub
            End If
        Else
            ' バージョンチェック
            checkUp2Date(opttag, listToUpdate, listLNewer, caption, listUpdated, listtomakedir, infomsg, updateOK)

            'すべてが最新であれば("")
            [resume] = True
            Try
                ' The downloader lives beside this executable and receives the same settings file
                ' via a MyConf argument; this process blocks until it finishes.
                If (0 < listToUpdate.Count) Then
                    Dim dl As Process = Process.Start( _
                        System.IO.Path.GetDirectoryName( _
                            System.Windows.Forms.Application.ExecutablePath()) + _
                            "\FileDownload.exe", _
                        String.Format("""MyConf:{0}""", inifile))
                    dl.WaitForExit()
                    ' A nonzero exit code allows the launch; exit code 0 leaves [resume] False and
                    ' the program is not started.
                    [resume] = dl.ExitCode <> 0
                    dl.Dispose()
                    dl = Nothing
                End If

            Catch ex As System.Exception
                ' If the downloader cannot be started, launching falls back to the offline rule
                ' used for info failures.
                [resume] = (ini.nOffline = 1)
                If [resume] Then
                    infomsg = "更新しませんでした。" + vbLf + "できるだけ早めに更新して下さい。"
                Else
                    infomsg = "更新しませんでした。" + vbLf + _
                        "更新が完了するまで" + ini.sAppName + "は起動できません。"
                End If
                System.Windows.Forms.MessageBox.Show( _
                    infomsg, _
                    ini.sAppName + "の更新", MessageBoxButtons.OK, _
                    MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, _
                    MessageBoxOptions.DefaultDesktopOnly)
            End Try
        End If

        ' 実行
        If [resume] AndAlso ini.sExecute <> "" Then
            Try
                Dim proc As New System.Diagnostics.ProcessStartInfo
                proc.FileName = ini.sExecute
                ' そのままCmd Line引数は渡す
                If Not cmdline Is Nothing Then
                    If (0 < cmdline.Length) Then
                        ' Substring(1) removes the leading space added when collecting arguments.
                        proc.Arguments = cmdline.ToString.Substring(1)
                    End If
                End If
                ' The launched program runs from its own folder, not the updater's.
                proc.WorkingDirectory = System.IO.Path.GetDirectoryName(ini.sExecute)
                proc.WindowStyle = ProcessWindowStyle.Normal
                System.Diagnostics.Process.Start(proc)
            Catch ex As System.Exception
                System.Windows.Forms.MessageBox.Show(ex.Message, "tora3auxForm")
            End Try
        End If
        System.Windows.Forms.Application.Exit()

    End Sub

End Class
