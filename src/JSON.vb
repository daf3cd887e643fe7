Imports System.Data.SqlClient

Imports IGWebAppSecure.Main
Imports iContact.iContact
Imports JsonFx.Json

''' <summary>
''' Serves AJAX requests by reading a JSON payload from the "data" field and dispatching on the
''' "Action" parameter; every reply goes out through SendJSON, and IReadOnlySessionState gives it
''' read-only session access.
''' </summary>
Public Class HRJSON
    Implements System.Web.IHttpHandler, System.Web.SessionState.IReadOnlySessionState

    ''' <summary>
    ''' Holds the statement most recently built by UpdateLookup or InsUpdWorkflowDetails, so the
    ''' failure logs can include the exact query that ran.
    ''' </summary>
    Private strSQL As String = String.Empty
    Private DT As DataTable = Nothing
    Private DT2 As DataTable = Nothing

    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a new instance per request, so the strSQL field is never
            ' shared between concurrent requests.
            Return False
        End Get
    End Property

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        ' Runtime errors raised in the dispatched methods have no handler of their own, so they
        ' propagate up to here; this includes late-bound member access on the parsed payload. Each
        ' such error is logged and answered with UnhandledErr.
        On Error GoTo errorhandler

        Dim sRawJSON As String
        Dim Data As Object

        'Check Session Expiry
        If Len(NZStr(System.Web.HttpContext.Current.Items("WebPartID"), "")) <= 0 Then
            ' An empty WebPartID in the request's Items is treated as an expired session, so the
            ' handler replies NoAccess before it reads the body.
            SendJSON(ResultCodes.NoAccess, "AJAX Error", "", False, True) : Exit Sub
        End If

        Dim json As JsonFx.Json.JsonReader = New JsonReader()
        ' When the form has no "data" field, the raw request is passed to
        ' GetPOSTParams_IECrossDomain_BugFix and its "data" entry is used instead.
        If context.Request.Form("data") Is Nothing Then
            sRawJSON = GetPOSTParams_IECrossDomain_BugFix(context.Request)("data")
        Else
            sRawJSON = context.Request.Form("data")
        End If
        ' Read returns an untyped object graph. The called methods reach into it by late binding,
        ' such as Data.LookupDetails or Data.Steps.
        Data = json.Read(sRawJSON)

        ' An Action that matches neither case, or a missing one, falls through without any
        ' SendJSON call.
        Select Case context.Request.Params("Action")
            Case "UpdateLookup"
                UpdateLookup(Data)
            Case "InsUpdWorkflowDetails"
                InsUpdWorkflowDetails(Data, sRawJSON)
        End Select

        Exit Sub
errorhandler:
        ModuleLog("Error in HRJSON.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotifyUrgent, False, False)
        SendJSON(ResultCodes.UnhandledErr, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True) : Exit Sub
    End Sub

    ''' <summary>
    ''' Upserts each entry of LookupDetails into tblHRLookup, keyed on LookupCat plus LookupKey,
    ''' then sends a single success reply.
    ''' </summary>
    Private Sub UpdateLookup(ByVal Data As Object)

        ' If LookupDetails is empty, the loop body never runs and success is still reported.
        For Each d In Data.LookupDetails

            ' Each entry becomes one batch. It updates Description when the pair exists and
            ' inserts a row otherwise. A null field becomes an empty string through NZStr before
            ' SQLQuotes wraps it as DBStringN.
            strSQL = "IF EXISTS(SELECT * FROM tblHRLookup WHERE LookupCat = " & SQLQuotes(NZStr(d.LookupCat, ""), DBType.DBStringN) & _
                        " AND LookupKey = " & SQLQuotes(NZStr(d.LookupKey, ""), DBType.DBStringN) & ") " & _
                        "BEGIN UPDATE tblHRLookup SET Description = " & SQLQuotes(NZStr(d.Description, ""), DBType.DBStringN) & " WHERE LookupCat = " & SQLQuotes(NZStr(d.LookupCat, ""), DBType.DBStringN) & _
                        " AND LookupKey = " & SQLQuotes(NZStr(d.LookupKey, ""), DBType.DBStringN) & "; END " & _
                        "ELSE BEGIN INSERT INTO tblHRLookup (LookupCat, LookupKey, Description) VALUES (" & SQLQuotes(NZStr(d.LookupCat, ""), DBType.DBStringN) & ", " & _
                        SQLQuotes(NZStr(d.LookupKey, ""), DBType.DBStringN) & ", " & SQLQuotes(NZStr(d.Description, ""), DBType.DBStringN) & "); END"

            ' A row count of zero counts as failure and stops the loop. Entries processed before
            ' it were already written by their own statements.
            If ExecSQLNonQuery(strSQL, 240, False, "") = 0 Then
                ModuleLog("HRJSON.ashx.UpdateLookup(): Lookup update failed. Query: " & strSQL, SeverityLvl.DebugInfo, False, False)
                SendJSON(ResultCodes.GeneralError, "Lookup update failed.", "", False, True) : Exit Sub
            End If

        Next

        SendJSON(ResultCodes.Success, "Lookup updated successfully.", "", False, True)

    End Sub

    ''' <summary>
    ''' Saves a workflow header as a new versioned row in tblWFConfigMain, then writes its steps to
    ''' tblWFConfigSteps under the same WorkflowID and version.
    ''' </summary>
    Private Sub InsUpdWorkflowDetails(ByVal Data As Object, ByVal RawJSON As String)

        Dim intCount As Integer
        Dim sWorkflowID, sActiveOn, sCategory, sDescription, sAllStepsNotify, sSuccessNotify, sFailNotify, sAllStepsNotifySMS, sSuccessNotifySMS, sFailNotifySMS, sAction As String
        Dim arrSteps() As Object
        Dim i As Integer

        'Initialise Variables
        sWorkflowID = String.Empty
        sActiveOn = String.Empty
        sCategory = String.Empty
        sDescription = String.Empty
        sAllStepsNotify = String.Empty
        sSuccessNotify = String.Empty
        sFailNotify = String.Empty
        sAllStepsNotifySMS = String.Empty
        sSuccessNotifySMS = String.Empty
        sFailNotifySMS = String.Empty
        sAction = String.Empty

        ' WorkflowID, ActiveOn and Category are read directly, with no HasProperty check. The
        ' fields below keep their empty-string defaults when the payload omits them.
        sWorkflowID = Data.WorkflowID
        sActiveOn = Data.ActiveOn
        ' Category arrives as a JSON array and is stored as one string built by ArrayToStr.
        sCategory = ArrayToStr(Data.Category)

        If HasProperty(Data, "Description") Then
            sDescription = Data.Description
        End If

        If HasProperty(Data, "AllSteps_NotifyEmail") Then
            sAllStepsNotify = Data.AllSteps_NotifyEmail
        End If

        If HasProperty(Data, "Success_NotifyEmail") Then
            sSuccessNotify = Data.Success_NotifyEmail
        End If

        If HasProperty(Data, "Fail_NotifyEmail") Then
            sFailNotify = Data.Fail_NotifyEmail
        End If

        If HasProperty(Data, "AllSteps_NotifySMS") Then
            sAllStepsNotifySMS = Data.AllSteps_NotifySMS
        End If

        If HasProperty(Data, "Success_NotifySMS") Then
            sSuccessNotifySMS = Data.Success_NotifySMS
        End If

        If HasProperty(Data, "Fail_NotifySMS") Then
            sFailNotifySMS = Data.Fail_NotifySMS
        End If

        sAction = NZStr(Data.Action, "")

        ' The duplicate check blocks only when Action equals "add", compared case-insensitively.
        ' For any other action, an existing WorkflowID goes on to receive a new version.
        intCount = ExecSQLScalar("SELECT COUNT(*) FROM tblWFConfigMain WHERE WorkflowID = " & SQLQuotes(sWorkflowID, DBType.DBStringN) & ";", 240, False, "")
        If intCount > 0 AndAlso String.Compare(sAction, "add", True) = 0 Then
            ModuleLog("HRJSON.ashx.InsUpdWorkflowDetails(): Similar Workflow ID exists in tblWFConfigMain.", SeverityLvl.DebugInfo, False, False)
            SendJSON(ResultCodes.GeneralError, "Similar Workflow ID already exists. Please choose another Workflow ID.", "Similar Workflow ID already exists. Please choose another Workflow ID.", False, True) : Exit Sub
        End If

        'Save main
        strSQL = "INSERT INTO tblWFConfigMain (WorkflowID, VersionNo, ActiveOn, Description, Category, AllSteps_NotifyEmail, AllSteps_NotifySMS, Success_NotifyEmail, Success_NotifySMS, Fail_NotifyEmail, Fail_NotifySMS, CreatedBy, CreatedDate, Status) " & _
            "VALUES (" & SQLQuotes(sWorkflowID, DBType.DBStringN) & ", (SELECT COUNT(*) + 1 FROM tblWFConfigMain WHERE WorkflowID = " & SQLQuotes(sWorkflowID, DBType.DBStringN) & "), " & SQLQuotes(sActiveOn, DBType.DBDateTime) & ", " & SQLQuotes(sDescription, DBType.DBStringN) & ", " & _
            SQLQuotes(sCategory, DBType.DBStringN) & ", " & SQLQuotes(sAllStepsNotify, DBType.DBStringN) & ", " & SQLQuotes(sAllStepsNotifySMS, DBType.DBStringN) & ", " & SQLQuotes(sSuccessNotify, DBType.DBStringN) & ", " & SQLQuotes(sSuccessNotifySMS, DBType.DBStringN) & ", " & SQLQuotes(sFailNotify, DBType.DBStringN) & ", " & SQLQuotes(sFailNotifySMS, DBType.DBStringN) & ", " & GetCurrentLoginID & ", " & _
            "GETDATE(), 1);"

        ' VersionNo is computed inside the INSERT as COUNT(*)+1 for this WorkflowID. With versions
        ' 1 and 2 stored, the new row gets 3. Status is 1 and CreatedBy is the current login ID.
        ' Steps are written only if this insert affects a row.
        If ExecSQLNonQuery(strSQL, 240, False, "") > 0 Then
            ' Each step gets StepNo i+1, so the first array element is step 1. Its VersionNo is
            ' MAX(VersionNo) for the workflow, read at the moment the step is inserted.
            arrSteps = Data.Steps
            For i = 0 To arrSteps.Length - 1
                strSQL = "INSERT INTO tblWFConfigSteps (WorkflowID, VersionNo, StepNo, StepDescription, StepOwnerInfo, StepInfo1, StepInfo2, StepInfo3) " & _
                            "VALUES (" & SQLQuotes(sWorkflowID, DBType.DBStringN) & ", (SELECT MAX(VersionNo) FROM tblWFConfigMain WHERE WorkflowID = " & SQLQuotes(sWorkflowID, DBType.DBStringN) & "), " & _
                            i + 1 & ", " & SQLQuotes(arrSteps(i).stepdescription, DBType.DBStringN) & ", " & SQLQuotes(arrSteps(i).stepownerinfo, DBType.DBStringN) & ", " & SQLQuotes(arrSteps(i).stepinfo1, DBType.DBStringN) & ", " & SQLQuotes(arrSteps(i).stepinfo2, DBType.DBStringN) & ", " & SQLQuotes(arrSteps(i).stepinfo3, DBType.DBStringN) & ");"
                If ExecSQLNonQuery(strSQL, 240, False, "") = 0 Then
                    ' The log and the reply report the zero-based index i. A failure on the first
                    ' step therefore says "step 0", even though its stored StepNo is 1.
                    ModuleLog("HRJSON.ashx.InsUpdWorkflowDetails(): Error updating workflow step " & i & ". Please contact the administrator for support. Query: " & strSQL, SeverityLvl.DebugInfo, False, False)
                    SendJSON(ResultCodes.GeneralError, "Error updating workflow step " & i & ". Please contact the administrator for support.", "Error updating workflow step " & i & ". Please contact the administrator for support.", False, True) : Exit Sub
                End If
            Next
            SendJSON(ResultCodes.Success, "Workflow updated successfully.", "", False, True)
        Else
            ModuleLog("HRJSON.ashx.InsUpdWorkflowDetails(): Error updating workflow. Please contact the administrator for support. Query: " & strSQL, SeverityLvl.DebugInfo, False, False)
            ' A failed header insert replies NoChange rather than GeneralError, and no steps are
            ' written.
            SendJSON(ResultCodes.NoChange, "Error updating workflow. Please contact the administrator for support.", "Error updating workflow. Please contact the administrator for support.", False, True) : Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Joins the array elements with Chr(149) as the separator. For example, ["A","B"] becomes
    ''' "A"+sep+"B"+sep, and then the trailing separator is cut off. An empty array returns "".
    ''' </summary>
    Private Function ArrayToStr(ByVal arr As Array) As String

        Dim str As String = String.Empty

        If arr.Length > 0 Then
            For Each s In arr
                str &= s & NZStr(Chr(149), "")
            Next
        Else
            str = ""
        End If

        If Not String.IsNullOrEmpty(str) Then
            ' Remove drops everything from the last separator onward, which is only the separator
            ' appended after the final element.
            str = str.Remove(str.LastIndexOf(NZStr(Chr(149), "")))
        End If

        Return str
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into quoted values joined by ", ". For example, "a, b" yields
    ''' SQLQuotes("a") &amp; ", " &amp; SQLQuotes("b"), each part trimmed first. Input with no comma
    ''' is quoted as-is, untrimmed.
    ''' </summary>
    Friend Function BuildLikeClause(ByVal input As String) As String
        Dim output As String = String.Empty

        If input.Contains(",") Then
            Dim inputs() As String = input.Split(",")

            For i As Integer = 0 To inputs.Length - 1
                output &= SQLQuotes(Trim(inputs(i)), DBType.DBStringN)
                If i < inputs.Length - 1 Then
                    output &= ", "
                End If
            Next
        Else
            output = SQLQuotes(input, DBType.DBStringN)
        End If

        Return output
    End Function
