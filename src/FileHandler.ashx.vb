Imports System.Web.SessionState
Imports System.IO
Imports System.Web
Imports JsonFx.Json

''' <summary>
''' Handles file upload, download and delete requests against a temp upload area and per-ID folders.
''' IsReusable is False, so each request gets a new instance.
''' </summary>
Public Class FileHandler
	Implements System.Web.IHttpHandler, IReadOnlySessionState
	Private JR As New JsonFx.Json.JsonReader()
	Private strSQL As String = String.Empty
	Private DT As DataTable = Nothing
	Private DT2 As DataTable = Nothing

	Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
		On Error GoTo ErrorHandler

		' The data payload is parsed for every action even though only DeleteFile reads it. The
		' other actions take their input from the posted file or the query string.
		Dim Reader As New JsonReader()
		Dim sJSON As String
		If context.Request.Form("data") Is Nothing Then
			sJSON = modJSON.GetPOSTParams_IECrossDomain_BugFix(context.Request)("data")
		Else
			sJSON = context.Request.Form("data")
		End If

		Dim Data As Object
		Data = Reader.Read(sJSON)

		' An unknown Action writes nothing. The download methods have no error handler of their
		' own, so their runtime errors reach the ErrorHandler below, which writes a JSON error.
		Select Case context.Request.Params("Action")
			Case Is = "FileUpload"
				FileUpload(context)
			Case Is = "DownloadFileQS"
				DownloadFileQS(context)
			Case Is = "DownloadFileTranID"
				DownloadFileTranID(context)
			Case Is = "DownloadFilePVID"
				DownloadFilePVID(context)
			Case Is = "DeleteFile"
				DeleteFile(Data)
			Case Else
		End Select

		Exit Sub

