Imports System.Web.SessionState
Imports System.Web
Imports System.Configuration
Imports System.IO
Imports JsonFx.Json
Imports IGWebAppSecure.Main

Public Class ClaimJSON
	Implements System.Web.IHttpHandler, IReadOnlySessionState
	Private JR As New JsonFx.Json.JsonReader()
	Private strSQL As String = String.Empty
	Private DT As DataTable = Nothing
	Private DT2 As DataTable = Nothing
	''' <summary>
	''' SaveClaims and ViewClaims each declare a local sFileDir read from tblHRLookup that hides
	''' this field, so their file paths do not come from the FilePath app setting.
	''' </summary>
	Dim sFileDir As String = System.Configuration.ConfigurationManager.AppSettings("FilePath")

	Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
		On Error GoTo ErrorHandler
		' Requests with no WebPartID in the per-request Items collection get a NoAccess reply
		' before the payload is read.
		If Len(NZStr(HttpContext.Current.Items("WebPartID"), "")) <= 0 Then SendJSON(ResultCodes.NoAccess, "AJAX Error") : Exit Sub

		Dim Reader As New JsonReader()
		Dim sJSON As String
		' The JSON payload comes from the posted form field data when it is present; otherwise the
		' request goes to the modJSON helper and that helper's data entry is used.
		If context.Request.Form("data") Is Nothing Then
			sJSON = modJSON.GetPOSTParams_IECrossDomain_BugFix(context.Request)("data")
		Else
			sJSON = context.Request.Form("data")
		End If

		Dim Data As Object
		Data = Reader.Read(sJSON)

		' An Action other than SaveClaims or ViewClaims falls through and writes no response.
		' ViewClaims has no error handler of its own, so its runtime errors reach the ErrorHandler
		' below.
		Select Case context.Request.Params("Action")
			Case Is = "SaveClaims"
				SaveClaims(Data)
			Case Is = "ViewClaims"
				ViewClaims(Data)
			Case Else
		End Select

		Exit Sub

