''' <summary>
''' Holds the settings that readIni reads once in the constructor; Main and getUpdateInfo read the
''' public fields directly.
''' </summary>
Public Class ClassIniTora3

    Public sAppName As String
    Public sExecute As String
    Public sUser As String
    Public sPassword As String
    Public sList1 As String
    Public sList2 As String
    Public sList3 As String
    Public nOffline As Integer

    ' Reads the Key=Value lines of a Shift_JIS settings file. An absent key gives "" (Offline 0).
    Public Sub New(ByVal filename As String)
        Dim keys As Hashtable = readIni(filename)
        sAppName = keys("AppName") & ""
        sExecute = keys("Execute") & ""
        sUser = keys("User") & ""
        sPassword = keys("Password") & ""
        sList1 = keys("List1") & ""
        sList2 = keys("List2") & ""
        sList3 = keys("List3") & ""
        ' Val reads the leading number, so only a value that reads as 1 lets Main start the
        ' application after a failure.
        nOffline = Val(keys("Offline") & "")
    End Sub

End Class