ErrorHandler:
		ModuleLog("Error in FileHandler.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotifyUrgent)
		SendJSON(ResultCodes.UnhandledErr, "AJAX Error-Please retry. If this happens again, please inform support.")
	End Sub

	Private Sub FileUpload(ByVal context As System.Web.HttpContext)
		On Error GoTo ErrorHandler
		' With no posted file, nothing is written to the response.
		If context.Request.Files.Count > 0 Then
			Dim sLookupUploadPath, sFolder As String
			' GetValues yields Nothing when the form has no LookupCat, so indexing it raises an
			' error that goes to the handler below.
			Dim sCat As String = NZStr(context.Request.Form.GetValues("LookupCat")(0), "")
			sFolder = ""
			' sFolder starts empty, and whatever it holds after this call is sent back to the
			' client as RetData.
			sLookupUploadPath = GetFileUploadTempFolderPath(sCat, sFolder)
			If Not Directory.Exists(sLookupUploadPath) Then
				Directory.CreateDirectory(sLookupUploadPath)
			End If

			' Only the first posted file is saved; any others are ignored.
			Dim hpf As HttpPostedFile = context.Request.Files(0)
			' Path.GetFileName drops any directory part a browser includes in the file name, so
			' the file is saved directly inside the upload folder.
			Dim sName As String = Path.GetFileName(hpf.FileName)
			FilePath = Path.Combine(sLookupUploadPath, sName)
			hpf.SaveAs(FilePath)

			' The reply is written by hand as text/plain through GetJSONStr, carrying sFolder in
			' RetData.
			HttpContext.Current.Response.ContentType = "text/plain"
			HttpContext.Current.Response.AppendHeader("charset", "UTF-8")
			HttpContext.Current.Response.Write(GetJSONStr(ResultCodes.Success, "File uploaded successfully.", sFolder))
		End If

		Exit Sub
ErrorHandler:
		ModuleLog("FileUpload.ashx.FileUpload() Err: " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify)
		SendJSON(ResultCodes.UnhandledErr, "AJAX Error-Please retry. If this happens again, please inform support.")
	End Sub

	''' <summary>
	''' Streams a file from the temp upload area, using fn, cat and fld from the query string.
	''' </summary>
	Private Sub DownloadFileQS(ByVal context As System.Web.HttpContext)
		Dim sFilePath As String

		Dim sFileName As String = context.Request.QueryString("fn")
		Dim sCat As String = context.Request.QueryString("cat")
		Dim sFolder As String = context.Request.QueryString("fld")
		' A rejected name is only logged, so the client gets an empty response. An empty fn passes
		' the check, but the combined path is then the folder itself, File.Exists returns False,
		' and the request is only logged.
		If Not IsPlainName(sFileName) OrElse Not IsPlainName(sFolder) Then
			ModuleLog("FileUpload.ashx.DownloadFileQS(): Invalid file name. Name: " & sFileName, SeverityLvl.DebugInfo)
			Exit Sub
		End If
		sFilePath = GetFileUploadTempFolderPath(sCat, sFolder)

		Dim filePathBased As String = Path.Combine(sFilePath, sFileName)
		If Not File.Exists(filePathBased) Then
			ModuleLog("FileUpload.ashx.DownloadFileQS(): File does not exists. Path: " & sFilePath, SeverityLvl.DebugInfo)
		Else
			Dim sContentType As String = String.Empty
			Dim sFileExt As String = Path.GetExtension(sFileName)
			' The content type follows the extension without regard to case, e.g. report.Pdf gives
			' application/pdf. Unlisted or missing extensions fall back to
			' application/octet-stream.
			Select Case sFileExt.ToUpper()
				Case ".DOC"
					sContentType = "application/msword"
				Case ".DOCX"
					sContentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
				Case ".XLS"
					sContentType = "application/vnd.ms-excel"
				Case ".XLSX"
					sContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
				Case ".PPT"
					sContentType = "application/vnd.ms-powerpoint"
				Case ".PPTX"
					sContentType = "application/vnd.openxmlformats-officedocument.presentationml.presentation"
				Case ".PDF"
					sContentType = "application/pdf"
				Case ".GIF"
					sContentType = "image/gif"
				Case ".JPG", ".JPEG"
					sContentType = "image/jpeg"
				Case ".PNG"
					sContentType = "image/png"
				Case Else
					sContentType = "application/octet-stream"
			End Select

			HttpContext.Current.Response.ContentType = sContentType
			' The name goes in the filename* form with UTF-8 encoding so names outside ASCII reach
			' the browser, and the attachment type asks for a download rather than inline display.
			Dim sContentDisposition As String = "attachment; filename*=UTF-8''" & HttpUtility.UrlEncode(sFileName, System.Text.Encoding.UTF8)
			HttpContext.Current.Response.AddHeader("Content-Disposition", sContentDisposition)

			Dim Fileinfo As New System.IO.FileInfo(filePathBased)
			HttpContext.Current.Response.WriteFile(Fileinfo.FullName)
		End If
	End Sub

	''' <summary>
	''' Follows the same flow as DownloadFileQS, but the folder comes from GetFileUploadFolderPath
	''' with the numeric tid, which becomes 0 when it is absent or not a number.
	''' </summary>
	Private Sub DownloadFileTranID(ByVal context As System.Web.HttpContext)
		Dim sFilePath As String

		Dim sFileName As String = context.Request.QueryString("fn")
		Dim sCat As String = context.Request.QueryString("cat")
		Dim iTranID As Integer = NZInt(context.Request.QueryString("tid"), 0)
		' Only the file name is checked here; the folder comes from cat and the integer ID.
		If Not IsPlainName(sFileName) Then
			ModuleLog("FileUpload.ashx.DownloadFileTranID(): Invalid file name. Name: " & sFileName, SeverityLvl.DebugInfo)
			Exit Sub
		End If
		sFilePath = GetFileUploadFolderPath(sCat, iTranID)

		Dim filePathBased As String = Path.Combine(sFilePath, sFileName)
		If Not File.Exists(filePathBased) Then
			ModuleLog("FileUpload.ashx.DownloadFileTranID(): File does not exists. Path: " & sFilePath, SeverityLvl.DebugInfo)
		Else
			Dim sContentType As String = String.Empty
			Dim sFileExt As String = Path.GetExtension(sFileName)
			Select Case sFileExt.ToUpper()
				Case ".DOC"
					sContentType = "application/msword"
				Case ".DOCX"
					sContentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
				Case ".XLS"
					sContentType = "application/vnd.ms-excel"
				Case ".XLSX"
					sContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
				Case ".PPT"
					sContentType = "application/vnd.ms-powerpoint"
				Case ".PPTX"
					sContentType = "application/vnd.openxmlformats-officedocument.presentationml.presentation"
				Case ".PDF"
					sContentType = "application/pdf"
				Case ".GIF"
					sContentType = "image/gif"
				Case ".JPG", ".JPEG"
					sContentType = "image/jpeg"
				Case ".PNG"
					sContentType = "image/png"
				Case Else
					sContentType = "application/octet-stream"
			End Select

			HttpContext.Current.Response.ContentType = sContentType
			Dim sContentDisposition As String = "attachment; filename*=UTF-8''" & HttpUtility.UrlEncode(sFileName, System.Text.Encoding.UTF8)
			HttpContext.Current.Response.AddHeader("Content-Disposition", sContentDisposition)

			Dim Fileinfo As New System.IO.FileInfo(filePathBased)
			HttpContext.Current.Response.WriteFile(Fileinfo.FullName)
		End If
	End Sub

	''' <summary>
	''' Matches DownloadFileTranID except that the ID is read from the pvid query value.
	''' </summary>
	Private Sub DownloadFilePVID(ByVal context As System.Web.HttpContext)
		Dim sFilePath As String

		Dim sFileName As String = context.Request.QueryString("fn")
		Dim sCat As String = context.Request.QueryString("cat")
		Dim iTranID As Integer = NZInt(context.Request.QueryString("pvid"), 0)
		If Not IsPlainName(sFileName) Then
			ModuleLog("FileUpload.ashx.DownloadFilePVID(): Invalid file name. Name: " & sFileName, SeverityLvl.DebugInfo)
			Exit Sub
		End If
		sFilePath = GetFileUploadFolderPath(sCat, iTranID)

		Dim filePathBased As String = Path.Combine(sFilePath, sFileName)
		If Not File.Exists(filePathBased) Then
			ModuleLog("FileUpload.ashx.DownloadFilePVID(): File does not exists. Path: " & sFilePath, SeverityLvl.DebugInfo)
		Else
			Dim sContentType As String = String.Empty
			Dim sFileExt As String = Path.GetExtension(sFileName)
			Select Case sFileExt.ToUpper()
				Case ".DOC"
					sContentType = "application/msword"
				Case ".DOCX"
					sContentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
				Case ".XLS"
					sContentType = "application/vnd.ms-excel"
				Case ".XLSX"
					sContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
				Case ".PPT"
					sContentType = "application/vnd.ms-powerpoint"
				Case ".PPTX"
					sContentType = "application/vnd.openxmlformats-officedocument.presentationml.presentation"
				Case ".PDF"
					sContentType = "application/pdf"
				Case ".GIF"
					sContentType = "image/gif"
				Case ".JPG", ".JPEG"
					sContentType = "image/jpeg"
				Case ".PNG"
					sContentType = "image/png"
				Case Else
					sContentType = "application/octet-stream"
			End Select

			HttpContext.Current.Response.ContentType = sContentType
			Dim sContentDisposition As String = "attachment; filename*=UTF-8''" & HttpUtility.UrlEncode(sFileName, System.Text.Encoding.UTF8)
			HttpContext.Current.Response.AddHeader("Content-Disposition", sContentDisposition)

			Dim Fileinfo As New System.IO.FileInfo(filePathBased)
			HttpContext.Current.Response.WriteFile(Fileinfo.FullName)
		End If
	End Sub

	''' <summary>
	''' Removes one file from the temp upload area, using FileName, LookupCat and Folder from the
	''' JSON payload.
	''' </summary>
	Private Sub DeleteFile(ByVal Data As Object)
		On Error GoTo ErrorHandler
		Dim sFilePath As String

		Dim sFileName As String = NZStr(Data.FileName, "")
		Dim sCat As String = NZStr(Data.LookupCat, "")
		Dim sFolder As String = NZStr(Data.Folder, "")
		' An invalid name gets the same "File does not exists." reply as a missing file, so the
		' client cannot tell the two cases apart.
		If Not IsPlainName(sFileName) OrElse Not IsPlainName(sFolder) Then
			ModuleLog("FileHandler.ashx.DeleteFile(): Invalid file name. Name: " & sFileName, SeverityLvl.DebugInfo)
			SendJSON(ResultCodes.ajaxErr, "File does not exists.")
			Exit Sub
		End If
		sFilePath = GetFileUploadTempFolderPath(sCat, sFolder)

		FilePath = Path.Combine(sFilePath, sFileName)
		' An empty FileName combines to the folder path itself, which File.Exists reports as
		' False, so it ends in the not-found reply.
		If File.Exists(FilePath) Then
			File.Delete(FilePath)
			ModuleLog("FileHandler.ashx.DeleteFile(): File has been deleted successfully. FilePath: " & FilePath, SeverityLvl.DebugInfo)
			SendJSON(ResultCodes.Success, "File has been deleted successfully.")
		Else
			ModuleLog("FileHandler.ashx.DeleteFile(): File does not exists. FilePath: " & FilePath, SeverityLvl.DebugInfo)
			SendJSON(ResultCodes.ajaxErr, "File does not exists.")
		End If

		Exit Sub
ErrorHandler:
		ModuleLog("FileHandler.ashx DeleteFile() Err: " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify)
		SendJSON(ResultCodes.UnhandledErr, "AJAX Error-Please retry. If this happens again, please inform support.")
	End Sub

	''' <summary>
	''' Applies the same rule as in ClaimJSON: null or empty is accepted; otherwise the name must
	''' hold no invalid file-name characters and must not be . or .., so a value such as ..\x.txt is
	''' rejected.
	''' </summary>
	Private Function IsPlainName(ByVal sName As String) As Boolean
		If String.IsNullOrEmpty(sName) Then Return True
		Return sName.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso sName <> "." AndAlso sName <> ".."
	End Function

	''' <summary>
	''' Wraps the serialized result in a d property, e.g. RetMsg "ok" produces {"d":{...
	''' "RetMsg":"ok" ...}} with RetVal and RetData alongside.
	''' </summary>
	Private Function GetJSONStr(ByVal RetVal As Integer, ByVal RetMsg As String, ByVal RetData As String) As String
		Dim JW As New JsonFx.Json.JsonWriter()
		Dim Res As New JSONResult
		Res.RetVal = RetVal
		Res.RetMsg = RetMsg
		Res.RetData = RetData
		Return "{""d"":" + JW.Write(Res) + "}"
	End Function

	Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
		Get
			Return False
		End Get
	End Property

	''' <summary>
	''' Holds the public fields that JsonWriter serializes in GetJSONStr.
	''' </summary>
	Private Class JSONResult
		Public RetVal As Integer
		Public RetMsg As String
		Public RetData As String
	End Class
End Class
