Imports JsonFx.Json
Imports System.Web
Imports System.Web.SessionState
Imports System.IO

''' <summary>
''' Each request gets a new instance because IsReusable is False, so the fields below hold state for
''' one request only. Read-only session access lets the handler read session values but not change
''' them.
''' </summary>
Public Class PVJSON
    Implements System.Web.IHttpHandler, IReadOnlySessionState

    Private strSQL As String = String.Empty
    ''' <summary>
    ''' ExecSQLDR fills this table in InsUpdPaymentVoucherInfo. Its first row is then read for
    ''' Success, PVID and RetMsg.
    ''' </summary>
    Private DT As System.Data.DataTable = Nothing
    Private DT2 As System.Data.DataTable = Nothing

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        ' Any runtime error jumps to ErrHandler, which logs it and sends an UnknownError response.
        ' This includes unparsable JSON and a member missing from the late-bound Data object.
        On Error GoTo ErrHandler

        'Security Check
        If Len(NZStr(HttpContext.Current.Items("WebPartID"), "")) <= 0 Then
            modJSON.SendJSON(modJSON.ResultCodes.NoAccess, "AJAX Error", "", False, True) : Exit Sub
        End If

        Dim reader As New JsonReader()
        ' The JSON text normally comes from the "data" form field. When Form has no such field,
        ' the helper extracts "data" from the raw POST parameters instead.
        Dim rawdata As String = If(context.Request.Form("data") Is Nothing, modJSON.GetPOSTParams_IECrossDomain_BugFix(context.Request)("data"), context.Request.Form("data"))
        ' Data is late-bound, so members such as Data.PVID are resolved only at run time, and a
        ' missing one raises an error.
        Dim Data = reader.Read(rawdata)

        ' Action is read from Params, so it may come from the query string or the form. An Action
        ' that matches no Case gets no response.
        Select Case context.Request.Params("Action")
            Case "InsUpdPaymentVoucherInfo" : InsUpdPaymentVoucherInfo(Data)

            Case "GetFileListByPVID"
                GetFileListByPVID(Data)

        End Select

        Exit Sub
ErrHandler:
        ModuleLog("Error in PVJSON.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, modLogging.SeverityLvl.ErrorNotifyUrgent)
        modJSON.SendJSON(modJSON.ResultCodes.UnknownError, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)
    End Sub

    ''' <summary>
    ''' Returns a table with one row per file in the folder for the given category and PV id, each
    ''' with a download URL through FileHandler.ashx. If the folder does not exist, the table is
    ''' simply empty.
    ''' </summary>
    Private Sub GetFileListByPVID(Data As Object)
        Dim LookupCat As String = NZStr(Data.LookupCat, "")
        Dim iPVID As Integer = NZInt(Data.PVID, 0)
        Dim folder As String = GetFileUploadFolderPath(LookupCat, iPVID)

        Dim dtFiles As New DataTable
        dtFiles.Columns.Add("Filename")
        dtFiles.Columns.Add("URL")

        If System.IO.Directory.Exists(folder) Then
            Dim DirInfo As New System.IO.DirectoryInfo(folder)
            ' The category and, below, each file name are URL-encoded so spaces, & and # stay
            ' inside their query values.
            Dim Prefix As String = "../HR/FileHandler.ashx?Action=DownloadFilePVID&cat=" & HttpUtility.UrlEncode(LookupCat) & "&pvid=" & iPVID & "&FN="

            For Each fi In DirInfo.GetFiles()
                Dim dr As DataRow = dtFiles.NewRow
                dr("Filename") = fi.Name
                dr("URL") = Prefix & HttpUtility.UrlEncode(fi.Name)
                dtFiles.Rows.Add(dr)
            Next
        End If

        Dim objResult As Object = New System.Dynamic.ExpandoObject
        objResult.Tbl = New JSONRetTbl(dtFiles, False, False)
        modJSON.SendJSON_Dynamic(modJSON.ResultCodes.Success, "", objResult, False, True)

    End Sub

    ''' <summary>
    ''' Saves the voucher through spHRPV_UpdatePVMain. If that succeeds, files are moved out of the
    ''' temp folders listed in Attachment into the voucher's permanent folder.
    ''' </summary>
    Private Sub InsUpdPaymentVoucherInfo(Data As Object)
        Dim PVID As Integer
        Dim hasAtt As String = String.Empty
        Dim objResult As Object = New System.Dynamic.ExpandoObject

        ' hasAtt has three states for the procedure. It is "NULL" when the request has no
        ' Attachment member, "False" when Attachment is empty, and "True" otherwise.
        If modJSON.HasProperty(Data, "Attachment") Then
            ModuleLog("zzz Data.Attachment: " & NZStr(Data.Attachment, ""))
            If Len(NZStr(Data.Attachment, "")) = 0 Then hasAtt = "False" Else hasAtt = "True"
        Else
            hasAtt = "NULL"
        End If

        ' Arguments are positional, so their order must match the procedure's parameter list.
        ' Every value is quoted as an N-string except the current login id, which is numeric.
        strSQL = "EXEC dbo.spHRPV_UpdatePVMain " & SQLQuotes(Data.PVID, modData.DBType.DBStringN) & _
                                        ", " & SQLQuotes(Data.EventGID, modData.DBType.DBStringN) & _
                                        ", " & SQLQuotes(Data.PVType, modData.DBType.DBStringN) & _
                                        ", " & SQLQuotes(Data.PayTo, modData.DBType.DBStringN) & _
                                        ", " & SQLQuotes(Data.ProjectID, modData.DBType.DBStringN) & _
                                        ", " & SQLQuotes(hasAtt, modData.DBType.DBStringN) & _
                                        ", " & SQLQuotes(Data.MainRemarks, modData.DBType.DBStringN) & _
                                        ", " & SQLQuotes(Data.MasterPVID, modData.DBType.DBStringN) & _
                                        ", " & SQLQuotes(Data.Approve1, modData.DBType.DBStringN) & _
                                        ", " & SQLQuotes(Data.Approve2, modData.DBType.DBStringN) & _
                                        ", " & SQLQuotes(Data.PVItems, modData.DBType.DBStringN) & _
                                        ", " & SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID(), modData.DBType.DBNumeric) & "; "
        ModuleLog("zzz InsUpdPaymentVoucherInfo spHRPV_UpdatePVMain: " & strSQL)
        ExecSQLDR(strSQL, DT, 240, False, "")

        ' The procedure must return at least one row with Success and RetMsg. When Success is 0,
        ' the table is returned with InvalidInput and no attachments are moved.
        If NZInt(DT.Rows(0).Item("Success"), 0) = 0 Then
            objResult.Tbl = New JSONRetTbl(DT, False, False)
            modJSON.SendJSON_Dynamic(modJSON.ResultCodes.InvalidInput, DT.Rows(0).Item("RetMsg"), objResult, False, True)
            Exit Sub
        Else

            ' The id comes from the procedure's result rather than the request, so a newly
            ' inserted voucher stores its files under its new id.
            PVID = NZInt(DT.Rows(0).Item("PVID"), 0)

            If modJSON.HasProperty(Data, "Attachment") Then
                If Not String.IsNullOrEmpty(Data.Attachment) Then
                    ' Attachment lists temp folder names separated by "•". For example, "a•b"
                    ' yields the two folders "a" and "b".
                    Dim AttachmentList As String() = NZStr(Data.Attachment, "").Split("•")
                    ModuleLog("zzz Folders: " & NZStr(Data.Attachment, ""), modLogging.SeverityLvl.DebugInfo)

                    '===Processing Payment Voucher Settings Attachments
                    Dim sDestFolder As String = GetFileUploadFolderPath("PaymentVoucherSettings", PVID)
                    ModuleLog("zzz Dest Folder: " & sDestFolder, modLogging.SeverityLvl.DebugInfo)
                    ' The destination is always under the PaymentVoucherSettings category,
                    ' whatever the request's LookupCat.
                    If Not Directory.Exists(sDestFolder) Then Directory.CreateDirectory(sDestFolder)

                    For Each sFolder In AttachmentList
                        ' Only a plain single folder name is accepted. An entry like "..\x"
                        ' contains a path separator, so it is skipped and cannot name a folder
                        ' outside the temp root.
                        If Len(sFolder) > 0 AndAlso IsSingleFolderName(sFolder) Then
                            Dim sSourceFolder As String = GetFileUploadTempFolderPath("PaymentVoucherSettings", sFolder)
                            ModuleLog("zzz Get Temp folder path frompayment voucher settings lookup (Source Folder): " & sSourceFolder, modLogging.SeverityLvl.DebugInfo)

                            Dim Files As String() = Directory.GetFiles(sSourceFolder)
                            ModuleLog("zzz Get files", modLogging.SeverityLvl.DebugInfo)

                            For Each sFile As String In Files
                                ModuleLog("zzz Each file found", modLogging.SeverityLvl.DebugInfo)
                                Dim fInfo As System.IO.FileInfo = New FileInfo(sFile)
                                ModuleLog("zzz File Info created", modLogging.SeverityLvl.DebugInfo)

                                ' A file with the same name is deleted first because
                                ' FileInfo.MoveTo throws if the destination exists. File.Delete
                                ' does nothing when the file is absent.
                                File.Delete(Path.Combine(sDestFolder, fInfo.Name))
                                fInfo.MoveTo(Path.Combine(sDestFolder, fInfo.Name))
                                ModuleLog("zzz Move files to destination folder", modLogging.SeverityLvl.DebugInfo)
                            Next

                            ' This non-recursive delete succeeds only on an empty folder. A
                            ' subfolder left behind would raise an error and reach ErrHandler
                            ' after the voucher was already saved.
                            Directory.Delete(sSourceFolder)
                            ModuleLog("zzz Delete after added", modLogging.SeverityLvl.DebugInfo)
                        End If
                    Next
                    '===

                End If
            End If

        End If

        objResult.Tbl = New JSONRetTbl(DT, False, False)
        ' On success the response carries the procedure's table and its RetMsg.
        modJSON.SendJSON_Dynamic(modJSON.ResultCodes.Success, DT.Rows(0).Item("RetMsg"), objResult, False, True)

    End Sub

    ''' <summary>
    ''' Returns True only if Name has no invalid file-name characters, which include path
    ''' separators, and has no trailing dots or spaces. For example, "abc." trims to "abc", the
    ''' lengths differ, so the result is False. For "..", the trim leaves "", so the result is also
    ''' False.
    ''' </summary>
    Private Shared Function IsSingleFolderName(Name As String) As Boolean
        If Name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        Dim Trimmed As String = Name.TrimEnd("."c, " "c)
        Return Trimmed.Length > 0 AndAlso Trimmed.Length = Name.Length
    End Function

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
