Imports System.IO
Imports System.Configuration

Module modHRLeave

    ''' <summary>
    ''' These settings are read from appSettings once, when the module is first used.
    ''' </summary>
    Friend LogDir As String = ConfigurationManager.AppSettings("LogPath")
    Friend sFileDir As String = ConfigurationManager.AppSettings("FilePath")
    Friend FilePath As String = String.Empty
    ''' <summary>
    ''' Forwards to modLogging.Log under the "HR-eLeave" source. The default severity is
    ''' ErrorNotify.
    ''' </summary>
    Friend Sub ModuleLog(strData As String, Optional NotifySeverityLevel As modLogging.SeverityLvl = modLogging.SeverityLvl.ErrorNotify, Optional ForceLogToTxtFile As Boolean = False, Optional ForceDoNotLogToDB As Boolean = False)
        modLogging.Log("HR-eLeave", strData, NotifySeverityLevel, ForceLogToTxtFile, ForceDoNotLogToDB)
    End Sub

    ''' <summary>
    ''' Builds a per-transaction folder under the category's FileDir lookup. The id is zero-padded
    ''' to nine digits and split into three-digit levels, so 1234567 becomes "001234567" and the
    ''' path ends in 001\234\567.
    ''' </summary>
    Friend Function GetFileUploadFolderPath(LookupCat As String, TranID As Integer) As String
        Dim strSql As String = "SELECT Description FROM tblHRLookup WHERE LookupCat=" & SQLQuotes(LookupCat, modData.DBType.DBStringN) & " AND LookupKey = 'FileDir';"

        Dim sFileFolder As String = ExecSQLScalar(strSql, 240, False, "")
        ' Right keeps only the last nine characters, so an id longer than nine digits loses its
        ' leading digits.
        Dim TranIDFolder As String = Right("000000000" & TranID, 9)
        Dim Folder1 As String = Mid(TranIDFolder, 1, 3)
        Dim Folder2 As String = Mid(TranIDFolder, 4, 3)
        Dim Folder3 As String = Mid(TranIDFolder, 7, 3)

        Return Path.Combine(sFileFolder, Folder1, Folder2, Folder3)
    End Function

    ''' <summary>
    ''' GUIDFolder is ByRef. When it is empty, a new GUID name is generated and written back so the
    ''' caller learns which folder was used.
    ''' </summary>
    Friend Function GetFileUploadTempFolderPath(LookupCat As String, Optional ByRef GUIDFolder As String = "") As String
        Dim strSql As String = "SELECT Description FROM tblHRLookup WHERE LookupCat=" & SQLQuotes(LookupCat, modData.DBType.DBStringN) & " AND LookupKey = 'TempFileDir';"

        Dim sTempFolder As String = ExecSQLScalar(strSql, 240, False, "")
        If Len(GUIDFolder) = 0 Then GUIDFolder = System.Guid.NewGuid().ToString()

        ModuleLog("zzz Get GUIDFolder & TempFileDir: " & GUIDFolder & " , " & sTempFolder, modLogging.SeverityLvl.DebugInfo)
        Return Path.Combine(sTempFolder, GUIDFolder)
    End Function

    ''' <summary>
    ''' Joins the items with commas, so {"a","b"} gives "a,b". Nothing gives "".
    ''' </summary>
    Friend Function GetStrArray(StrArray() As String) As String
        Dim Str As String = ""

        If StrArray IsNot Nothing Then
            For Each s In StrArray
                Str &= IIf(Len(Str) > 0, ",", "") & s
            Next
        End If
        Return Str
    End Function

    ''' <summary>
    ''' Appends a timestamped line to a daily text file in LogDir. It returns True on success, and
    ''' any error is swallowed so the function returns False.
    ''' </summary>
    Friend Function Log(strData As String) As Boolean
        On Error GoTo Err_Handler

        Dim filePath1 As String = LogDir & "\HRLeave_" & Format(Today, "d MMM yyyy") & ".txt"
        Dim writer As TextWriter = File.AppendText(filePath1)
        writer.Write(Now & " -> " & strData & vbCrLf)
        writer.Close()
        Log = True

Err_Handler:
        writer = Nothing
    End Function
End Module
