Imports System.Configuration
Imports System.Data.Common
Imports System.Globalization

Module modData

    ''' <summary>
    ''' Picks the literal form that SQLQuotes writes: DBStringN gives a Unicode N'…' string,
    ''' DBNumeric an invariant-culture number, DBDate a date without time and DBDateTime a date with
    ''' time to the second.
    ''' </summary>
    Public Enum DBType
        DBStringN
        DBNumeric
        DBDate
        DBDateTime
    End Enum

    ' A T-SQL literal of the value; NULL for Nothing, DBNull, or a value that is empty or not of the type.
    Public Function SQLQuotes(ByVal Value As Object, ByVal Type As DBType) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return "NULL"
        Dim s As String = CStr(Value)
        Select Case Type
            Case DBType.DBStringN
                ' Doubling each quote keeps the text a single literal, so it's becomes N'it''s'.
                Return "N'" & s.Replace("'", "''") & "'"
            Case DBType.DBNumeric
                Dim d As Decimal
                ' NumberStyles.Number admits a sign, thousands separators and a decimal point, so
                ' "-1,234.50" gives -1234.50. Text that fails to parse falls through to the final
                ' NULL.
                If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then Return d.ToString(CultureInfo.InvariantCulture)
            Case Else
                Dim dt As Date
                ' A Date value is formatted directly and never goes through its culture-dependent
                ' CStr text. Any other value must parse under the invariant culture, or the result
                ' is NULL.
                If TypeOf Value Is Date Then
                    dt = CDate(Value)
                ElseIf Not Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                    Return "NULL"
                End If
                ' DBDate drops the time part. DBDateTime keeps it on a 24-hour clock, so no AM/PM
                ' marker appears.
                Return "'" & dt.ToString(If(Type = DBType.DBDate, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture) & "'"
        End Select
        Return "NULL"
    End Function

    Public Function NZStr(ByVal Value As Object, ByVal DefaultValue As String) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        Return CStr(Value)
    End Function

    Public Function NZInt(ByVal Value As Object, ByVal DefaultValue As Integer) As Integer
        ' IsNumeric guards the conversion, so "abc" gives the default. CInt rounds halves to even
        ' ("2.5" gives 2, "3.5" gives 4), and a number beyond Integer's range still throws
        ' OverflowException.
        If Value Is Nothing OrElse IsDBNull(Value) OrElse Not IsNumeric(Value) Then Return DefaultValue
        Return CInt(Value)
    End Function

    Public Function NZDbl(ByVal Value As Object, ByVal DefaultValue As Double) As Double
        If Value Is Nothing OrElse IsDBNull(Value) OrElse Not IsNumeric(Value) Then Return DefaultValue
        Return CDbl(Value)
    End Function

    ' Fills dt with the first result set of the statement.
    Public Sub ExecSQLDR(ByVal strSQL As String, ByRef dt As DataTable, Optional ByVal Timeout As Integer = 240, Optional ByVal Flag As Boolean = False, Optional ByVal Tag As String = "")
        ' dt gets a new table and is never filled in place. The reader is loaded and closed inside
        ' the lambda because WithCommand disposes the connection as soon as the lambda returns.
        dt = WithCommand(strSQL, Timeout, Function(cmd)
                                              Dim result As New DataTable
                                              Using reader As DbDataReader = cmd.ExecuteReader()
                                                  result.Load(reader)
                                              End Using
                                              Return result
                                          End Function)
    End Sub

    ' The first value of the first result set, or Nothing.
    Public Function ExecSQLScalar(ByVal strSQL As String, Optional ByVal Timeout As Integer = 240, Optional ByVal Flag As Boolean = False, Optional ByVal Tag As String = "") As Object
        Dim value As Object = WithCommand(strSQL, Timeout, Function(cmd) cmd.ExecuteScalar())
        ' DBNull becomes Nothing, so a caller tests one value for both a NULL cell and an empty
        ' result.
        Return If(IsDBNull(value), Nothing, value)
    End Function

    ' The number of rows affected.
    Public Function ExecSQLNonQuery(ByVal strSQL As String, Optional ByVal Timeout As Integer = 240, Optional ByVal Flag As Boolean = False, Optional ByVal Tag As String = "") As Integer
        ' ExecuteNonQuery gives -1 for a statement that reports no row count, such as a SELECT.
        Return WithCommand(strSQL, Timeout, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    ' Runs the statement on a connection of its own, closed afterwards whatever happens.
    Private Function WithCommand(Of T)(ByVal strSQL As String, ByVal Timeout As Integer, ByVal run As Func(Of DbCommand, T)) As T
        ' The provider comes from the HR entry's ProviderName, so this code runs on whichever
        ' factory is registered for it. A missing HR entry leaves cs Nothing and makes the next
        ' line throw NullReferenceException.
        Dim cs As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("HR")
        Using conn As DbConnection = DbProviderFactories.GetFactory(cs.ProviderName).CreateConnection()
            conn.ConnectionString = cs.ConnectionString
            conn.Open()
            Using cmd As DbCommand = conn.CreateCommand()
                cmd.CommandText = strSQL
                cmd.CommandTimeout = Timeout
                ' run's result must not need the connection, which is closed when this returns. An
                ' exception from run propagates after both objects are disposed.
                Return run(cmd)
            End Using
        End Using
    End Function

End Module
