Public Class ClassIniTora3Fld

    Public sUpdaterDir As String

    ' Reads UpdaterDir from upd_fld.ini or npu_fld.ini, the same way as ClassIniTora3.
    Public Sub New(ByVal filename As String)
        sUpdaterDir = readIni(filename)("UpdaterDir") & ""
    End Sub

End Class
