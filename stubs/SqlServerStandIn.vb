' Stand-in for SQL Server and the HR database (tables, views, functions and procedures; can't be had here).
' An ADO.NET provider that keeps the tables in memory, seeded from seed.xml, and answers each statement
' that the HR handlers send by the objects it names, computing the answer from the statement's literals
' and the rows it holds. A statement it does not know fails with an exception that quotes it.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace SqlServerStandIn

    Public NotInheritable Class HRSqlFactory
        Inherits DbProviderFactory

        Public Shared ReadOnly Instance As New HRSqlFactory

        Public Overrides Function CreateConnection() As DbConnection
            Return New HRSqlConnection
        End Function
    End Class

    Public Class HRSqlConnection
        Inherits DbConnection

        Private _state As ConnectionState = ConnectionState.Closed

        Public Overrides Property ConnectionString As String
        Public Overrides ReadOnly Property Database As String = "HR"
        Public Overrides ReadOnly Property DataSource As String = "memory"
        Public Overrides ReadOnly Property ServerVersion As String = "stand-in"

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return _state
            End Get
        End Property

        ''' <summary>
        ''' Open only marks the state Open. Unlike SqlConnection, it contacts no server and never
        ''' checks ConnectionString.
        ''' </summary>
        Public Overrides Sub Open()
            _state = ConnectionState.Open
        End Sub

        Public Overrides Sub Close()
            _state = ConnectionState.Closed
        End Sub

        ''' <summary>
        ''' ChangeDatabase does nothing here, unlike SqlConnection, which switches the connection to
        ''' the named database.
        ''' </summary>
        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            ' Starting a transaction throws NotSupportedException here, whereas
            ' SqlConnection.BeginTransaction starts one.
            Throw New NotSupportedException("Transactions are not supported by the SQL Server stand-in.")
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New HRSqlCommand With {.Connection = Me}
        End Function
    End Class

    Public Class HRSqlCommand
        Inherits DbCommand

        Public Overrides Property CommandText As String
        ''' <summary>
        ''' CommandTimeout is stored but never enforced, so a statement is not cut off after the
        ''' timeout as it would be under SqlCommand.
        ''' </summary>
        Public Overrides Property CommandTimeout As Integer
        Public Overrides Property CommandType As CommandType
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Protected Overrides Property DbConnection As DbConnection
        Protected Overrides Property DbTransaction As DbTransaction

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                ' Any use of Parameters throws here, unlike SqlCommand, so a statement can reach
                ' this provider only as literal SQL text.
                Throw New NotSupportedException("Parameters are not supported by the SQL Server stand-in.")
            End Get
        End Property

        Protected Overrides Function CreateDbParameter() As DbParameter
            Throw New NotSupportedException("Parameters are not supported by the SQL Server stand-in.")
        End Function

        ''' <summary>
        ''' Cancel does nothing here, unlike SqlCommand, which asks the server to stop the running
        ''' statement.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            ' The CommandBehavior is ignored, so flags such as CloseConnection or SingleRow have
            ' no effect. The whole result is computed before the reader is returned, not streamed.
            Return New DataTableReader(HRDatabase.Execute(CommandText).Tables.ToArray())
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return HRDatabase.Execute(CommandText).RowsAffected
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Dim tables As List(Of DataTable) = HRDatabase.Execute(CommandText).Tables
            If tables.Count = 0 OrElse tables(0).Rows.Count = 0 Then Return Nothing
            Return tables(0).Rows(0)(0)
        End Function
    End Class

    Public Class SqlResult
        Public ReadOnly Tables As New List(Of DataTable)
        Public RowsAffected As Integer = -1
    End Class

    Public Module HRDatabase

        Private Const Lit As String = "(N?'(?:[^']|'')*'|NULL|-?\d+(?:\.\d+)?)"
        ''' <summary>
        ''' Every connection shares this one in-memory DataSet for the life of the process. Writes
        ''' are seen at once by all connections with no isolation, and they are gone when the
        ''' process ends.
        ''' </summary>
        Private ReadOnly Db As DataSet = Load()

        Private Function Load() As DataSet
            Dim ds As New DataSet("HR")
            AddTable(ds, "tblHRLookup", "LookupCat", "LookupKey", "Description")
            AddTable(ds, "People", "LoginID:Int32", "PersonID:Int32", "DisplayName", "IsHRAdmin:Boolean", "GroupID:Int32", "DateLeave:DateTime")
            AddTable(ds, "tblHRLVCat", "CatID:Int32", "Name", "Description", "EmpGroup", "BaseTimeAmt:Int32", "CFExpiryDefault", "Duration", "WorkflowID", "ApplicableGender", "ServingNS:Int32")
            AddTable(ds, "tblHRLVTran", "TranID:Int32", "PersonID:Int32", "CatID:Int32", "Category", "StartDate:DateTime", "EndDate:DateTime", "NoOfDays:Double", "Reason", "CoverPerson", "CC", "Dates", "UrgentFlag", "HasAttachment", "EffectiveDate:DateTime", "ExpiryDate:DateTime", "TimeAmt:Double", "OutcomeDetails", "CaseStatus", "AppType", "Status:Int32", "RawJSON")
            AddTable(ds, "tblWFConfigMain", "WorkflowID", "VersionNo:Int32", "ActiveOn:DateTime", "Description", "Category")
            AddTable(ds, "tblWFConfigSteps", "WorkflowID", "VersionNo:Int32", "StepNo:Int32", "StepDescription")
            AddTable(ds, "tblBPRecMainTemplates", "RecID", "RecType", "Description")
            AddTable(ds, "vwHRGetClaims", "ID:Int32", "Date", "Category", "ReceiptNo", "Purpose", "Amount:Double", "RecParentID", "LoginID:Int32", "InvRecID")
            AddTable(ds, "tblHRPVMain", "PVID:Int32", "EventGID", "PVType", "PayTo", "ProjectID", "HasAttachment", "MainRemarks", "MasterPVID", "Approve1", "Approve2", "PVItems", "LoginID:Int32")
            Using seed As IO.Stream = GetType(HRDatabase).Assembly.GetManifestResourceStream("seed.xml")
                ds.ReadXml(seed, XmlReadMode.IgnoreSchema)
            End Using
            Return ds
        End Function

        Private Sub AddTable(ByVal ds As DataSet, ByVal name As String, ByVal ParamArray columns() As String)
            Dim table As DataTable = ds.Tables.Add(name)
            For Each column As String In columns
                Dim parts() As String = column.Split(":"c)
                table.Columns.Add(parts(0), If(parts.Length > 1, Type.GetType("System." & parts(1)), GetType(String)))
            Next
        End Sub

        Public Function PersonOfLogin(ByVal loginID As Integer) As Integer
            SyncLock Db
                Dim person As DataRow = Find("People", "LoginID", loginID)
                Return If(person Is Nothing, 0, CInt(person("PersonID")))
            End SyncLock
        End Function

        Public Function Execute(ByVal sql As String) As SqlResult
            Dim s As String = sql.Trim()
            ' A single lock serializes every statement from every connection, where SQL Server
            ' runs sessions concurrently.
            SyncLock Db
                ' Statements are recognised by case-sensitive substrings and fixed-spacing
                ' patterns, tried in this order, not parsed. Text that SQL Server would accept
                ' with other casing or spacing may miss every test, or hit an earlier one.
                If s.Contains("spHRLV_PreCheck") Then Return PreCheck(s)
                If s.Contains("spHRLV_InsUpdLeaveInfo") Then Return InsUpdLeaveInfo(s)
                If s.Contains("spHRLV_PostCheck") Then Return PostCheck(s)
                If s.Contains("spHRLV_CancelLeave") Then Return CancelLeave(s)
                If s.Contains("spHRLV_CreditDebitLeave") Then Return CreditDebitLeave(s)
                If s.Contains("spHRLV_GetAllApplicationsForApprover") Then Return ApplicationsForApprover(s)
                If s.Contains("spHR_SaveClaims") Then Return SaveClaims(s)
                If s.Contains("spHRPV_UpdatePVMain") Then Return UpdatePVMain(s)
                If s.Contains("FROM tblCtcPersons P") Then Return Employees(s)
                If s.Contains("UPDATE tblHRLVCat SET") Then Return UpdateCategory(s)
                If s.Contains("INSERT INTO tblHRLVCat") Then Return InsertCategory(s)
                If s.Contains("FROM tblHRLVTran T") AndAlso s.Contains("INNER JOIN tblHRLookup L") Then Return MovementChart(s)
                If s.Contains("FROM tblHRLVTran T") AndAlso s.Contains("WHERE T.PersonID = @PersonID") Then Return LeaveList(s)
                If s.Contains("FROM tblBPFinancialCenters BPFC") Then Return ClaimTemplates()
                Dim m As Match
                m = Regex.Match(s, "^SELECT (?:dbo\.|\[dbo\]\.\[)fnHR_IsHRAdmin\]?\((\d+)\);?$")
                If m.Success Then Return Answer("IsHRAdmin", If(Rows("People").Any(Function(r) CInt(r("LoginID")) = CInt(m.Groups(1).Value) AndAlso CBool(r("IsHRAdmin"))), 1, 0))
                m = Regex.Match(s, "^SELECT Description FROM tblHRLookup WHERE LookupCat\s*=\s*" & Lit & " AND LookupKey\s*=\s*" & Lit)
                If m.Success Then Return Select1("tblHRLookup", "Description", Function(r) Same(r("LookupCat"), Value(m.Groups(1).Value)) AndAlso Same(r("LookupKey"), Value(m.Groups(2).Value)))
                m = Regex.Match(s, "^IF EXISTS\(SELECT \* FROM tblHRLookup .* SET Description = " & Lit & " WHERE LookupCat = " & Lit & " AND LookupKey = " & Lit)
                If m.Success Then Return UpdateLookup(Value(m.Groups(2).Value), Value(m.Groups(3).Value), Value(m.Groups(1).Value))
                m = Regex.Match(s, "^SELECT PersonID FROM tblHRLVTran WHERE TranID = " & Lit)
                If m.Success Then Return Select1("tblHRLVTran", "PersonID", Function(r) Same(r("TranID"), Value(m.Groups(1).Value)))
                m = Regex.Match(s, "^SELECT COUNT\(\*\) FROM tblWFConfigMain WHERE WorkflowID = " & Lit)
                If m.Success Then Return Answer("Count", Rows("tblWFConfigMain").Count(Function(r) Same(r("WorkflowID"), Value(m.Groups(1).Value))))
                m = Regex.Match(s, "^INSERT INTO tblWFConfigMain .*VALUES \(" & Lit & ", \(SELECT COUNT\(\*\) \+ 1 FROM tblWFConfigMain WHERE WorkflowID = " & Lit & "\), " & Lit & ", " & Lit & ", " & Lit & ",")
                If m.Success Then
                    Dim id As Object = Value(m.Groups(1).Value)
                    Return Insert("tblWFConfigMain", "WorkflowID", id, "VersionNo", Rows("tblWFConfigMain").Count(Function(r) Same(r("WorkflowID"), id)) + 1, "ActiveOn", ToDate(Value(m.Groups(3).Value)), "Description", Value(m.Groups(4).Value), "Category", Value(m.Groups(5).Value))
                End If
                m = Regex.Match(s, "^INSERT INTO tblWFConfigSteps .*VALUES \(" & Lit & ", \(SELECT MAX\(VersionNo\) FROM tblWFConfigMain WHERE WorkflowID = " & Lit & "\), (\d+), " & Lit & ",")
                If m.Success Then
                    Dim id As Object = Value(m.Groups(1).Value)
                    Dim version As Integer = Rows("tblWFConfigMain").Where(Function(r) Same(r("WorkflowID"), id)).Select(Function(r) CInt(r("VersionNo"))).DefaultIfEmpty(0).Max()
                    Return Insert("tblWFConfigSteps", "WorkflowID", id, "VersionNo", version, "StepNo", CInt(m.Groups(3).Value), "StepDescription", Value(m.Groups(4).Value))
                End If
                m = Regex.Match(s, "^SELECT \* FROM vwHRGetClaims WHERE ID = " & Lit)
                If m.Success Then Return Copy(Rows("vwHRGetClaims").Where(Function(r) Same(r("ID"), Value(m.Groups(1).Value))), "vwHRGetClaims")
                If Regex.IsMatch(s, "^SELECT .* FROM tblHRLVCat\b") AndAlso Not s.Contains(" JOIN ") Then Return Copy(Rows("tblHRLVCat"), "tblHRLVCat")
            End SyncLock
            Throw New InvalidOperationException("The SQL Server stand-in does not know this statement: " & sql)
        End Function

        ' ---- Leave procedures ----

        Private Function PreCheck(ByVal s As String) As SqlResult
            Dim a As List(Of Object) = ExecArgs(s, "spHRLV_PreCheck") ' CatID, @PersonID, TranID, NoOfDays, StartDate, EndDate, Dates
            Dim msg As String = Nothing
            If Find("tblHRLVCat", "CatID", a(0)) Is Nothing Then
                msg = "Unknown leave category."
            ElseIf Num(a(3)) <= 0 Then
                msg = "The number of days must be above 0."
            ElseIf CDate(ToDate(a(5))) < CDate(ToDate(a(4))) Then
                msg = "The end date is before the start date."
            End If
            Return Answer("Success", If(msg Is Nothing, 1, 0), "RetMsg", msg)
        End Function

        Private Function InsUpdLeaveInfo(ByVal s As String) As SqlResult
            ' StartDate, EndDate, Reason, CoverPerson, CC, Dates, CatID, Category, NoOfDays, PID, UrgentFlag, HasAttachment, LoginID
            Dim a As List(Of Object) = ExecArgs(s, "spHRLV_InsUpdLeaveInfo")
            Dim person As Integer = If(Num(a(9)) > 0, CInt(Num(a(9))), PersonOfLogin(CInt(Num(a(12)))))
            Dim tranID As Integer = NextID("tblHRLVTran", "TranID")
            Insert("tblHRLVTran", "TranID", tranID, "PersonID", person, "CatID", a(6), "Category", a(7), "StartDate", ToDate(a(0)), "EndDate", ToDate(a(1)),
                   "NoOfDays", a(8), "Reason", a(2), "CoverPerson", a(3), "CC", a(4), "Dates", a(5), "UrgentFlag", a(10), "HasAttachment", a(11),
                   "CaseStatus", "Active", "AppType", "AP", "Status", 1)
            Return Answer("Success", 1, "RetMsg", "Leave application submitted successfully.", "TranID", tranID)
        End Function

        Private Function PostCheck(ByVal s As String) As SqlResult
            Dim tranID As Object = ExecArgs(s, "spHRLV_PostCheck")(0)
            If Find("tblHRLVTran", "TranID", tranID) IsNot Nothing Then Return Answer("Success", 1, "RetMsg", "")
            Return Answer("Success", 0, "RetMsg", "There is no such leave transaction.")
        End Function

        Private Function CancelLeave(ByVal s As String) As SqlResult
            Dim a As List(Of Object) = ExecArgs(s, "spHRLV_CancelLeave") ' TranID, LoginID, Reason
            Dim tran As DataRow = Find("tblHRLVTran", "TranID", a(0))
            If tran Is Nothing Then
                Dim fail As SqlResult = Answer("Success", 0, "RetMsg", "There is no such leave transaction.")
                fail.RowsAffected = 0
                Return fail
            End If
            tran("CaseStatus") = "EndCancel"
            tran("OutcomeDetails") = If(a(2), DBNull.Value)
            Dim result As SqlResult = Answer("Success", 1, "RetMsg", "Leave cancelled successfully.")
            result.RowsAffected = 1
            Return result
        End Function

        Private Function CreditDebitLeave(ByVal s As String) As SqlResult
            ' CatID, Category, ApplyTo, Employees, EffectiveDate, ExpiryDate, TimeAmt, By, OutcomeDetails, LoginID, Separator
            Dim a As List(Of Object) = ExecArgs(s, "spHRLV_CreditDebitLeave")
            Dim done As New List(Of String), failed As New List(Of String)
            For Each id As Match In Regex.Matches(If(CStr(a(3)), ""), "\d+")
                Dim person As DataRow = Find("People", "PersonID", id.Value)
                If person Is Nothing Then
                    failed.Add("Unknown employee " & id.Value)
                    Continue For
                End If
                Insert("tblHRLVTran", "TranID", NextID("tblHRLVTran", "TranID"), "PersonID", person("PersonID"), "CatID", a(0), "Category", a(1),
                       "EffectiveDate", ToDate(a(4)), "ExpiryDate", ToDate(a(5)), "TimeAmt", a(6), "OutcomeDetails", a(8), "CaseStatus", "EndSuccess", "Status", 1)
                done.Add(CStr(person("DisplayName")))
            Next
            Dim separator As String = CStr(a(10))
            Return Answer("Success", 1, "SuccessMsg", If(done.Count > 0, String.Join(separator, done), Nothing), "FailMsg", If(failed.Count > 0, String.Join(separator, failed), Nothing))
        End Function

        Private Function ApplicationsForApprover(ByVal s As String) As SqlResult
            Dim a As List(Of Object) = ExecArgs(s, "spHRLV_GetAllApplicationsForApprover") ' LoginID, ShowOnBehalf, CaseStatus, PID, DateFrom, DateTo
            Dim status As String = If(CStr(a(2)), "")
            Dim found = Rows("tblHRLVTran").Where(Function(r) Same(r("Category"), "Application") AndAlso (status = "" OrElse Same(r("CaseStatus"), status)) AndAlso
                                                     (Num(a(3)) <= 0 OrElse Same(r("PersonID"), a(3))) AndAlso
                                                     (a(4) Is Nothing OrElse CDate(r("StartDate")) >= CDate(ToDate(a(4)))) AndAlso
                                                     (a(5) Is Nothing OrElse CDate(r("StartDate")) <= CDate(ToDate(a(5)))))
            Return WithNames(found)
        End Function

        Private Function MovementChart(ByVal s As String) As SqlResult
            Dim nextMonth As Date = CDate(ToDate(Value(Regex.Match(s, "AppStartDate < " & Lit).Groups(1).Value)))
            Dim monthStart As Date = CDate(ToDate(Value(Regex.Match(s, "AppEndDate >= " & Lit).Groups(1).Value)))
            Dim table As New DataTable
            For Each column As String In {"DisplayName", "PersonID", "RawJSON", "CaseStatus", "LookupKey", "Name"}
                table.Columns.Add(column, If(column = "PersonID", GetType(Integer), GetType(String)))
            Next
            For Each t As DataRow In Rows("tblHRLVTran").Where(Function(r) Same(r("AppType"), "AP") AndAlso Same(r("Status"), 1) AndAlso Not Same(r("CaseStatus"), "EndFail")).OrderBy(Function(r) CInt(r("PersonID"))).ThenBy(Function(r) CDate(r("StartDate")))
                Dim startDate As Date = CDate(t("StartDate")), endDate As Date = CDate(t("EndDate"))
                If startDate >= nextMonth OrElse endDate < monthStart Then Continue For
                Dim category As DataRow = Find("tblHRLVCat", "CatID", t("CatID"))
                Dim person As DataRow = Find("People", "PersonID", t("PersonID"))
                If category Is Nothing OrElse person Is Nothing Then Continue For
                For Each lookup As DataRow In Rows("tblHRLookup").Where(Function(r) Same(r("Description"), category("Name")))
                    table.Rows.Add(person("DisplayName"), t("PersonID"), t("RawJSON"), t("CaseStatus"), lookup("LookupKey"), category("Name"))
                Next
            Next
            Return Result(table)
        End Function

        Private Function LeaveList(ByVal s As String) As SqlResult
            Dim person As Integer = PersonOf(s)
            Dim categories As List(Of Object) = InList(s, "T.Category"), statuses As List(Of Object) = InList(s, "WFC.CaseStatus")
            Dim catID As Match = Regex.Match(s, "T\.CatID = " & Lit)
            Return WithNames(Rows("tblHRLVTran").Where(Function(r) Same(r("PersonID"), person) AndAlso
                                                           (categories Is Nothing OrElse categories.Any(Function(c) Same(r("Category"), c))) AndAlso
                                                           (statuses Is Nothing OrElse statuses.Any(Function(c) Same(r("CaseStatus"), c))) AndAlso
                                                           (Not catID.Success OrElse Same(r("CatID"), Value(catID.Groups(1).Value)))))
        End Function

        ' Transactions with their category's Name and their person's DisplayName.
        Private Function WithNames(ByVal trans As IEnumerable(Of DataRow)) As SqlResult
            Dim table As DataTable = Db.Tables("tblHRLVTran").Clone()
            table.Columns.Add("Name")
            table.Columns.Add("DisplayName")
            For Each t As DataRow In trans
                Dim row As DataRow = table.Rows.Add(t.ItemArray)
                row("Name") = Find("tblHRLVCat", "CatID", t("CatID"))?("Name")
                row("DisplayName") = Find("People", "PersonID", t("PersonID"))?("DisplayName")
            Next
            Return Result(table)
        End Function

        Private Function Employees(ByVal s As String) As SqlResult
            Dim caller As DataRow = Find("People", "PersonID", PersonOf(s))
            Dim found As IEnumerable(Of DataRow) = Rows("People")
            If s.Contains("ConsolidatedBitMask") Then found = found.Where(Function(r) caller IsNot Nothing AndAlso Same(r("GroupID"), caller("GroupID")))
            If s.Contains("WHERE S.DateLeave IS NULL") Then found = found.Where(Function(r) r.IsNull("DateLeave"))
            If s.Contains("WHERE S.DateLeave < GETDATE()") Then found = found.Where(Function(r) Not r.IsNull("DateLeave") AndAlso CDate(r("DateLeave")) < Now)
            Return Copy(found, "People")
        End Function

        ' ---- Leave categories ----

        Private Function UpdateCategory(ByVal s As String) As SqlResult
            Dim m As Match = Regex.Match(s, "UPDATE tblHRLVCat SET (.*) WHERE CatID = (\d+);")
            Dim category As DataRow = Find("tblHRLVCat", "CatID", m.Groups(2).Value)
            If category Is Nothing Then Return Answer("Success", 0, "FailMsg", BatchMessage(s, "0", "FailMsg"), "SuccessMsg", "")
            Dim vars As Dictionary(Of String, Object) = Variables(s)
            For Each assignment As String In SplitTop(m.Groups(1).Value)
                Dim parts() As String = assignment.Split(New Char() {"="c}, 2)
                SetColumn(category, parts(0).Trim(), parts(1), vars)
            Next
            Return Answer("Success", 1, "SuccessMsg", BatchMessage(s, "1", "SuccessMsg"), "FailMsg", "")
        End Function

        Private Function InsertCategory(ByVal s As String) As SqlResult
            Dim key As Match = Regex.Match(s, "WHERE Name = " & Lit & " AND EmpGroup = " & Lit)
            If Rows("tblHRLVCat").Any(Function(r) Same(r("Name"), Value(key.Groups(1).Value)) AndAlso Same(r("EmpGroup"), Value(key.Groups(2).Value))) Then
                Return Answer("Success", 0, "FailMsg", BatchMessage(s, "0", "FailMsg"), "SuccessMsg", "")
            End If
            Dim m As Match = Regex.Match(s, "INSERT INTO tblHRLVCat \((.*?)\) VALUES \((.*)\); SELECT @CatID = SCOPE_IDENTITY\(\)")
            Dim columns As List(Of String) = SplitTop(m.Groups(1).Value), values As List(Of String) = SplitTop(m.Groups(2).Value)
            Dim vars As Dictionary(Of String, Object) = Variables(s)
            Dim category As DataRow = Db.Tables("tblHRLVCat").NewRow()
            category("CatID") = NextID("tblHRLVCat", "CatID")
            For i As Integer = 0 To columns.Count - 1
                SetColumn(category, columns(i).Trim(), values(i), vars)
            Next
            Db.Tables("tblHRLVCat").Rows.Add(category)
            Return Answer("Success", 1, "CatID", category("CatID"))
        End Function

        ' The batch's own message: SELECT <success> AS Success, '<message>' AS <column>.
        Private Function BatchMessage(ByVal s As String, ByVal success As String, ByVal column As String) As String
            Return CStr(Value(Regex.Match(s, "SELECT " & success & " AS Success, " & Lit & " AS " & column).Groups(1).Value))
        End Function

        ' The batch's variables: IF LEN(N'x') > 0 SET @Var = <literal> or CONVERT(int, <literal>), and @MinsPerDay.
        Private Function Variables(ByVal s As String) As Dictionary(Of String, Object)
            Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each m As Match In Regex.Matches(s, "IF LEN\(" & Lit & "\) > 0 SET @(\w+) = (?:CONVERT\(int, )?" & Lit)
                If CStr(If(Value(m.Groups(1).Value), "")) <> "" Then vars(m.Groups(2).Value) = Value(m.Groups(3).Value)
            Next
            vars("MinsPerDay") = Rows("tblHRLookup").Where(Function(r) Same(r("LookupCat"), "HRSettings") AndAlso Same(r("LookupKey"), "MinsPerDay")).Select(Function(r) Num(r("Description"))).FirstOrDefault()
            Return vars
        End Function

        ' Sets a column that the table keeps from a literal, a variable, or a product of those.
        Private Sub SetColumn(ByVal row As DataRow, ByVal column As String, ByVal expression As String, ByVal vars As Dictionary(Of String, Object))
            ' A column that the table lacks is skipped without error, where SQL Server rejects an
            ' invalid column name.
            If Not row.Table.Columns.Contains(column) Then Return
            Dim factors() As String = expression.Trim().Split(New String() {" * "}, StringSplitOptions.None)
            Dim result As Object = 1
            For Each factor As String In factors
                Dim f As String = factor.Trim(), v As Object = Nothing
                If f.StartsWith("@") Then
                    If Not vars.TryGetValue(f.Substring(1), v) Then v = Nothing
                ElseIf Regex.IsMatch(f, "^" & Lit & "$") Then
                    v = Value(f)
                Else
                    ' Any expression other than literals and variables joined by " * " leaves the
                    ' column as it was, instead of being evaluated as SQL Server would.
                    Return
                End If
                If factors.Length = 1 Then result = v Else result = If(v Is Nothing OrElse result Is Nothing, Nothing, Num(result) * Num(v))
            Next
            row(column) = If(result, DBNull.Value)
        End Sub

        ' ---- Claims and payment vouchers ----

        Private Function ClaimTemplates() As SqlResult
            Return Copy(Rows("tblBPRecMainTemplates").Where(Function(r) Same(r("RecType"), "C")).OrderBy(Function(r) CStr(r("Description"))), "tblBPRecMainTemplates")
        End Function

        Private Function SaveClaims(ByVal s As String) As SqlResult
            Dim a As List(Of Object) = ExecArgs(s, "spHR_SaveClaims") ' Date, Category, ReceiptNo, Purpose, Amount, RecParentID, LoginID
            If CStr(If(a(5), "")) = "" Then Return Answer("RetMsg", "There is no claims template for this login.", "InvRecID", Nothing)
            Dim id As Integer = NextID("vwHRGetClaims", "ID")
            Dim invRecID As String = a(5) & "-" & id
            Insert("vwHRGetClaims", "ID", id, "Date", a(0), "Category", a(1), "ReceiptNo", a(2), "Purpose", a(3), "Amount", a(4), "RecParentID", a(5), "LoginID", a(6), "InvRecID", invRecID)
            Return Answer("RetMsg", Nothing, "InvRecID", invRecID)
        End Function

        Private Function UpdatePVMain(ByVal s As String) As SqlResult
            Dim a As List(Of Object) = ExecArgs(s, "spHRPV_UpdatePVMain")
            Dim columns() As String = {"PVID", "EventGID", "PVType", "PayTo", "ProjectID", "HasAttachment", "MainRemarks", "MasterPVID", "Approve1", "Approve2", "PVItems", "LoginID"}
            Dim voucher As DataRow
            If CStr(If(a(0), "")) = "" Then
                voucher = Db.Tables("tblHRPVMain").Rows.Add(NextID("tblHRPVMain", "PVID"))
            Else
                voucher = Find("tblHRPVMain", "PVID", a(0))
                If voucher Is Nothing Then Return Answer("Success", 0, "RetMsg", "There is no such payment voucher.", "PVID", a(0))
            End If
            For i As Integer = 1 To columns.Length - 1
                voucher(columns(i)) = If(a(i), DBNull.Value)
            Next
            Return Answer("Success", 1, "RetMsg", "Payment voucher saved successfully.", "PVID", voucher("PVID"))
        End Function

        Private Function UpdateLookup(ByVal cat As Object, ByVal key As Object, ByVal description As Object) As SqlResult
            Dim lookup As DataRow = Rows("tblHRLookup").FirstOrDefault(Function(r) Same(r("LookupCat"), cat) AndAlso Same(r("LookupKey"), key))
            If lookup Is Nothing Then Return Insert("tblHRLookup", "LookupCat", cat, "LookupKey", key, "Description", description)
            lookup("Description") = description
            Return New SqlResult With {.RowsAffected = 1}
        End Function

        ' ---- Helpers ----

        Private Function Rows(ByVal table As String) As IEnumerable(Of DataRow)
            Return Db.Tables(table).Rows.Cast(Of DataRow)()
        End Function

        ' The first row whose column holds the value, or Nothing.
        Private Function Find(ByVal table As String, ByVal column As String, ByVal value As Object) As DataRow
            Return Rows(table).FirstOrDefault(Function(r) Same(r(column), value))
        End Function

        Private Function NextID(ByVal table As String, ByVal column As String) As Integer
            Return Rows(table).Select(Function(r) CInt(r(column))).DefaultIfEmpty(0).Max() + 1
        End Function

        Private Function Insert(ByVal table As String, ByVal ParamArray pairs() As Object) As SqlResult
            Dim row As DataRow = Db.Tables(table).NewRow()
            For i As Integer = 0 To pairs.Length - 1 Step 2
                row(CStr(pairs(i))) = If(pairs(i + 1), DBNull.Value)
            Next
            Db.Tables(table).Rows.Add(row)
            Return New SqlResult With {.RowsAffected = 1}
        End Function

        Private Function Result(ByVal table As DataTable) As SqlResult
            Dim r As New SqlResult
            r.Tables.Add(table)
            Return r
        End Function

        ' A one-row answer: column name, value, column name, value, ...
        Private Function Answer(ByVal ParamArray pairs() As Object) As SqlResult
            Dim table As New DataTable
            Dim values As New List(Of Object)
            For i As Integer = 0 To pairs.Length - 1 Step 2
                table.Columns.Add(CStr(pairs(i)), If(pairs(i + 1) Is Nothing, GetType(String), pairs(i + 1).GetType()))
                values.Add(If(pairs(i + 1), DBNull.Value))
            Next
            table.Rows.Add(values.ToArray())
            Return Result(table)
        End Function

        Private Function Select1(ByVal table As String, ByVal column As String, ByVal where As Func(Of DataRow, Boolean)) As SqlResult
            Dim t As New DataTable
            t.Columns.Add(column, Db.Tables(table).Columns(column).DataType)
            For Each r As DataRow In Rows(table).Where(where)
                t.Rows.Add(r(column))
            Next
            Return Result(t)
        End Function

        Private Function Copy(ByVal found As IEnumerable(Of DataRow), ByVal table As String) As SqlResult
            Dim t As DataTable = Db.Tables(table).Clone()
            For Each r As DataRow In found.ToList()
                t.ImportRow(r)
            Next
            Return Result(t)
        End Function

        ' Compares a stored value with a literal as SQL Server would: NULL matches nothing.
        Private Function Same(ByVal stored As Object, ByVal literal As Object) As Boolean
            If stored Is Nothing OrElse IsDBNull(stored) OrElse literal Is Nothing OrElse IsDBNull(literal) Then Return False
            If TypeOf stored Is String OrElse TypeOf literal Is String AndAlso Not IsNumeric(literal) Then Return String.Equals(CStr(stored), CStr(literal), StringComparison.OrdinalIgnoreCase)
            Return IsNumeric(literal) AndAlso CDbl(stored) = CDbl(literal)
        End Function

        Private Function Num(ByVal value As Object) As Double
            If value Is Nothing OrElse IsDBNull(value) OrElse Not IsNumeric(value) Then Return 0
            Return CDbl(value)
        End Function

        Private Function ToDate(ByVal value As Object) As Object
            If value Is Nothing OrElse CStr(value) = "" Then Return Nothing
            ' Date text is parsed with the invariant culture whatever the session's DATEFORMAT or
            ' language, settings that SQL Server applies to such strings.
            Return Date.Parse(CStr(value), CultureInfo.InvariantCulture)
        End Function

        ' A T-SQL literal's value: N'…' or '…' unquoted, a number, NULL as Nothing; other words as written.
        Private Function Value(ByVal token As String) As Object
            Dim t As String = token.Trim()
            If t.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            If t.EndsWith("'") AndAlso (t.StartsWith("'") OrElse t.StartsWith("N'")) Then Return t.Substring(t.IndexOf("'"c) + 1, t.Length - t.IndexOf("'"c) - 2).Replace("''", "'")
            Dim n As Decimal
            If Decimal.TryParse(t, NumberStyles.Number, CultureInfo.InvariantCulture, n) Then Return n
            Return t
        End Function

        ' Splits at the commas that stand outside quotes and parentheses.
        Private Function SplitTop(ByVal text As String) As List(Of String)
            Dim parts As New List(Of String), depth As Integer = 0, quoted As Boolean = False, start As Integer = 0
            For i As Integer = 0 To text.Length - 1
                Select Case text(i)
                    Case "'"c : quoted = Not quoted
                    Case "("c : If Not quoted Then depth += 1
                    Case ")"c : If Not quoted Then depth -= 1
                    Case ","c
                        If Not quoted AndAlso depth = 0 Then
                            parts.Add(text.Substring(start, i - start))
                            start = i + 1
                        End If
                End Select
            Next
            parts.Add(text.Substring(start))
            Return parts
        End Function

        ' The values of a procedure call's arguments, up to the end of its statement.
        Private Function ExecArgs(ByVal s As String, ByVal proc As String) As List(Of Object)
            Dim text As String = s.Substring(s.IndexOf(proc) + proc.Length).TrimStart("]"c)
            Dim quoted As Boolean = False
            For i As Integer = 0 To text.Length - 1
                If text(i) = "'"c Then quoted = Not quoted
                If text(i) = ";"c AndAlso Not quoted Then
                    text = text.Substring(0, i)
                    Exit For
                End If
            Next
            Return SplitTop(text).Select(Function(arg) Value(arg)).ToList()
        End Function

        ' @PersonID / @PID: the number that the batch SETs, else the person of the LoginID that it names.
        Private Function PersonOf(ByVal s As String) As Integer
            Dim m As Match = Regex.Match(s, "SET @P(?:ersonID|ID) = N?'?(\d+)")
            If m.Success Then Return CInt(m.Groups(1).Value)
            Return PersonOfLogin(CInt(Regex.Match(s, "LoginID = (\d+)").Groups(1).Value))
        End Function

        ' The values of "<column> IN (…)", or Nothing when the statement does not narrow by it.
        Private Function InList(ByVal s As String, ByVal column As String) As List(Of Object)
            Dim m As Match = Regex.Match(s, Regex.Escape(column) & " IN \(([^)]*)\)")
            If Not m.Success Then Return Nothing
            Return SplitTop(m.Groups(1).Value).Select(Function(v) Value(v)).ToList()
        End Function

    End Module

End Namespace