End Class

''' <summary>
''' Streams a file stored under sFileDir in a per-person folder. Parameter F names the file and
''' optional C names a transaction; when access or path checks fail, a placeholder image is sent
''' instead.
''' </summary>
Public Class HRImage
    Implements System.Web.IHttpHandler

    ReadOnly Property IsReusable As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' Reuse is possible because the class keeps no fields, so no state carries from one
            ' request to the next.
            Return True
        End Get
    End Property

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        Dim ContentType As String = String.Empty
        Dim strFilename, strFileExt As String
        Dim CurrentTID As String
        Dim PersonID As Integer
        Dim H_Content As String
        Dim Filepath As String
        Dim PersonDir, FileDir As String

        'Retrieve Filename
        strFilename = context.Request.Params("F")
        CurrentTID = context.Request.Params("C")

        'Retrieve full path
        If String.IsNullOrEmpty(CurrentTID) Then
            ' Without C, the file is looked up in the current person's Temp folder, i.e.
            ' sFileDir\<PersonID>\Temp\<F>.
            PersonDir = sFileDir & IO.Path.DirectorySeparatorChar & GetCurrentPersonID
            FileDir = PersonDir & IO.Path.DirectorySeparatorChar & "Temp"
            Filepath = FileDir & IO.Path.DirectorySeparatorChar & strFilename
        Else
            ' With C, the owning PersonID comes from tblHRLVTran and the folder is
            ' sFileDir\<PersonID>\TID_<C>. A missing transaction makes PersonID 0, so that path
            ' points into sFileDir\0.
            PersonID = ExecSQLScalar("SELECT PersonID FROM tblHRLVTran WHERE TranID = " & SQLQuotes(CurrentTID, DBType.DBStringN), 240, False, "")
            PersonDir = sFileDir & IO.Path.DirectorySeparatorChar & PersonID
            FileDir = PersonDir & IO.Path.DirectorySeparatorChar & "TID_" & CurrentTID
            Filepath = FileDir & IO.Path.DirectorySeparatorChar & strFilename
            'Another person's transaction is for HR admins only
            If PersonID <> GetCurrentPersonID AndAlso NZInt(ExecSQLScalar("SELECT dbo.fnHR_IsHRAdmin(" & GetCurrentLoginID & ");", 240, False, ""), 0) = 0 Then Filepath = String.Empty
        End If


        'Retrieve Extensiion
        strFileExt = IO.Path.GetExtension(strFilename)

        ' Both checks run on normalised full paths. A C or F whose ".." segments leave the
        ' expected folder fails here. An emptied Filepath makes GetFullPath throw, IsWithinFolder
        ' returns False, and noimg.png is sent.
        If Not IsWithinFolder(PersonDir, FileDir) OrElse Not IsWithinFolder(FileDir, Filepath) OrElse Not IO.File.Exists(Filepath) Then
            Filepath = context.Request.MapPath("../img/noimg.png")
            strFileExt = ".png"
        End If

        'Retrieve ContentType based on Extension
        Select Case strFileExt.TrimStart("."c).ToUpper
            ' The type is chosen from the extension without its dot, compared in upper case. Any
            ' other extension is sent as application/octet-stream.
            Case "PDF" : ContentType = "application/pdf"
            Case "GIF" : ContentType = "image/gif"
            Case "JPG" : ContentType = "image/jpeg"
            Case "PNG" : ContentType = "image/png"
            Case Else : ContentType = "application/octet-stream"
        End Select


        System.Web.HttpContext.Current.Response.ContentType = ContentType

        If ContentType.Equals("application/msword") Then
            H_Content = "attachment; filename*=UTF-8''" & System.Web.HttpUtility.UrlEncode(strFilename, System.Text.Encoding.UTF8)
        Else
            ' The header carries the requested F name, URL-encoded as UTF-8, even when the
            ' placeholder image is what gets written.
            H_Content = "inline; filename*=UTF-8''" & System.Web.HttpUtility.UrlEncode(strFilename, System.Text.Encoding.UTF8)
        End If

        System.Web.HttpContext.Current.Response.AddHeader("Content-Disposition", H_Content)

        Dim fi As New IO.FileInfo(Filepath)
        ' FileInfo resolves Filepath to a full path before the file is written to the response.
        System.Web.HttpContext.Current.Response.WriteFile(fi.FullName)

    End Sub

    ''' <summary>
    ''' Reports whether path resolves to a location inside baseDir, comparing ordinally and ignoring
    ''' case. Any exception, such as one from an empty or malformed path, yields False.
    ''' </summary>
    Private Function IsWithinFolder(ByVal baseDir As String, ByVal path As String) As Boolean
        Try
            ' The trailing separator stops a sibling prefix from matching. Without it, base
            ' C:\files\12 would accept C:\files\123\x.
            Dim fullBase As String = IO.Path.GetFullPath(baseDir).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            Dim fullPath As String = IO.Path.GetFullPath(path)
            Return fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the file name of the first .jpg in sFileDir\RTGID\img whose upper-cased path lacks
    ''' "MAP". It returns "" when the folder is missing or no file qualifies.
    ''' </summary>
    Friend Function GetMainImage(ByVal RTGID As String) As String

        Dim imgPath As String
        Dim img As String

        imgPath = sFileDir & "\" & RTGID & "\img"

        Dim objImageDirInfo As New IO.DirectoryInfo(imgPath)
        If objImageDirInfo.Exists Then
            For Each img In IO.Directory.GetFiles(imgPath, "*.jpg")
                ' The test runs on the full path returned by GetFiles, not just the file name. A
                ' "map" anywhere in the directory part therefore excludes every file.
                If Not img.ToUpper.Contains("MAP") Then
                    Return IO.Path.GetFileName(img)
                End If
            Next
        End If


        Return ""

    End Function


End Class
