Imports JsonFx.Json
Imports System.Web
Imports System.Web.SessionState
Imports System.Dynamic
Imports System.IO

Imports System.Data
Imports System.Data.SqlClient
Imports System.IO.Path
Imports System.Configuration
Imports System.Security.AccessControl

''' <summary>
''' Serves the leave-management AJAX calls. It takes a JSON payload from the "data" form field,
''' parses it into a late-bound object with JsonFx, and dispatches on the "Action" request parameter
''' to one private method per operation. Each method builds a T-SQL batch from the payload and the
''' current login, runs it into a DataTable, wraps that table in a JSONRetTbl on an ExpandoObject
''' and answers with SendJSON_Dynamic. The class fields strSQL, DT and DT2 are scratch state shared
''' by those methods within one request. IsReusable returns False, so every request gets a fresh
''' instance and these fields never carry over between requests.
''' </summary>
Public Class LeaveJSON : Implements System.Web.IHttpHandler, IReadOnlySessionState
    ''' <summary>
    ''' Shared SQL text for the action methods. ProcessRequest declares its own local strSQL, which
    ''' hides this field inside that method, so the inline GetLeaveCategory query never touches it.
    ''' </summary>
    Dim strSQL As String = String.Empty
    ''' <summary>
    ''' Receives the result set of most queries. Callers read DT.Rows(0) directly, so they rely on
    ''' the batch returning at least one row.
    ''' </summary>
    Dim DT As DataTable = Nothing
    ''' <summary>
    ''' Used only by InsUpdLeaveInfo for the post-check result, so the insert result held in DT is
    ''' still available for the final reply.
    ''' </summary>
    Dim DT2 As DataTable = Nothing

    ''' <summary>
    ''' Runs the steps in a fixed order: the web part access check, then reading and parsing the
    ''' payload, then dispatching on Action. Every branch must send exactly one reply, or the client
    ''' waits until timeout.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' None of the action methods has its own handler, so a runtime error raised in any of them
        ' propagates back here and lands at ErrorHandler.
        On Error GoTo ErrorHandler

        'Bail if no access for this webpart!
        If Len(NZStr(HttpContext.Current.Items("WebPartID"), "")) <= 0 Then SendJSON(ResultCodes.NoAccess, "AJAX Error", "", False, True) : Exit Sub

        ' Late-bound, so members such as Data.PID are resolved at run time. Optional members are
        ' therefore guarded with HasProperty or GetProperty before they are used.
        Dim Data As Object
        Dim Reader As JsonReader = New JsonReader
        ' This local hides the class field of the same name for the rest of ProcessRequest.
        Dim strSQL As String

        'This is a bug fix for IE cross domain post issue
        Dim strData As String
        ' Only a Nothing form value triggers the fallback reader. An empty string is passed on to
        ' the JSON reader as it is.
        If context.Request.Form("data") Is Nothing Then
            strData = GetPOSTParams_IECrossDomain_BugFix(context.Request)("data")
        Else
            strData = context.Request.Form("data")
        End If

        ' A malformed payload raises an error here and goes to ErrorHandler before any action
        ' runs.
        Data = Reader.Read(strData)

        ' Filled only by the GetLeaveCategory branch.
        Dim dtCategories As DataTable = Nothing

        ' Params searches the query string, the form, cookies and server variables. The match is
        ' exact and case-sensitive, so any other spelling falls to Case Else.
        Select Case context.Request.Params("Action")
            Case "GetMovementChartInfo"
                GetMovementChartInfo(Data)

            Case "InsUpdLeaveCategory"
                InsUpdLeaveCategory(Data, strData)

            Case "GetLeaveCategory"
                ' Returns every row and column of tblHRLVCat. No field of the payload filters it.
                strSQL = "SELECT * FROM tblHRLVCat;"
                ExecSQLDR(strSQL, dtCategories, 240, False, "")
                Dim objResult As Object = New ExpandoObject()
                objResult.Tbl = New JSONRetTbl(dtCategories, False, False)
                SendJSON_Dynamic(ResultCodes.Success, "", objResult, False, True)

            Case "InsUpdLeaveInfo"
                InsUpdLeaveInfo(Data)

            Case "CreditDebitLeave"
                CreditDebitLeave(Data)

            Case "GetLeaveApplications"
                GetLeaveApplications(Data)

            Case "CancelLeave"
                CancelLeave(Data)

            Case "GetAllApplicationsForApprover"
                GetAllApplicationsForApprover(Data)

            Case "GetEmployees"
                GetEmployees(Data)

            Case "GetFileListByTranID"
                GetFileListByTranID(Data)

            Case Else
                ' if none of the SendJSON* methods have been called yet then the client won't get an answer (& request will hang until timeout)
                SendJSON(ResultCodes.NoAction, "Invalid JSON action")

        End Select
        ' Stops the normal path from falling into ErrorHandler, which would send a second reply.
        Exit Sub
ErrorHandler:
        ' Logged at urgent severity with the error number and description. The client receives
        ' only the generic message below.
        ModuleLog("Error in LeaveJSON.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotifyUrgent, False, False)
        SendJSON(ResultCodes.CriticalServerError, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)

    End Sub

    ''' <summary>
    ''' Lists the files stored for one transaction and gives each a download link. The folder comes
    ''' from the payload's LookupCat and TranID, and each link points at FileHandler.ashx. For
    ''' example, LookupCat "LeaveSettings", TranID 42 and a file named "a b.pdf" give
    ''' "../FileHandler.ashx?Action=DownloadFileTranID&amp;cat=LeaveSettings&amp;tid=42&amp;FN=a+b.pdf",
    ''' because UrlEncode turns the space into "+".
    ''' </summary>
    Private Sub GetFileListByTranID(ByVal Data As Object)
        Dim LookupCat As String = NZStr(Data.LookupCat, "")
        ' A missing or non-numeric TranID becomes 0, and 0 is still passed on to build the folder
        ' path.
        Dim TranID As Integer = NZInt(Data.TranID, 0)
        Dim folder As String
        folder = GetFileUploadFolderPath(LookupCat, TranID)

        ' The columns exist before the folder check, so a missing folder still yields an empty
        ' two-column table with a Success reply.
        Dim dtResult As New DataTable
        dtResult.Columns.Add("Filename")
        dtResult.Columns.Add("URL")

        If Directory.Exists(folder) Then
            Dim DirInfo As DirectoryInfo = New DirectoryInfo(folder)
            Dim FileInfo As FileInfo
            ' The link is relative ("../"), so it resolves against the calling page's location
            ' rather than this handler's.
            Dim SearchPath As String = "../FileHandler.ashx?Action=DownloadFileTranID&cat=" & HttpUtility.UrlEncode(LookupCat) & "&tid=" & TranID & "&FN="
            Dim row As DataRow
            ' GetFiles lists only the top level of the folder. Files in subfolders are not
            ' returned.
            For Each FileInfo In DirInfo.GetFiles
                row = dtResult.NewRow
                row("Filename") = FileInfo.Name
                row("URL") = SearchPath & HttpUtility.UrlEncode(FileInfo.Name)
                dtResult.Rows.Add(row)
            Next
        End If


        Dim objResult As Object = New ExpandoObject()
        objResult.Tbl = New JSONRetTbl(dtResult, False, False)

        SendJSON_Dynamic(ResultCodes.Success, "", objResult, False, True)

    End Sub

    ''' <summary>
    ''' Returns the approved leave that overlaps the requested month. A row matches when it starts
    ''' before the first day of the next month and ends on or after the first day of the month. For
    ''' example, Month 3 of year Y compares against the first of month 4 and the first of month 3.
    ''' For Month 12, DateSerial rolls month 13 over to January of Y+1. The inner joins drop any
    ''' transaction whose category name has no matching tblHRLookup Description, or whose person is
    ''' missing from vwCtcPRoles. Rows come back ordered by person and then by start date, so each
    ''' person's entries are contiguous.
    ''' </summary>
    Private Sub GetMovementChartInfo(ByVal Data As Object)
        strSQL = "SELECT DisplayName, T.PersonID, T.RawJSON, CaseStatus, LookupKey, CT.Name " _
                    & "FROM tblHRLVTran T " _
                        & "INNER JOIN tblHRLVCat CT ON T.CatID = CT.CatID " _
                        & "INNER JOIN tblHRLookup L ON CT.Name = L.Description " _
                        & "INNER JOIN vwCtcPRoles P ON T.PersonID = P.PersonID " _
                        & "INNER JOIN tblWFCases C ON T.CaseID = C.CaseID " _
                    & "WHERE AppStartDate < " & SQLQuotes(DateSerial(NZInt(Data.Year, 0), NZInt(Data.Month, 0) + 1, 1), DBType.DBDate) _
                    & " AND AppEndDate >= " & SQLQuotes(DateSerial(NZInt(Data.Year, 0), NZInt(Data.Month, 0), 1), DBType.DBDate) _
                    & " AND AppType = 'AP' " _
                    & "AND T.Status = 1 " _
                    & "AND CaseStatus NOT IN ('EndFail') " _
                    & "ORDER BY T.PersonID ASC, AppStartDate ASC;"
        ' Fills the shared DT. The query text is logged at debug level after the reply object is
        ' built.
        Call ExecSQLDR(strSQL, DT, 240, False, "")
        Dim objResult As Object = New ExpandoObject()
        objResult.Tbl = New JSONRetTbl(DT, False, False)
        ModuleLog("LeaveJSON.ashx.GetMovementChartInfo(): Movement chart retrieved successfully. Query: " & strSQL, SeverityLvl.DebugInfo, False, False)
        SendJSON_Dynamic(ResultCodes.Success, "Movement chart retrieved successfully.", objResult, False, True)
    End Sub

    ''' <summary>
    ''' Creates or edits a leave category. A CatID above 0 updates that row; otherwise a new
    ''' category is inserted. The client supplies amounts in days, and the SQL batch converts them
    ''' to minutes by multiplying by the HRSettings/MinsPerDay lookup value. The reply is a table
    ''' with a Success column that the client must inspect, because the handler result code is
    ''' Success in every case.
    ''' </summary>
    Private Sub InsUpdLeaveCategory(ByVal Data As Object, ByVal RawJSON As String)

        Dim strName As String = ""
        Dim strDescription As String = ""

        Dim intCatID As Integer = 0

        Dim intBaseTimeAmtDays As Integer = 0
        ' Optional numeric settings are kept as strings so that an empty value can become SQL NULL
        ' instead of 0.
        Dim strMaxTimeAmtDays As String = String.Empty
        Dim strCFTimeAmtDays As String = String.Empty

        Dim strCFExpiryDefault As String = String.Empty
        Dim strDuration As String = ""
        Dim strEmpGroup As String = ""

        Dim strProrateEnter As String = ""
        Dim strProrateLeave As String = ""
        Dim strOthers As String = ""

        Dim strAdvance As String = String.Empty

        Dim strWorkflow As String = ""
        Dim strInstruction As String = ""
        Dim strGender As String = String.Empty
        Dim strAgeFrom As String = String.Empty
        Dim strAgeTo As String = String.Empty
        Dim strNationality As String = String.Empty
        Dim intServingNS As Integer = 0
        Dim strPerTransMinTimeAmtDays As String = String.Empty
        Dim strPerTransMaxTimeAmtDays As String = String.Empty

        strName = NZStr(Data.Name, "")
        strDescription = NZStr(Data.Description, "")

        ' A non-numeric or missing base amount becomes 0 and is stored as 0 minutes, never NULL.
        intBaseTimeAmtDays = NZInt(Data.BaseTimeAmtDays, 0)
        strMaxTimeAmtDays = NZStr(Data.MaxTimeAmtDays, "")
        strCFTimeAmtDays = NZStr(Data.CFTimeAmtDays, "")

        strCFExpiryDefault = NZStr(Data.CFExpiryDefault, "")
        strDuration = NZStr(Data.Duration, "")
        strEmpGroup = NZStr(Data.EmpGroup, "")

        strProrateEnter = NZStr(Data.ProrateEnter, "")
        strProrateLeave = NZStr(Data.ProrateLeave, "")
        strOthers = NZStr(Data.Others, "")

        strAdvance = NZStr(Data.AdvanceTimeAmtDays, "")

        strWorkflow = NZStr(Data.WorkflowID, "")
        strInstruction = NZStr(Data.Instruction, "")
        strGender = NZStr(Data.ApplicableGender, "")
        intServingNS = NZInt(Data.ServingNS, 0)
        strAgeFrom = NZStr(Data.ChildAgeFrom, "")
        strAgeTo = NZStr(Data.ChildAgeTo, "")
        strNationality = NZStr(Data.ChildNationality, "")

        strPerTransMinTimeAmtDays = NZStr(Data.PerTransMinTimeAmtDays, "")
        strPerTransMaxTimeAmtDays = NZStr(Data.PerTransMaxTimeAmtDays, "")

        ' Without a CatID member the request always takes the insert path.
        If HasProperty(Data, "CatID") Then intCatID = NZInt(Data.CatID, 0)

        ' Batch preamble. Each optional value is SET only when its text is non-empty, so an empty
        ' field stays NULL, and NULL times MinsPerDay is still NULL. For example, MaxTimeAmtDays
        ' "14" with MinsPerDay 480 gives 6720. MaxTimeAmtDays and CFTimeAmtDays pass through NZInt
        ' here, so non-numeric text becomes 0. Advance, the age bounds and the per-transaction
        ' limits are converted by CONVERT(int, ...) inside SQL, so non-numeric text for those
        ' makes the batch raise an error instead.
        strSQL = "DECLARE @Desc nvarchar(MAX) = NULL, @MaxTimeAmtDays int = NULL, @CFTimeAmtDays int = NULL, @ProrateEnter nvarchar(50) = NULL, @ProrateLeave nvarchar(50) = NULL, @Advance int = NULL, @MinsPerDay int, @Others nvarchar(200) = NULL, @Instruction nvarchar(MAX) = NULL, @AgeFrom int = NULL, @AgeTo int = NULL, @ChildNationality nvarchar(50) = NULL, @PerTransMinTimeAmtDays smallint = NULL, @PerTransMaxTimeAmtDays int = NULL, @Success bit = 0, @RetMsg nvarchar(500) = ''; IF LEN(" & SQLQuotes(strDescription, DBType.DBStringN) & ") > 0 SET @Desc = " & SQLQuotes(strDescription, DBType.DBStringN) & "; IF LEN(" & SQLQuotes(strMaxTimeAmtDays, DBType.DBStringN) & ") > 0 SET @MaxTimeAmtDays = " & NZInt(strMaxTimeAmtDays, 0) & "; IF LEN(" & SQLQuotes(strCFTimeAmtDays, DBType.DBStringN) & ") > 0 SET @CFTimeAmtDays = " & NZInt(strCFTimeAmtDays, 0) & "; IF LEN(" & SQLQuotes(strProrateEnter, DBType.DBStringN) & ") > 0 SET @ProrateEnter = " & SQLQuotes(strProrateEnter, DBType.DBStringN) & "; IF LEN(" & SQLQuotes(strProrateLeave, DBType.DBStringN) & ") > 0 SET @ProrateLeave = " & SQLQuotes(strProrateLeave, DBType.DBStringN) & "; IF LEN(" & SQLQuotes(strAdvance, DBType.DBStringN) & ") > 0 SET @Advance = CONVERT(int, " & SQLQuotes(strAdvance, DBType.DBStringN) & "); IF LEN(" & SQLQuotes(strOthers, DBType.DBStringN) & ") > 0 SET @Others = " & SQLQuotes(strOthers, DBType.DBStringN) & "; IF LEN(" & SQLQuotes(strInstruction, DBType.DBStringN) & ") > 0 SET @Instruction = " & SQLQuotes(strInstruction, DBType.DBStringN) & "; IF LEN(" & SQLQuotes(strAgeFrom, DBType.DBStringN) & ") > 0 SET @AgeFrom = CONVERT(int, " & SQLQuotes(strAgeFrom, DBType.DBStringN) & "); IF LEN(" & SQLQuotes(strAgeTo, DBType.DBStringN) & ") > 0 SET @AgeTo = CONVERT(int, " & SQLQuotes(strAgeTo, DBType.DBStringN) & "); IF LEN(" & SQLQuotes(strNationality, DBType.DBStringN) & ") > 0 SET @ChildNationality = " & SQLQuotes(strNationality, DBType.DBStringN) & "; IF LEN(" & SQLQuotes(strPerTransMinTimeAmtDays, DBType.DBStringN) & ") > 0 SET @PerTransMinTimeAmtDays = CONVERT(int, " & SQLQuotes(strPerTransMinTimeAmtDays, DBType.DBStringN) & "); IF LEN(" & SQLQuotes(strPerTransMaxTimeAmtDays, DBType.DBStringN) & ") > 0 SET @PerTransMaxTimeAmtDays = CONVERT(int, " & SQLQuotes(strPerTransMaxTimeAmtDays, DBType.DBStringN) & ");SELECT @MinsPerDay = Description FROM tblHRLookup WHERE LookupCat = 'HRSettings' AND LookupKey = 'MinsPerDay';"
        If intCatID > 0 Then ' update
            ' The update never changes Name or EmpGroup. @@ROWCOUNT 0 means no row has that CatID.
            ' Both outcomes SELECT one row of Success, SuccessMsg and FailMsg and then RETURN.
            strSQL &= "UPDATE tblHRLVCat SET Description = @Desc, BaseTimeAmt = " & intBaseTimeAmtDays & " * @MinsPerDay, MaxTimeAmt = CASE @MaxTimeAmtDays WHEN NULL THEN NULL ELSE @MaxTimeAmtDays * @MinsPerDay END, CFTimeAmt = @CFTimeAmtDays * @MinsPerDay, CFExpiryDefault = " & SQLQuotes(strCFExpiryDefault, DBType.DBStringN) & ", Duration = " & SQLQuotes(strDuration, DBType.DBStringN) & ", ProrateEnter = @ProrateEnter, ProrateLeave = @ProrateLeave, Others = @Others, AdvanceTimeAmt = CASE WHEN @Advance IS NULL THEN NULL ELSE @Advance * @MinsPerDay END, WorkflowID = " & SQLQuotes(strWorkflow, DBType.DBStringN) & ", Instruction = @Instruction, ApplicableGender = " & SQLQuotes(strGender, DBType.DBStringN) & ", ServingNS = " & intServingNS & ", ChildAgeFrom = @AgeFrom, ChildAgeTo = @AgeTo, ChildNationality = @ChildNationality, PerTransMinTimeAmt = @PerTransMinTimeAmtDays * @MinsPerDay, PerTransMaxTimeAmt = @PerTransMaxTimeAmtDays * @MinsPerDay, ModifiedBy = " & GetCurrentLoginID() & ", ModifiedDate = GETDATE() WHERE CatID = " & intCatID & "; IF @@ROWCOUNT = 0 BEGIN SELECT 0 AS Success, 'Leave category updated unsuccessfully.' AS FailMsg, '' AS SuccessMsg; RETURN; END ELSE BEGIN SELECT 1 AS Success, 'Leave category updated successfully.' AS SuccessMsg, '' AS FailMsg; RETURN; END"

        Else ' insert
            ' Before inserting, an existing row with the same Name and EmpGroup is reported as a
            ' failure. After a successful insert, SCOPE_IDENTITY supplies the new CatID for
            ' spHRLV_ApplicablePersons, and that procedure's result set becomes the reply table,
            ' including the Success column checked below.
            strSQL &= " DECLARE @CatID int = 0; IF EXISTS(SELECT * FROM tblHRLVCat WHERE Name = " & SQLQuotes(strName, DBType.DBStringN) & " AND EmpGroup = " & SQLQuotes(strEmpGroup, DBType.DBStringN) & ") BEGIN SELECT 0 AS Success, 'There is already an existing leave category in the system.' AS FailMsg, '' AS SuccessMsg; RETURN; END ELSE BEGIN INSERT INTO tblHRLVCat (Name, Description, BaseTimeAmt, MaxTimeAmt, CFTimeAmt, CFExpiryDefault, Duration, EmpGroup, ProrateEnter, ProrateLeave, Others, AdvanceTimeAmt, WorkflowID, Instruction, ApplicableGender, ServingNS, ChildAgeFrom, ChildAgeTo, ChildNationality, PerTransMinTimeAmt, PerTransMaxTimeAmt, CreatedBy, CreatedDate) VALUES (" & SQLQuotes(strName, DBType.DBStringN) & ", @Desc, " & intBaseTimeAmtDays & " * @MinsPerDay, CASE WHEN @MaxTimeAmtDays IS NULL THEN NULL ELSE @MaxTimeAmtDays * @MinsPerDay END, @CFTimeAmtDays * @MinsPerDay, " & SQLQuotes(strCFExpiryDefault, DBType.DBStringN) & ", " & SQLQuotes(strDuration, DBType.DBStringN) & ", " & SQLQuotes(strEmpGroup, DBType.DBStringN) & ", @ProrateEnter, @ProrateLeave, @Others, CASE WHEN @Advance IS NULL THEN NULL ELSE @Advance * @MinsPerDay END, " & SQLQuotes(strWorkflow, DBType.DBStringN) & ", @Instruction, " & SQLQuotes(strGender, DBType.DBStringN) & ", " & intServingNS & ", @AgeFrom, @AgeTo, @ChildNationality, @PerTransMinTimeAmtDays * @MinsPerDay, @PerTransMaxTimeAmtDays * @MinsPerDay, " & GetCurrentLoginID() & ", GETDATE()); SELECT @CatID = SCOPE_IDENTITY(); END IF @CatID = 0 BEGIN SELECT 0 AS Success, 'Leave category updated unsuccessfully.' AS FailMsg, '' AS SuccessMsg; RETURN; END ELSE BEGIN EXEC dbo.spHRLV_ApplicablePersons @CatID, " & GetCurrentLoginID() & "; END"

        End If

        ExecSQLDR(strSQL, DT, 240, False, "")

        Dim objResult As Object = New ExpandoObject()
        objResult.Tbl = New JSONRetTbl(DT, False, False)

        ' Indexes row 0 without checking the row count. A failure is logged with the full SQL at
        ' debug level, but the reply below is still sent.
        If NZInt(DT.Rows(0).Item("Success"), 0) <> 1 Then
            ModuleLog("Error in LeaveJSON.ashx.InsUpdLeaveCategory(). Query: " & strSQL, SeverityLvl.DebugInfo, False, False)
        End If
        SendJSON_Dynamic(ResultCodes.Success, "", objResult, False, True)
    End Sub

    ''' <summary>
    ''' Saves a leave application in stages: pre-check, insert or update, cancelling the superseded
    ''' transaction, post-check, then moving the attachments. A stage that fails sends its own table
    ''' and exits. The method does not roll back earlier database stages, so a post-check failure
    ''' leaves the new transaction stored.
    ''' </summary>
    Private Sub InsUpdLeaveInfo(ByVal Data As Object)
        Dim strNewFileUploadFolder As String
        Dim ListOfFolders() As String
        Dim strSourceFolder As String
        Dim ListOfFiles() As String

        Dim hasAttachment As String = String.Empty

        Dim objResult As Object = New ExpandoObject()
        'Error check for Data.Attachment
        If HasProperty(Data, "Attachment") Then
            ModuleLog("zzz Data.Attachment: " & NZStr(Data.Attachment, ""), SeverityLvl.ErrorNotify, False, False)
            If Len(NZStr(Data.Attachment, "")) = 0 Then
                hasAttachment = "False"
            Else
                hasAttachment = "True"
            End If
        Else
            hasAttachment = "NULL"
        End If

        ' The person is Data.PID when that is non-empty; otherwise it is looked up from the
        ' current login. spHRLV_PreCheck returns its verdict through OUTPUT parameters, which the
        ' final SELECT turns into a one-row Success/RetMsg table.
        strSQL = "DECLARE @Success bit, @RetMsg nvarchar(500), @PersonID integer = 0; IF LEN(" & SQLQuotes(Data.PID, DBType.DBStringN) & ") > 0 SET @PersonID = " & SQLQuotes(Data.PID, DBType.DBNumeric) & " ELSE SELECT @PersonID = PersonID FROM vwCtcPRoles WHERE LoginID = " & GetCurrentLoginID() & "; EXEC dbo.spHRLV_PreCheck " & SQLQuotes(Data.CatID, DBType.DBNumeric) & ", @PersonID, " & SQLQuotes(Data.TranID, DBType.DBNumeric) & ", " & SQLQuotes(Data.NoOfDays, DBType.DBNumeric) & ", " & SQLQuotes(Data.StartDate, DBType.DBStringN) & ", " & SQLQuotes(Data.EndDate, DBType.DBStringN) & "," & SQLQuotes(Data.Dates, DBType.DBStringN) & ", @Success OUTPUT, @RetMsg OUTPUT; SELECT @Success AS Success, @RetMsg AS RetMsg"
        ModuleLog("zzz InsUpdLeaveInfo spHRLV_PreCheck: " & strSQL, SeverityLvl.ErrorNotify, False, False)

        Call ExecSQLDR(strSQL, DT, 240, False, "")
        ' NZInt maps a NULL Success to 0, so a NULL verdict is treated as failure as well.
        If NZInt(DT.Rows(0).Item("Success"), 0) = 0 Then ' failure, expecting 1 for success
            objResult.Tbl = New JSONRetTbl(DT, False, False)
            SendJSON_Dynamic(ResultCodes.ErrorNotify, DT.Rows(0).Item("RetMsg"), objResult, False, True)
            Exit Sub
        End If

        ' Clears the pre-check rows so that DT holds only the insert result when it is reused.
        DT.Clear()

        ' An empty PID is passed as 0. The procedure's result must include Success, RetMsg and
        ' TranID, because all three are read from row 0 later.
        strSQL = "EXEC dbo.spHRLV_InsUpdLeaveInfo " & SQLQuotes(Data.StartDate, DBType.DBStringN) & ", " & SQLQuotes(Data.EndDate, DBType.DBStringN) & ", " & SQLQuotes(Data.Reason, DBType.DBStringN) & ", " & SQLQuotes(Data.CoverPerson, DBType.DBStringN) & ", " & SQLQuotes(Data.CC, DBType.DBStringN) & ", " & SQLQuotes(Data.Dates, DBType.DBStringN) & ", " & SQLQuotes(Data.CatID, DBType.DBNumeric) & ", " & SQLQuotes(Data.Category, DBType.DBStringN) & ", " & SQLQuotes(Data.NoOfDays, DBType.DBNumeric) & ", " & IIf(Len(Data.PID) = 0, 0, SQLQuotes(Data.PID, DBType.DBNumeric)) & ", " & SQLQuotes(Data.UrgentFlag, DBType.DBStringN) & ", " & hasAttachment & ", " & SQLQuotes(GetCurrentLoginID(), DBType.DBNumeric) & "; "
        ModuleLog("zzz InsUpdLeaveInfo spHRLV_InsUpdLeaveInfo: " & strSQL, SeverityLvl.ErrorNotify, False, False)
        Call ExecSQLDR(strSQL, DT, 240, False, "")

        ' An insert failure is reported with DBOpGeneralError, unlike the pre-check's ErrorNotify.
        If NZInt(DT.Rows(0).Item("Success"), 0) = 0 Then ' failure, expecting 1 for success
            objResult.Tbl = New JSONRetTbl(DT, False, False)
            SendJSON_Dynamic(ResultCodes.DBOpGeneralError, DT.Rows(0).Item("RetMsg"), objResult, False, True)
            Exit Sub
        End If

        ' A TranID above 0 means an existing application is being edited. The new transaction is
        ' already stored at this point, so the old one is cancelled with the given OutcomeDetails.
        ' Its OUTPUT slots are filled with the literals 0 and '', and its result is not read.
        If NZInt(Data.TranID, 0) > 0 Then
            strSQL = "EXEC dbo.spHRLV_CancelLeave " & SQLQuotes(Data.TranID, DBType.DBNumeric) & ", " & SQLQuotes(GetCurrentLoginID(), DBType.DBNumeric) & ", " & SQLQuotes(Data.OutcomeDetails, DBType.DBStringN) & ", 0, '';"
            Call ExecSQLNonQuery(strSQL, 240, False, "")
        End If


        ' ACCU ACCRUAL SECTION
        Dim NewTranID As Integer = NZInt(DT.Rows(0).Item("TranID"), 0)
        ' NewTranID is the TranID column of the insert result, or 0 if that is missing. The same
        ' id names the attachment folder below.
        strSQL = "EXEC dbo.spHRLV_PostCheck " & NewTranID & ";"
        ModuleLog("zzz InsUpdLeaveInfo spHRLV_PostCheck: " & strSQL, SeverityLvl.ErrorNotify, False, False)

        ' Uses DT2 so that DT keeps the insert result for the final reply.
        Call ExecSQLDR(strSQL, DT2, 240, False, "")
        If NZInt(DT2.Rows(0).Item("Success"), 0) = 0 Then ' failure, expecting 1 for success
            objResult.Tbl = New JSONRetTbl(DT2, False, False)
            ' A post-check failure is sent with ResultCodes.Success and the post-check message.
            ' The attachments are then left in their temporary folders.
            SendJSON_Dynamic(ResultCodes.Success, DT2.Rows(0).Item("RetMsg"), objResult, False, True)
            Exit Sub
        End If

        If HasProperty(Data, "Attachment") Then
            If Not String.IsNullOrEmpty(Data.Attachment) Then
                ' Attachment holds temporary folder keys separated by "•". For example, "abc•def•"
                ' splits into "abc", "def" and an empty string, and the empty entry is skipped by
                ' the Len check.
                ListOfFolders = NZStr(Data.Attachment, "").Split("•"c)
                ModuleLog("zzz Folders: " & NZStr(Data.Attachment, ""), SeverityLvl.DebugInfo, False, False)
                ' Same LeaveSettings/TranID folder that GetFileListByTranID lists when it is
                ' called with LookupCat "LeaveSettings".
                strNewFileUploadFolder = GetFileUploadFolderPath("LeaveSettings", NewTranID)
                ModuleLog("zzz Dest Folder: " & strNewFileUploadFolder, SeverityLvl.DebugInfo, False, False)

                If Not Directory.Exists(strNewFileUploadFolder) Then
                    Directory.CreateDirectory(strNewFileUploadFolder)
                End If

                For Each strFolder As String In ListOfFolders

                    'Loop through each folder
                    If Len(strFolder) > 0 Then

                        'Get the temp folder path
                        strSourceFolder = GetFileUploadTempFolderPath("LeaveSettings", strFolder)
                        ModuleLog("zzz Get Temp folder path from leave setting lookup (Source Folder): " & strSourceFolder, SeverityLvl.DebugInfo, False, False)

                        'Get the files
                        ListOfFiles = Directory.GetFiles(strSourceFolder)
                        ModuleLog("zzz Get files", SeverityLvl.DebugInfo, False, False)

                        For Each strFileName As String In ListOfFiles
                            ModuleLog("zzz Each file found", SeverityLvl.DebugInfo, False, False)
                            Dim fInfo As FileInfo = New FileInfo(strFileName)
                            ModuleLog("zzz File Info created", SeverityLvl.DebugInfo, False, False)
                            ' MoveTo fails when the target exists, so any file of the same name is
                            ' deleted first. A later file therefore replaces an earlier one with
                            ' the same name. File.Delete does nothing when the file does not
                            ' exist.
                            File.Delete(Path.Combine(strNewFileUploadFolder, fInfo.Name))
                            fInfo.MoveTo(Path.Combine(strNewFileUploadFolder, fInfo.Name))
                            ModuleLog("zzz Move files to destination folder", SeverityLvl.DebugInfo, False, False)
                        Next

                        ' This non-recursive delete raises an error if the temporary folder still
                        ' holds subfolders, because only top-level files were moved.
                        Directory.Delete(strSourceFolder)
                        ModuleLog("zzz Delete after added", SeverityLvl.DebugInfo, False, False)
                    End If

                Next

            End If
        End If


        ' The reply carries the insert result from DT and its RetMsg, not the post-check table.
        objResult.Tbl = New JSONRetTbl(DT, False, False)
        SendJSON_Dynamic(ResultCodes.Success, DT.Rows(0).Item("RetMsg"), objResult, False, True)
    End Sub

    ''' <summary>
    ''' Credits or debits leave time through spHRLV_CreditDebitLeave. LeaveCategory supplies the
    ''' category id and TimeAmt the amount; missing values become 0. The trailing SELECT always
    ''' reports Success 1, so outcomes reach the client only through the SuccessMsg and FailMsg
    ''' text, which the procedure's OUTPUT parameters fill.
    ''' </summary>
    Private Sub CreditDebitLeave(ByVal Data As Object)
        Dim TimeAmt As Double = 0
        Dim NewLVCatID As Integer = 0
        TimeAmt = NZDbl(Data.TimeAmt, 0)
        NewLVCatID = NZInt(Data.LeaveCategory, 0)

        ' TimeAmt is a Double concatenated straight into the SQL text. The literals '<br />' and 0
        ' are fixed arguments passed ahead of the two OUTPUT parameters.
        strSQL = "DECLARE @SuccessMsg nvarchar(max), @FailMsg nvarchar(max); EXEC dbo.spHRLV_CreditDebitLeave " & NewLVCatID & ", " & SQLQuotes(Data.Category, DBType.DBStringN) & ", " & SQLQuotes(Data.ApplyTo, DBType.DBStringN) & ", " & SQLQuotes(Data.Employees, DBType.DBStringN) & ", " & SQLQuotes(Data.EffectiveDate, DBType.DBDateTime) & ", " & SQLQuotes(Data.ExpiryDate, DBType.DBDateTime) & ", " & TimeAmt & ", " & SQLQuotes(Data.By, DBType.DBStringN) & ", " & SQLQuotes(Data.OutcomeDetails, DBType.DBStringN) & ", " & SQLQuotes(GetCurrentLoginID(), DBType.DBNumeric) & ", N'<br />', 0" & ", @SuccessMsg OUTPUT, @FailMsg OUTPUT; SELECT 1 AS Success, @SuccessMsg AS SuccessMsg, @FailMsg AS FailMsg;"
        ModuleLog("zzz CreditDebitLeave SQL:" & vbCrLf & strSQL, SeverityLvl.DebugInfo, False, False)

        ExecSQLDR(strSQL, DT, 240, False, "")
        Dim objResult As Object = New ExpandoObject()
        objResult.Tbl = New JSONRetTbl(DT, False, False)
        SendJSON_Dynamic(ResultCodes.Success, "", objResult, False, True)

    End Sub

    Private Sub GetLeaveApplications(ByVal Data As Object)
        ' A requested PID is honoured only when fnHR_IsHRAdmin reports the current login as an HR
        ' admin; otherwise PID is Nothing and the batch falls back to the caller's own PersonID.
        ' OrElse skips the admin query entirely when no PID is given.
        Dim PID As Object = If(Len(NZStr(Data.PID, "")) = 0 OrElse NZInt(ExecSQLScalar("SELECT dbo.fnHR_IsHRAdmin(" & GetCurrentLoginID() & ");", 240, False, ""), 0) = 0, Nothing, Data.PID)
        strSQL = "DECLARE @PersonID int = 0; IF LEN(" & SQLQuotes(PID, DBType.DBStringN) & ") > 0 SET @PersonID = " & SQLQuotes(PID, DBType.DBStringN) & "; ELSE SELECT @PersonID = PersonID FROM vwCtcPRoles WHERE LoginID = " & GetCurrentLoginID() & "; " & vbCrLf
        ' Outer columns computed per row. Edit is 'Edit' for a future Application whose case is
        ' Active or EndSuccess, 'View' for any other Application, and '' for other categories.
        ' Cancel is 'Cancel' for a future Application that is not EndFail or EndCancel.
        ' CaseStatus2 shows the current approvers while a case is active or has approvers, and the
        ' recorded outcomes otherwise. The inner SELECT is left open so that filters can be
        ' appended; it is closed at the ORDER BY step.
        strSQL &= "SELECT *, CASE WHEN Category = 'Application' THEN CASE WHEN CaseStatus IN ('Active', 'EndSuccess') THEN CASE WHEN StartDate >= GETDATE() THEN 'Edit' ELSE 'View' END ELSE 'View' END ELSE '' END AS Edit, CASE WHEN Category = 'Application' THEN CASE WHEN CaseStatus IN ('EndFail', 'EndCancel') THEN '' ELSE CASE WHEN StartDate >= GETDATE() THEN 'Cancel' ELSE '' END END ELSE '' END AS Cancel, CASE WHEN CaseStatus = 'Active' OR Approver IS NOT NULL THEN 'Awaiting approval from ' + Approver ELSE Outcomes END AS CaseStatus2 FROM (SELECT T.*, C.Name, WFC.CaseStatus, dbo.fnWF_GetStep_Current_Owners(T.CaseID) AS Approver, dbo.fnWF_GetStep_All_Outcomes(T.CaseID) AS Outcomes FROM tblHRLVTran T INNER JOIN tblHRLVCat C ON T.CatID = C.CatID INNER JOIN tblWFCases WFC ON T.CaseID = WFC.CaseID WHERE T.PersonID = @PersonID"

        ' The CONVERT round trip through style 120 strips the time part. Rows are kept if they
        ' start today or later, or if their effective date falls within the last 30 days.
        If NZInt(Data.GetCurrent, 0) > 0 Then
            strSQL &= " AND ((T.StartDate >= CONVERT(datetime, CONVERT(varchar(10), GETDATE(), 120), 120) ) OR (T.EffectiveDate >= CONVERT(datetime, CONVERT(varchar(10), DATEADD(DAY,-30,GETDATE()), 120), 120)))"
        End If

        ' Each set flag adds one category to an IN list. For example, ShowApplications=1 and
        ' ShowDebit=1 give "N'Application',N'Debit'". When no flag is "1", no category filter is
        ' added and every category is returned.
        Dim strShowApplications As String = ""

        If GetProperty(Data, "ShowApplications", True) = "1" Then
            strShowApplications &= IIf(Len(strShowApplications) > 0, ",", "") & "N'Application'"
        End If
        If GetProperty(Data, "ShowEntitlement", True) = "1" Then
            strShowApplications &= IIf(Len(strShowApplications) > 0, ",", "") & "N'Entitlement'"
        End If
        If GetProperty(Data, "ShowCarryForward", True) = "1" Then
            strShowApplications &= IIf(Len(strShowApplications) > 0, ",", "") & "N'Carry Forward'"
        End If
        If GetProperty(Data, "ShowCredit", True) = "1" Then
            strShowApplications &= IIf(Len(strShowApplications) > 0, ",", "") & "N'Credit'"
        End If
        If GetProperty(Data, "ShowDebit", True) = "1" Then
            strShowApplications &= IIf(Len(strShowApplications) > 0, ",", "") & "N'Debit'"
        End If
        If Len(strShowApplications) > 0 Then
            strSQL &= " AND T.Category IN (" & strShowApplications & ")"
        End If

        ' Maps the UI flags to case statuses: Pending to Active, Approved to EndSuccess, Rejected
        ' to EndFail, Cancelled to EndCancel. As with the categories, no flag set means no status
        ' filter.
        Dim strShowCaseStatus As String = ""

        If GetProperty(Data, "ShowPending", True) = "1" Then
            strShowCaseStatus &= IIf(Len(strShowCaseStatus) > 0, ",", "") & "N'Active'"
        End If
        If GetProperty(Data, "ShowApproved", True) = "1" Then
            strShowCaseStatus &= IIf(Len(strShowCaseStatus) > 0, ",", "") & "N'EndSuccess'"
        End If
        If GetProperty(Data, "ShowRejected", True) = "1" Then
            strShowCaseStatus &= IIf(Len(strShowCaseStatus) > 0, ",", "") & "N'EndFail'"
        End If
        If GetProperty(Data, "ShowCancelled", True) = "1" Then
            strShowCaseStatus &= IIf(Len(strShowCaseStatus) > 0, ",", "") & "N'EndCancel'"
        End If
        If Len(strShowCaseStatus) > 0 Then
            strSQL &= " AND WFC.CaseStatus IN (" & strShowCaseStatus & ")"
        End If

        ' The filter applies only when the member exists, whatever its value.
        If HasProperty(Data, "CatID") Then
            strSQL &= " AND T.CatID = " & SQLQuotes(Data.CatID, DBType.DBNumeric)
        End If

        ' Closes the derived table. Rows are ordered by EffectiveDate, falling back to StartDate
        ' when it is NULL, newest first.
        strSQL &= ") tmp ORDER BY ISNULL(EffectiveDate, StartDate) DESC;"

        ModuleLog("LeaveJSON.ashx GetLeaveApplications strSQL: " & strSQL, SeverityLvl.DebugInfo, True, False)

        ExecSQLDR(strSQL, DT, 240, False, "")
        Dim objResult As Object = New ExpandoObject()
        objResult.Tbl = New JSONRetTbl(DT, False, False)
        SendJSON_Dynamic(ResultCodes.Success, "", objResult, False, True)

    End Sub

    ''' <summary>
    ''' Cancels one transaction on behalf of the current login, with OutcomeDetails as the reason. A
    ''' missing TranID becomes 0 and is still sent. The handler code is always Success, so the
    ''' client must read the Success and RetMsg columns that the procedure's OUTPUT parameters fill.
    ''' </summary>
    Private Sub CancelLeave(ByVal Data As Object)
        Dim TranID As Integer = 0
        Dim LoginID As Integer = 0
        Dim Reason As String = String.Empty

        TranID = NZInt(Data.TranID, 0)
        LoginID = GetCurrentLoginID()
        Reason = NZStr(Data.OutcomeDetails, "")

        strSQL = "DECLARE @Success bit, @RetMsg nvarchar(max); EXEC dbo.spHRLV_CancelLeave " & SQLQuotes(TranID, DBType.DBNumeric) & ", " & SQLQuotes(LoginID, DBType.DBNumeric) & ", " & SQLQuotes(Reason, DBType.DBStringN) & ", @Success OUTPUT, @RetMsg OUTPUT; SELECT @Success AS Success, @RetMsg AS RetMsg;"
        ExecSQLDR(strSQL, DT, 240, False, "")

        Dim objResult As Object = New ExpandoObject()
        objResult.Tbl = New JSONRetTbl(DT, False, False)
        SendJSON_Dynamic(ResultCodes.Success, "", objResult, False, True)
    End Sub

    ''' <summary>
    ''' Lists applications for the current approver. ShowOnBehalf becomes 2 for an HR admin who asks
    ''' for it, 1 for a non-admin who asks, and 0 otherwise. UCase makes "y" and "Y" equivalent.
    ''' </summary>
    Private Sub GetAllApplicationsForApprover(ByVal Data As Object)
        Dim IsAdmin As Boolean
        Dim SQL As String = "SELECT dbo.fnHR_IsHRAdmin(" & Main.GetCurrentLoginID & ");"
        IsAdmin = Not NZInt(ExecSQLScalar(SQL, 240, False, ""), 0) = 0
        Dim ShowOnBehalf As Integer = 0

        Select Case UCase(GetProperty(Data, "ShowOnBehalf", True))
            Case "1", "Y"
                If IsAdmin Then
                    ShowOnBehalf = 2  'Admin override, it will show all application and all cases
                Else
                    ShowOnBehalf = 1
                End If
            Case Else
                ShowOnBehalf = 0
        End Select

        ' The arguments are passed positionally: login, ShowOnBehalf, CaseStatus, PID (0 when
        ' missing), then DateFrom and DateTo as dates. Their order must match the procedure's
        ' parameter list.
        strSQL = "EXEC [dbo].[spHRLV_GetAllApplicationsForApprover] " & Main.GetCurrentLoginID() _
            & ", " & ShowOnBehalf _
            & ", " & SQLQuotes(GetProperty(Data, "CaseStatus", False), DBType.DBStringN) _
            & ", " & NZInt(GetProperty(Data, "PID", False), 0) _
            & ", " & SQLQuotes(GetProperty(Data, "DateFrom", False), DBType.DBDate) _
            & ", " & SQLQuotes(GetProperty(Data, "DateTo", False), DBType.DBDate)

        ModuleLog("zzz HR GetAllApplicationsForApprover SQL : " & strSQL, SeverityLvl.ErrorNotify, False, False)
        ExecSQLDR(strSQL, DT, 240, False, "")
        Dim objResult As Object = New ExpandoObject()
        objResult.Tbl = New JSONRetTbl(DT, False, False)
        SendJSON_Dynamic(ResultCodes.Success, "", objResult, False, True)
    End Sub


    ''' <summary>
    ''' Returns the staff an HR admin or manager may see. Both branches collect people in roles
    ''' tagged by the "•"-separated HRSettings/IncludeRoleName list, in groups two levels below
    ''' HRSettings/BaseGroupID, who have no Organisation. The admin branch adds everyone in
    ''' tblHRStaff through UNION. The non-admin branch keeps only groups where the caller has a
    ''' depth-0 membership whose ConsolidatedBitMask has bit 4 or bit 8 set (mask 12). The final
    ''' SELECT inner-joins tblHRStaff, so only people with a staff record are returned.
    ''' </summary>
    Private Sub GetEmployees(ByVal Data As Object)

        strSQL = "SELECT [dbo].[fnHR_IsHRAdmin](" & Main.GetCurrentLoginID() & ")"

        If NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0) <> 0 Then
            ModuleLog("GetEmployees - Admin", SeverityLvl.ErrorNotify, False, False)

            strSQL = "DECLARE @PID int = 0; IF LEN(ISNULL(" & SQLQuotes(Data.PID, DBType.DBNumeric) & ", '')) = 0 BEGIN SELECT @PID = PersonID FROM vwCtcPRoles WHERE LoginID = " & Main.GetCurrentLoginID() & "; END ELSE BEGIN SET @PID = " & SQLQuotes(Data.PID, DBType.DBNumeric) & "; END DECLARE @Staff TABLE (EntityID int PRIMARY KEY); DECLARE @IncludeRoleName nvarchar(MAX); SELECT @IncludeRoleName = Description FROM tblHRLookup WHERE LookupCat = 'HRSettings' and LookupKey = 'IncludeRoleName'; INSERT INTO @Staff (EntityID) SELECT DISTINCT PR.PersonID FROM tblCtcGroupsLayout GL INNER JOIN tblCtcGroupsLayout GL2 ON GL.ChildGroupID = GL2.ParentGroupID INNER JOIN tblCtcRoleGDA GDA ON GL2.ChildGroupID = GDA.GroupID INNER JOIN vwCtcPRoles PR ON GDA.PersonID = PR.PersonID LEFT JOIN tblHRStaff S ON S.PersonID = PR.PersonID WHERE GL.ParentGroupID = (SELECT Description FROM tblHRLookup WHERE LookupCat = 'HRSettings' AND LookupKey = 'BaseGroupID') AND GDA.RoleID IN (SELECT DISTINCT RoleID FROM tblCtcRoleTags WHERE TagName IN (SELECT * FROM dbo.tfMain_StrToTblStr(@IncludeRoleName, '•'))) AND LEN(ISNULL(PR.Organisation,'')) = 0 UNION SELECT DISTINCT PR.PersonID FROM tblHRStaff S INNER JOIN vwCtcPRoles PR ON S.PersonID = PR.PersonID; SELECT * FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON P.DefaultRoleID=R.RoleID INNER JOIN tblHRStaff S ON P.PersonID=S.PersonID INNER JOIN @Staff ST ON P.PersonID=ST.EntityID"
        Else
            ModuleLog("GetEmployees - NOT Admin", SeverityLvl.ErrorNotify, False, False)
            strSQL = "DECLARE @PID int = 0; SELECT @PID = PersonID FROM vwCtcPRoles WHERE LoginID = " & Main.GetCurrentLoginID() & "; DECLARE @Staff TABLE (EntityID int PRIMARY KEY); DECLARE @IncludeRoleName nvarchar(MAX); SELECT @IncludeRoleName = Description FROM tblHRLookup WHERE LookupCat = 'HRSettings' and LookupKey = 'IncludeRoleName'; INSERT INTO @Staff (EntityID) SELECT DISTINCT PR.PersonID FROM tblCtcGroupsLayout GL INNER JOIN tblCtcGroupsLayout GL2 ON GL.ChildGroupID = GL2.ParentGroupID INNER JOIN tblCtcRoleGDA GDA ON GL2.ChildGroupID = GDA.GroupID INNER JOIN vwCtcPRoles PR ON GDA.PersonID = PR.PersonID LEFT JOIN tblHRStaff S ON S.PersonID = PR.PersonID WHERE GL.ParentGroupID = (SELECT Description FROM tblHRLookup WHERE LookupCat = 'HRSettings' AND LookupKey = 'BaseGroupID') AND GL2.ParentGroupID IN (SELECT GroupID FROM tblCtcRoleGDA WHERE Depth = 0 AND PersonID = @PID AND (ConsolidatedBitMask & 12 > 0)) AND GDA.RoleID IN (SELECT DISTINCT RoleID FROM tblCtcRoleTags WHERE TagName IN (SELECT * FROM dbo.tfMain_StrToTblStr(@IncludeRoleName, '•'))) AND LEN(ISNULL(PR.Organisation,'')) = 0; SELECT * FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON P.DefaultRoleID=R.RoleID INNER JOIN tblHRStaff S ON P.PersonID=S.PersonID INNER JOIN @Staff ST ON P.PersonID=ST.EntityID"
        End If

        ' Appended as the first WHERE of the final SELECT. "Existing" keeps staff with no leave
        ' date, "Past" keeps those whose leave date is before now, and any other value adds no
        ' filter.
        If HasProperty(Data, "Type") Then
            If NZStr(Data.Type, "") = "Existing" Then
                strSQL &= " WHERE S.DateLeave IS NULL"
            ElseIf NZStr(Data.Type, "") = "Past" Then
                strSQL &= " WHERE S.DateLeave < GETDATE()"
            End If
        End If
        strSQL &= ";"
        ModuleLog("GetEmployees SQL: " & strSQL, SeverityLvl.ErrorNotify, False, False)

        Call ExecSQLDR(strSQL, DT, 240, False, "")
        Dim objResult As Object = New ExpandoObject()
        objResult.Tbl = New JSONRetTbl(DT, False, False)
        SendJSON_Dynamic(ResultCodes.Success, "", objResult, False, True)

    End Sub

    ''' <summary>
    ''' Turns a comma-separated string into a list of quoted, trimmed values for an SQL IN clause.
    ''' For example, "a, b" becomes the quoted "a", then ", ", then the quoted "b". Input without a
    ''' comma is quoted as one value and is not trimmed.
    ''' </summary>
    Friend Function BuildLikeClause(ByVal input As String) As String
        Dim output As String = String.Empty
        If input.Contains(",") Then
            Dim ListString As String() = input.Split(","c)
            For i = 0 To ListString.Length - 1
                output = output & SQLQuotes(Trim(ListString(i)), DBType.DBStringN)
                If i < ListString.Length - 1 Then
                    output = output & ", "
                End If
            Next
        Else
            output = SQLQuotes(input, DBType.DBStringN)
        End If
        Return output
    End Function

    ''' <summary>
    ''' False makes ASP.NET create a new handler for every request, which keeps the shared strSQL,
    ''' DT and DT2 fields private to that request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
