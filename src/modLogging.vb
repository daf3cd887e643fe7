Imports System.IO
Imports System.Configuration

Module modLogging

    Public Enum SeverityLvl
        DebugInfo
        ErrorNotify
        ErrorNotifyUrgent
    End Enum

    ' Appends a dated line to the application's text log in the LogPath folder.
    Public Sub Log(ByVal AppName As String, ByVal strData As String, Optional ByVal Severity As SeverityLvl = SeverityLvl.ErrorNotify, Optional ByVal ForceLogToTxtFile As Boolean = False, Optional ByVal ForceDoNotLogToDB As Boolean = False)
        Try
            Dim sLogDir As String = ConfigurationManager.AppSettings("LogPath")
            Directory.CreateDirectory(sLogDir)
            File.AppendAllText(Path.Combine(sLogDir, AppName & "_" & Format(Today, "yyyy-MM-dd") & ".txt"), Format(Now, "yyyy-MM-dd HH:mm:ss") & " [" & Severity.ToString() & "] " & strData & vbCrLf)
        Catch ex As Exception
            ' A log that cannot be written must not break the request.
        End Try
    End Sub

End Module
