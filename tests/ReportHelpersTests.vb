' Starts the SQL Server stand-in once, on the port that SQL_STANDIN_PORT gives (unset or 0: a free one),
' with the schema script that ships with the main code.
Public Class SqlServerFixture
    Implements IDisposable

    ''' <summary>
    ''' Val reads only the leading number of the variable's text, so an unset or non-numeric value
    ''' gives 0. The schema path is resolved beside the test assembly, so Schema.sql has to sit in a
    ''' DataAccess folder of the output.
    ''' </summary>
    Public ReadOnly Server As New Stubs.SqlServerStandIn(IO.File.ReadAllText(IO.Path.Combine(
        IO.Path.GetDirectoryName(New Uri(GetType(SqlServerFixture).Assembly.CodeBase).LocalPath), "DataAccess", "Schema.sql")),
        CInt(Val(Environment.GetEnvironmentVariable("SQL_STANDIN_PORT"))))

    ''' <summary>
    ''' xUnit disposes a class fixture once, after the last test of the class, so the server
    ''' outlives every test instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit builds a new instance for each test, so the fields below are fresh per test while the
''' server is shared through the fixture.
''' </summary>
Public Class ReportHelpersTests
    Implements IClassFixture(Of SqlServerFixture)

    Private ReadOnly _server As Stubs.SqlServerStandIn
    Private ReadOnly _db As String = "t" & Guid.NewGuid().ToString("N")  ' each test gets its own database
    ''' <summary>
    ''' Keys of the two history types that AddHistoryTypes inserts; sorted by description, Call
    ''' comes before Meeting, so _meeting is the key found in row 1.
    ''' </summary>
    Private ReadOnly _call As Guid = Guid.NewGuid(), _meeting As Guid = Guid.NewGuid()

    Public Sub New(ByVal fixture As SqlServerFixture)
        _server = fixture.Server
    End Sub

    Private Function Connection() As SqlConnection
        ' The connection is returned unopened; callers open it, and
        ' FillDataTableWithRetryReopensAClosedConnection relies on that.
        Return DataAccess.ReportHelpers.CreateConnection(_server.DataSource, "Tests", _db, "sa", "pw", 10, 10, "")
    End Function

    ' Runs SQL on this test's database with the values as @p0, @p1, ...
    Private Sub Run(ByVal sql As String, ByVal ParamArray values() As Object)
        ' The connection and the command are both disposed when the statement ends, so each call
        ' works on a connection of its own.
        Using c As SqlConnection = Connection(), command As New SqlCommand(sql, c)
            c.Open()
            For i As Integer = 0 To values.Length - 1
                ' Placeholders are numbered by position, so one value can be named more than once
                ' in the SQL, as @p1 is in SaveListSettings; DBNull.Value reaches the server as
                ' NULL.
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AddHistoryTypes()
        Run("INSERT INTO HistoryTypes (_HstTypUId, _Description) VALUES (@p0, @p1), (@p2, @p3)", _call, "Call", _meeting, "Meeting")
    End Sub

    ' For each saved list: one row of the user Ann, one shared with no contact, one shared with a blank one.
    Private Sub SaveListSettings()
        For Each name As String In {"Listview4_Filters", "Listview4_Aggregates", "Listview4_Sorts"}
            ' The list name is passed once as @p1 and shared by all three rows, while LvData joins
            ' the list name to the kind of contact, so each returned value shows which row it came
            ' from.
            Run("INSERT INTO Listview_Express (LvData, LvName, ContactName) VALUES (@p0, @p1, @p2), (@p3, @p1, @p4), (@p5, @p1, @p6)",
                name & " Ann", name, "Ann", name & " null", DBNull.Value, name & " blank", "")
        Next
    End Sub

    Private Shared Function Sorted(ByVal values As String()) As String()
        ' Results are sorted before they are compared, so the tests do not depend on the order in
        ' which the helpers return rows.
        Return values.OrderBy(Function(v) v).ToArray()
    End Function

    <Fact>
    Public Sub ExecuteNonQueryWithRetryReturnsRowsAffected()
        AddHistoryTypes()
        Dim c As SqlConnection = Connection()
        c.Open()
        ' The insert copies one _History row per history type, so two rows are affected; this
        ' helper takes a connection that is already open.
        Assert.Equal(2, DataAccess.ReportHelpers.ExecuteNonQueryWithRetry("INSERT INTO _History (_HstUID, _HstTypUId) SELECT newid(), _HstTypUId FROM HistoryTypes", c))
        c.Close()
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryWithReconnectReturnsRowsAffected()
        AddHistoryTypes()
        ' This helper opens its own connection from server, database and credentials; the update
        ' touches both history types, giving 2.
        Assert.Equal(2, DataAccess.ReportHelpers.ExecuteNonQueryWithReconnect("UPDATE HistoryTypes SET _Description = upper(_Description)", _server.DataSource, _db, "sa", "pw"))
    End Sub

    <Fact>
    Public Sub FillDataTableWithRetryReopensAClosedConnection()
        AddHistoryTypes()
        Dim closed As SqlConnection = Connection()
        ' Because the call can replace the connection through its parameter, the original is kept
        ' in closed to detect the swap; the replacement is left open on the same database.
        Dim c As SqlConnection = closed
        Dim table As DataTable = DataAccess.ReportHelpers.FillDataTableWithRetry(c, "SELECT _Description FROM HistoryTypes ORDER BY _Description")
        Assert.NotSame(closed, c)
        Assert.Equal(ConnectionState.Open, c.State)
        Assert.Equal(_db, c.Database)
        Assert.Equal({"Call", "Meeting"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        c.Close()
    End Sub

    <Fact>
    Public Sub FillDataTableWithReconnectReturnsTheRows()
        AddHistoryTypes()
        Dim table As DataTable = DataAccess.ReportHelpers.FillDataTableWithReconnect("SELECT _HstTypUId, _Description FROM HistoryTypes ORDER BY _Description", _server.DataSource, _db, "sa", "pw")
        Assert.Equal(2, table.Rows.Count)
        Assert.Equal(_meeting, table.Rows(1)("_HstTypUId"))
    End Sub

    <Fact>
    Public Sub GetFirstColumnValuesGivesTextWithBlankForNull()
        AddHistoryTypes()
        ' A third type with a NULL description: ascending order puts NULL first, so its blank text
        ' leads the result, and only the first selected column is returned.
        Run("INSERT INTO HistoryTypes (_HstTypUId, _Description) VALUES (@p0, NULL)", Guid.NewGuid())
        Dim c As SqlConnection = Connection()
        Assert.Equal({"", "Call", "Meeting"}, DataAccess.ReportHelpers.GetFirstColumnValues(c, "SELECT _Description, _HstTypUId FROM HistoryTypes ORDER BY _Description"))
    End Sub

    <Fact>
    Public Sub QueryColumnValuesReadsPrivateOrSharedFilters()
        SaveListSettings()
        Dim c As SqlConnection = Connection()
        ' With True the private row joins the two shared rows; with False only the rows whose
        ' contact is NULL or blank come back. Neither call returns Aggregates or Sorts rows.
        Assert.Equal({"Listview4_Filters Ann", "Listview4_Filters blank", "Listview4_Filters null"}, Sorted(DataAccess.ReportHelpers.QueryColumnValues(c, True)))
        Assert.Equal({"Listview4_Filters blank", "Listview4_Filters null"}, Sorted(DataAccess.ReportHelpers.QueryColumnValues(c, False)))
    End Sub

    <Fact>
    Public Sub QueryColumnValuesStrictReadsPrivateOrSharedAggregates()
        SaveListSettings()
        Dim c As SqlConnection = Connection()
        Assert.Equal({"Listview4_Aggregates Ann", "Listview4_Aggregates blank", "Listview4_Aggregates null"}, Sorted(DataAccess.ReportHelpers.QueryColumnValuesStrict(c, True)))
        ' Called without the flag, QueryColumnValuesStrict returns only the shared rows, as with
        ' False.
        Assert.Equal({"Listview4_Aggregates blank", "Listview4_Aggregates null"}, Sorted(DataAccess.ReportHelpers.QueryColumnValuesStrict(c)))
    End Sub

    <Fact>
    Public Sub ReadColumnRowsReadsAllSorts()
        SaveListSettings()
        Assert.Equal({"Listview4_Sorts Ann", "Listview4_Sorts blank", "Listview4_Sorts null"}, Sorted(DataAccess.ReportHelpers.ReadColumnRows(Connection())))
    End Sub

    <Fact>
    Public Sub ServerErrorsReachTheCaller()
        ' The table is dropped first so that the last two calls, which read Listview_Express, fail
        ' on the server.
        Run("DROP TABLE Listview_Express")
        Dim wrong As SqlException = Assert.Throws(Of SqlException)(Function() DataAccess.ReportHelpers.ExecuteNonQueryWithReconnect("UPDATE NoSuchTable SET x = 1", _server.DataSource, _db, "sa", "pw"))
        Assert.Contains("no such table: NoSuchTable", wrong.Message)
        ' FillDataTableWithRetry wraps an error that it does not know in one that names the command.
        Dim wrapped As Exception = Assert.Throws(Of Exception)(Function() DataAccess.ReportHelpers.FillDataTableWithRetry(Connection(), "SELECT * FROM NoSuchTable"))
        ' The command text follows a fixed prefix, and the server's error stays reachable as
        ' InnerException.
        Assert.Equal("Timeout. Command never executed: SELECT * FROM NoSuchTable", wrapped.Message)
        Assert.Contains("no such table: NoSuchTable", wrapped.InnerException.Message)
        ' ExecuteNonQueryWithRetry gives up after ten tries in the same way.
        Dim c As SqlConnection = Connection()
        c.Open()
        ' The retries run on a task so their time is bounded: if they outlast 60 seconds, Wait
        ' returns False without throwing and Assert.Throws fails.
        Dim attempt As Task(Of Integer) = Task.Run(Function() DataAccess.ReportHelpers.ExecuteNonQueryWithRetry("UPDATE NoSuchTable SET x = 1", c))
        Assert.Throws(Of AggregateException)(Sub() attempt.Wait(60000))
        ' attempt.Exception is an AggregateException; its InnerException is the wrapping error
        ' that names the update.
        Assert.Equal("Timeout. Command never executed: UPDATE NoSuchTable SET x = 1", attempt.Exception.InnerException.Message)
        ' Unlike the retrying helpers, these two let the SqlException through unwrapped.
        Assert.Contains("no such table: Listview_Express", Assert.Throws(Of SqlException)(Function() DataAccess.ReportHelpers.QueryColumnValuesStrict(Connection())).Message)
        Assert.Contains("no such table: Listview_Express", Assert.Throws(Of SqlException)(Function() DataAccess.ReportHelpers.ReadColumnRows(Connection())).Message)
    End Sub

    <Fact>
    Public Sub BuildChangeSummaryInsertsTwoDetachedRows()
        Dim table As New DataTable
        table.Columns.Add("Id", GetType(Integer)).AutoIncrement = True
        table.Columns.Add("_HstTypUId")
        table.Columns.Add("_Description")
        Dim newRow As DataRow = table.NewRow()
        newRow("_HstTypUId") = "K'1"
        newRow("_Description") = " "
        ' Both rows are detached, never added to the table, which yields an INSERT. Id is left out
        ' of it, the quote in K'1 is doubled, and the whitespace-only description is written as
        ' NULL.
        Assert.Equal("INSERT INTO [HistoryTypes] ([_HstTypUId], [_Description]) VALUES ('K''1', NULL)",
            DataAccess.ReportHelpers.BuildChangeSummary("HistoryTypes", table.NewRow(), newRow, _server.DataSource, _db, "sa", "pw"))
    End Sub

    <Fact>
    Public Sub BuildChangeSummaryUpdatesTheChangedColumnsByTheKey()
        Dim table As New DataTable
        table.Columns.Add("_Description")
        table.Columns.Add("_HstTypUId")
        table.Columns.Add("Note")
        table.Columns.Add("SameNote")
        ' oldRow is added to the table while newRow stays detached, which yields an UPDATE. Only
        ' _Description and Note differ, so SameNote stays out of the SET, and _HstTypUId, the key
        ' looked up for HistoryTypes on the server, goes to the WHERE.
        Dim oldRow As DataRow = table.Rows.Add("Call", "K1", "x", "s")
        Dim newRow As DataRow = table.NewRow()
        newRow.ItemArray = {"Meeting", "K1", DBNull.Value, "s"}
        Assert.Equal("UPDATE [HistoryTypes] SET [_Description]='Meeting', [Note]=NULL WHERE [_HstTypUId]='K1'",
            DataAccess.ReportHelpers.BuildChangeSummary("HistoryTypes", oldRow, newRow, _server.DataSource, _db, "sa", "pw"))
        ' Excluded names are whole column names.
        Assert.Equal("UPDATE [HistoryTypes] SET [Note]=NULL WHERE [_HstTypUId]='K1'",
            DataAccess.ReportHelpers.BuildChangeSummary("HistoryTypes", oldRow, newRow, _server.DataSource, _db, "sa", "pw", "_Description, SameNote"))
        ' A table with no key column gives an error, not a statement without its WHERE.
        Assert.Throws(Of ArgumentException)(Function() DataAccess.ReportHelpers.BuildChangeSummary("NoSuchTable", oldRow, newRow, _server.DataSource, _db, "sa", "pw"))
        ' When every value is equal there is nothing to write, and an SQL comment comes back
        ' instead of a statement.
        newRow.ItemArray = oldRow.ItemArray
        Assert.Equal("-- No changes in [HistoryTypes]", DataAccess.ReportHelpers.BuildChangeSummary("HistoryTypes", oldRow, newRow, _server.DataSource, _db, "sa", "pw"))
    End Sub

End Class
