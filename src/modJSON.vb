Imports System.Collections.Specialized
Imports System.IO
Imports System.Web

Module modJSON

    ''' <summary>
    ''' Success is -1 and every failure code is 10000 or above. SendJSON sends the number, not the
    ''' name.
    ''' </summary>
    Public Enum ResultCodes
        Success = -1
        GeneralError = 10000
        NoAccess = 10001
        NoAction = 10002
        InvalidInput = 10003
        NoChange = 10004
        ajaxErr = 10005
        ErrorNotify = 10006
        DBOpGeneralError = 10007
        CriticalServerError = 10098
        UnhandledErr = 10099
        UnknownError = 10100
    End Enum

    Private Const AnsweredKey As String = "modJSON.Answered"

    ' Answers {"d":{"RetVal":…,"RetMsg":"…","RetData":…}}; a request gets one answer only.
    Public Sub SendJSON(ByVal RetVal As ResultCodes, ByVal RetMsg As String, Optional ByVal RetData As Object = "", Optional ByVal Flag As Boolean = False, Optional ByVal EndResponse As Boolean = True)
        Dim context As HttpContext = HttpContext.Current
        ' The per-request flag in HttpContext.Items makes the first call win. A later call, for
        ' example from an error handler after a call with EndResponse False, writes nothing.
        If context.Items(AnsweredKey) IsNot Nothing Then Return
        context.Items(AnsweredKey) = True

        ' RetData defaults to an empty string, so an answer without data carries "RetData":""
        ' rather than null.
        Dim Res As New Dictionary(Of String, Object) From {{"RetVal", CInt(RetVal)}, {"RetMsg", RetMsg}, {"RetData", RetData}}
        context.Response.ContentType = "application/json"
        context.Response.Write("{""d"":" & New JsonFx.Json.JsonWriter().Write(Res) & "}")
        ' HttpResponse.End aborts the thread with ThreadAbortException, so code after the call
        ' does not run. Pass EndResponse False to keep going.
        If EndResponse Then context.Response.End()
    End Sub

    Public Sub SendJSON_Dynamic(ByVal RetVal As ResultCodes, ByVal RetMsg As String, ByVal DynObj As Object, Optional ByVal Flag As Boolean = False, Optional ByVal EndResponse As Boolean = True)
        SendJSON(RetVal, RetMsg, DynObj, Flag, EndResponse)
    End Sub

    ' A table written as an array of row objects, column name to value.
    Public Class JSONRetTbl
        Inherits List(Of Dictionary(Of String, Object))

        Public Sub New(ByVal dt As DataTable, Optional ByVal Flag1 As Boolean = False, Optional ByVal Flag2 As Boolean = False)
            For Each dr As DataRow In dt.Rows
                Dim row As New Dictionary(Of String, Object)
                For Each dc As DataColumn In dt.Columns
                    ' A DBNull cell becomes Nothing so that it serializes as JSON null. A table
                    ' without rows gives an empty array.
                    row(dc.ColumnName) = If(IsDBNull(dr(dc)), Nothing, dr(dc))
                Next
                Add(row)
            Next
        End Sub
    End Class

    ' The form fields of a raw body that ASP.NET left out of Request.Form.
    Public Function GetPOSTParams_IECrossDomain_BugFix(ByVal Request As HttpRequest) As NameValueCollection
        ' Rewinding matters because ASP.NET may already have read the stream. The body is decoded
        ' as URL-encoded name=value pairs.
        Request.InputStream.Position = 0
        Return HttpUtility.ParseQueryString(New StreamReader(Request.InputStream).ReadToEnd())
    End Function

    Public Function HasProperty(ByVal obj As Object, ByVal Name As String) As Boolean
        Dim members As IDictionary(Of String, Object) = TryCast(obj, IDictionary(Of String, Object))
        ' Only dictionary-like objects count, such as the ExpandoObjects that JsonReader.Read
        ' builds; anything else gives False. Names match without regard to case.
        Return members IsNot Nothing AndAlso members.Keys.Any(Function(k) String.Equals(k, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    ' The member's value; a missing member gives "" when EmptyIfMissing is True, Nothing when False.
    Public Function GetProperty(ByVal obj As Object, ByVal Name As String, ByVal EmptyIfMissing As Boolean) As Object
        If Not HasProperty(obj, Name) Then Return If(EmptyIfMissing, "", Nothing)
        ' When two keys differ only in case, the first one in the dictionary's enumeration order
        ' is returned.
        Return CType(obj, IDictionary(Of String, Object)).First(Function(p) String.Equals(p.Key, Name, StringComparison.OrdinalIgnoreCase)).Value
    End Function

End Module