ErrorHandler:
		ModuleLog("Error in ClaimJSON.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotifyUrgent)
		SendJSON(ResultCodes.UnhandledErr, "AJAX Error-Please retry. If this happens again, please inform support.")
	End Sub

	Private Sub SaveClaims(ByVal Data As Object)
		On Error GoTo ErrorHandler

		Dim sMsg As String = String.Empty
		Dim sRecParentID As String = String.Empty
		' The session's RecipientString is spliced in as the whole WHERE condition. With several
		' matches, the RecID of the first row by Description is used; with none, sRecParentID
		' stays empty.
		strSQL = "SELECT BPRMT.RecID FROM tblBPFinancialCenters BPFC INNER JOIN tblBPRecMainTemplates BPRMT ON BPFC.FinCenter = BPRMT.FinCenter WHERE " & HttpContext.Current.Session("RecipientString") & " AND BPRMT.RecType = 'C' ORDER BY Description;"
		ExecSQLDR(strSQL, DT)
		If DT.Rows.Count > 0 Then
			sRecParentID = NZStr(DT.Rows(0)("RecID"), "")
		End If

		' The procedure reports through two OUTPUT parameters, and the trailing SELECT turns them
		' into a one-row result so DT2.Rows(0) can read RetMsg and InvRecID.
		strSQL = "DECLARE @RetMsg nvarchar(200), @InvRecID nvarchar(30); EXEC spHR_SaveClaims " & SQLQuotes(NZStr(Data.Date, ""), DBType.DBStringN) & ", " & SQLQuotes(NZStr(Data.Category, ""), DBType.DBStringN) & ", " & _
			SQLQuotes(NZStr(Data.ReceiptNo, ""), DBType.DBStringN) & ", " & SQLQuotes(NZStr(Data.Purpose, ""), DBType.DBStringN) & ", " & NZDbl(Data.Amount, 0) & ", " & SQLQuotes(sRecParentID, DBType.DBStringN) & ", " & GetCurrentLoginID & ", @RetMsg OUTPUT, @InvRecID OUTPUT; SELECT @RetMsg AS RetMsg, @InvRecID AS InvRecID; "
		ExecSQLDR(strSQL, DT2)

		' An empty RetMsg means success; any text is the failure message sent back as ajaxErr.
		If String.IsNullOrEmpty(NZStr(DT2.Rows(0)("RetMsg"), "")) Then
			'Move files from TEMP folder to FILES folder for the current UserID and current year-month
			Dim sTempFileDir As String = ExecSQLScalar("SELECT Description FROM tblHRLookup WHERE LookupCat = 'ClaimsSettings' AND LookupKey = 'TempFileDir';")
			Dim sFileDir As String = ExecSQLScalar("SELECT Description FROM tblHRLookup WHERE LookupCat = 'ClaimsSettings' AND LookupKey = 'FileDir';")
			' Attachment holds temp folder names joined by the bullet character, e.g. "f1•f2•"
			' gives f1, f2 and a trailing empty entry that the loop skips.
			Dim sFolders() As String = NZStr(Data.Attachment, "").Split("•")
			' Files land in FileDir\year\three-letter month\login ID\InvRecID, using the time of
			' saving.
			Dim sDirPath As String = Path.Combine(sFileDir, Now.Year, Now.ToString("MMM"), GetCurrentLoginID, NZStr(DT2.Rows(0)("InvRecID"), ""))
			If Not Directory.Exists(sDirPath) Then
				Directory.CreateDirectory(sDirPath)
			End If
			For Each sFolder In sFolders
				' IsPlainName keeps each entry a single name under the temp directory, so .. or
				' names holding path separators are skipped.
				If Not String.IsNullOrEmpty(sFolder) AndAlso IsPlainName(sFolder) Then
					Dim sTempPath As String = Path.Combine(sTempFileDir, sFolder)
					Dim sFilePaths() As String = Directory.GetFiles(sTempPath)
					For Each sFilePath In sFilePaths
						Dim fInfo As New System.IO.FileInfo(sFilePath)
						' FileInfo.MoveTo fails when the target exists, so any same-named file
						' already there is removed first; File.Delete does nothing when the file
						' is absent.
						File.Delete(Path.Combine(sDirPath, fInfo.Name))
						fInfo.MoveTo(System.IO.Path.Combine(sDirPath, fInfo.Name))
					Next

					'Delete folder from Temp directory
					Directory.Delete(sTempPath)
				End If
			Next

			ModuleLog("ClaimJSON.ashx.SaveClaims(): Claims saved successully. Query: " & strSQL, SeverityLvl.DebugInfo)
			SendJSON(ResultCodes.Success, "Claims saved successully.")
		Else
			sMsg = NZStr(DT2.Rows(0)("RetMsg"), "")
			ModuleLog("ClaimJSON.ashx.SaveClaims(): " & sMsg & ". Query: " & strSQL, SeverityLvl.DebugInfo)
			SendJSON(ResultCodes.ajaxErr, sMsg)
		End If

		Exit Sub
ErrorHandler:
		ModuleLog("ClaimJSON.ashx SaveClaims() Err: " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify)
		SendJSON(ResultCodes.UnhandledErr, "AJAX Error-Please retry. If this happens again, please inform support.")
	End Sub

	''' <summary>
	''' Returns the claim row for Data.RecID with an added FileName column listing the files stored
	''' for its InvRecID.
	''' </summary>
	Private Sub ViewClaims(ByVal Data As Object)
		'------------------------------------------------- Loading Data -------------------------------------------------
		strSQL = "SELECT * FROM vwHRGetClaims WHERE ID = " & SQLQuotes(Data.RecID, DBType.DBStringN)
		ExecSQLDR(strSQL, DT)

		'------------------------------------------------- Get File Names -------------------------------------------------
		DT.Columns.Add("FileName")
		Dim sFileDir As String = ExecSQLScalar("SELECT Description FROM tblHRLookup WHERE LookupCat = 'ClaimsSettings' AND LookupKey = 'FileDir';")
		Dim FileName As String = String.Empty
		' Assumes the view returned at least one row; an empty result or a missing folder raises
		' an error that ProcessRequest catches. The path uses the current year and month, so it
		' matches the folder SaveClaims wrote only within the same month.
		Dim sFilePaths() As String = Directory.GetFiles(Path.Combine(sFileDir, Now.Year, Now.ToString("MMM"), GetCurrentLoginID, NZStr(DT.Rows(0)("InvRecID"), "")))
		For Each sFile In sFilePaths
			Dim Fileinfo As New System.IO.FileInfo(sFile)
			' Names are joined with a trailing bullet, e.g. a.pdf and b.jpg give "a.pdf•b.jpg•";
			' no files gives an empty string.
			FileName = FileName & Fileinfo.Name & "•"
		Next
		DT.Rows(0)("FileName") = FileName

		Dim objResult As Object = New System.Dynamic.ExpandoObject
		objResult.Tbl = New JSONRetTbl(DT, False)

		SendJSON_Dynamic(ResultCodes.Success, "", objResult)
	End Sub

	''' <summary>
	''' Null or empty counts as plain. Otherwise the name must hold no invalid file-name characters,
	''' which include both path separators, and must not be . or .., so it stays a single path
	''' segment.
	''' </summary>
	Private Function IsPlainName(ByVal sName As String) As Boolean
		If String.IsNullOrEmpty(sName) Then Return True
		Return sName.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso sName <> "." AndAlso sName <> ".."
	End Function

	Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
		Get
			Return False
		End Get
	End Property
End Class
