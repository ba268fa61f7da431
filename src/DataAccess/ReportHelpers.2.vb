Imports System.Data.SqlClient

Namespace DataAccess
    Partial Friend Module ReportHelpers

        ''' <summary>
        ''' Reads rows for three fixed LvName values from the Listview_Express table and returns
        ''' each row's first column as a string array; also builds the text of one INSERT or UPDATE
        ''' statement that describes how one DataRow differs from another. The three readers fill a
        ''' DataSet through a SqlDataAdapter on a connection the caller passes in.
        ''' BuildChangeSummary instead opens its own connection with CreateConnection, looks up the
        ''' key column with GetPrimaryKeyColumn, and closes that connection in a Finally block. It
        ''' returns the SQL text and does not run it. Any column name that appears as a whole word
        ''' in the Except string is left out of the generated statement.
        ''' </summary>
        Friend Function QueryColumnValues(ByVal connection As Object, ByVal IsPrivate As Boolean) As String()
            Dim da As SqlDataAdapter
            ' When IsPrivate is False, only rows whose ContactName is null or empty are selected;
            ' when it is True, every row for that LvName is returned.
            If IsPrivate Then
                da = New SqlDataAdapter("SELECT * FROM Listview_Express WHERE LvName='Listview4_Filters' ORDER BY LvName", CType(connection, SqlConnection))
            Else
                da = New SqlDataAdapter("SELECT * FROM Listview_Express WHERE (ContactName Is Null OR ContactName='') AND LvName='Listview4_Filters' ORDER BY LvName", CType(connection, SqlConnection))
            End If
            Dim ds As New DataSet
            Try
                da.Fill(ds, "Listview_Express")
                ' The upper bound is Rows.Count - 1, so zero rows give an empty array rather than
                ' Nothing; Item(0) is the first column in the table's own column order.
                Dim Arr(ds.Tables("Listview_Express").Rows.Count - 1) As String
                For i As Integer = 0 To ds.Tables("Listview_Express").Rows.Count - 1
                    ' CStr of a DBNull throws an InvalidCastException, which the SqlException
                    ' handler below does not catch.
                    Arr(i) = CStr(ds.Tables("Listview_Express").Rows(i).Item(0))
                Next i
                QueryColumnValues = Arr
            Catch ex As SqlException
                ' On a database error the message is shown and Nothing is returned, so callers
                ' must handle both Nothing and an empty array.
                MsgBox(ex.Message)
                QueryColumnValues = Nothing
            End Try

        End Function

        Friend Function QueryColumnValuesStrict(ByVal connection As Object, Optional ByVal IsPrivate As Boolean = False) As String()
            Dim da As SqlDataAdapter
            If IsPrivate Then
                da = New SqlDataAdapter("SELECT * FROM Listview_Express WHERE LvName='Listview4_Aggregates' ORDER BY LvName", CType(connection, SqlConnection))
            Else
                da = New SqlDataAdapter("SELECT * FROM Listview_Express WHERE (ContactName Is Null OR ContactName='') AND LvName='Listview4_Aggregates' ORDER BY LvName", CType(connection, SqlConnection))
            End If
            Dim ds As New DataSet
            Try
                ' Fill is given no table name here, so the result is read through Tables(0).
                da.Fill(ds)
                Dim Arr(ds.Tables(0).Rows.Count - 1) As String
                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    Arr(i) = CStr(ds.Tables(0).Rows(i).Item(0))
                Next i
                QueryColumnValuesStrict = Arr
            Catch ex As SqlException
                ' Unlike QueryColumnValues, database errors reach the caller instead of being
                ' shown in a message box.
                Throw ex
            End Try

        End Function

        Friend Function ReadColumnRows(ByVal connection As Object) As String()
            ' There is no ContactName filter and no ORDER BY, so rows come back in whatever order
            ' the server returns them.
            Dim da As New SqlDataAdapter("SELECT * FROM Listview_Express WHERE LvName='Listview4_Sorts'", CType(connection, SqlConnection))
            Dim ds As New DataSet
            Try
                da.Fill(ds)
                Dim Arr(ds.Tables(0).Rows.Count - 1) As String
                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    Arr(i) = CStr(ds.Tables(0).Rows(i).Item(0))
                Next i
                ReadColumnRows = Arr
            Catch ex As SqlException
                Throw ex
            End Try

        End Function


        Friend Function BuildChangeSummary(ByVal tableName As Object, ByVal oldRow As Object, ByVal newRow As Object, ByVal oSecurity As Object, ByVal oDatabase As Object, ByVal oUser As Object, ByVal oPassword As Object, Optional ByVal Except As String = "") As String
            Dim cnUpdate As SqlConnection = Nothing
            Dim sql As String = ""

            Try
                ' This connection is used only to look up the key column; the statement itself is
                ' only built.
                cnUpdate = CreateConnection(oSecurity, "ACT", DirectCast(oDatabase, String), DirectCast(oUser, String), DirectCast(oPassword, String), 90, 500, "")
                If cnUpdate.State <> ConnectionState.Open Then cnUpdate.Open()

                Dim keyColumn As String = GetPrimaryKeyColumn(cnUpdate, tableName)
                ' A missing oldRow is replaced by a new row from the same table, which is
                ' Detached. If newRow is also Detached, an INSERT is built; otherwise newRow is
                ' compared against that blank row.
                If oldRow Is Nothing Then oldRow = CType(newRow, DataRow).Table.NewRow

                If CType(oldRow, DataRow).RowState = DataRowState.Detached And CType(newRow, DataRow).RowState = DataRowState.Detached Then
                    Dim columnNames As New List(Of String)
                    Dim columnsSQL As New System.Text.StringBuilder
                    Dim values As New List(Of String)
                    Dim valuesSQL As New System.Text.StringBuilder
                    sql = "INSERT INTO [" & CStr(tableName) & "] ("

                    For i As Integer = 0 To CType(newRow, DataRow).Table.Columns.Count - 1
                        ' AutoIncrement columns are skipped. The lookarounds match a column name
                        ' only as a whole word: with Except "Id, Name", column Id is excluded, but
                        ' "OrderId" in Except would not exclude Id.
                        If Not CType(newRow, DataRow).Table.Columns(i).AutoIncrement And Not System.Text.RegularExpressions.Regex.IsMatch(Except, "(?<!\w)" & System.Text.RegularExpressions.Regex.Escape(CType(newRow, DataRow).Table.Columns(i).ColumnName) & "(?!\w)") Then
                            If columnNames.Count > 0 Then
                                columnsSQL.Append(", ")
                                valuesSQL.Append(", ")
                            End If
                            columnNames.Add(CType(newRow, DataRow).Table.Columns(i).ColumnName)
                            columnsSQL.Append("[" & CType(newRow, DataRow).Table.Columns(i).ColumnName & "]")
                            values.Add(CType(newRow, DataRow)(CType(newRow, DataRow).Table.Columns(i).ColumnName).ToString)
                            ' Values that are empty or all whitespace become NULL, and DBNull also
                            ' becomes NULL because its text is empty. Other values are quoted with
                            ' single quotes doubled, so O'Brien becomes 'O''Brien'; numbers are
                            ' quoted too.
                            If Len(Trim(CType(newRow, DataRow)(CType(newRow, DataRow).Table.Columns(i).ColumnName).ToString.Replace("'", "''"))) > 0 Then
                                valuesSQL.Append("'" & CType(newRow, DataRow)(CType(newRow, DataRow).Table.Columns(i).ColumnName).ToString.Replace("'", "''") & "'")
                            Else
                                valuesSQL.Append("NULL")
                            End If
                        End If
                    Next i

                    sql = sql & columnsSQL.ToString
                    sql = sql & ") VALUES ("
                    sql = sql & valuesSQL.ToString
                    sql = sql & ")"
                Else
                    Dim changedColumns As New List(Of String)
                    Dim changedValues As New List(Of String)
                    Dim setSQL As New System.Text.StringBuilder
                    sql = "UPDATE [" & CStr(tableName) & "] SET "

                    For i As Integer = 0 To CType(newRow, DataRow).Table.Columns.Count - 1
                        Dim newValue As Object = CType(newRow, DataRow)(CType(newRow, DataRow).Table.Columns(i).ColumnName)
                        Dim oldValue As Object = CType(oldRow, DataRow)(CType(newRow, DataRow).Table.Columns(i).ColumnName)
                        Dim changed As Boolean = False
                        Try
                            ' And binds tighter than Or, so this reads as (new is null and old is
                            ' not) or (new is not null and old is). It catches a change in either
                            ' direction between null and a value.
                            If newValue.GetType Is GetType(DBNull) And Not oldValue.GetType Is GetType(DBNull) Or Not newValue.GetType Is GetType(DBNull) And oldValue.GetType Is GetType(DBNull) Then
                                changed = True
                            Else
                                If newValue.GetType Is oldValue.GetType Then
                                    Try
                                        If newValue.GetType IsNot GetType(DBNull) Then
                                            ' This is a late-bound comparison of two values of the
                                            ' same runtime type. If the comparison throws, the
                                            ' exception is ignored and changed stays False. Values
                                            ' of different runtime types are marked changed in the
                                            ' Else branch.
                                            If newValue <> oldValue Then
                                                changed = True
                                            End If
                                        End If
                                    Catch exCompare As Exception
                                    End Try
                                Else
                                    changed = True
                                End If
                            End If
                        Catch exValue As Exception
                        End Try

                        ' Equal text overrides every test above. Integer 5 against Long 5 is first
                        ' marked changed because the types differ, then reset here; two DBNulls
                        ' also end up unchanged.
                        If newValue.ToString = oldValue.ToString Then
                            changed = False
                        End If

                        ' The same whole-word Except test as the INSERT branch, applied only to
                        ' columns that changed.
                        If changed And Not System.Text.RegularExpressions.Regex.IsMatch(Except, "(?<!\w)" & System.Text.RegularExpressions.Regex.Escape(CType(newRow, DataRow).Table.Columns(i).ColumnName) & "(?!\w)") Then
                            If changedColumns.Count > 0 Then
                                setSQL.Append(", ")
                            End If
                            changedColumns.Add(CType(newRow, DataRow).Table.Columns(i).ColumnName)
                            changedValues.Add(CType(newRow, DataRow)(CType(newRow, DataRow).Table.Columns(i).ColumnName).ToString)
                            ' The same NULL and quoting rule as the INSERT values.
                            If Len(Trim(CType(newRow, DataRow)(CType(newRow, DataRow).Table.Columns(i).ColumnName).ToString.Replace("'", "''"))) > 0 Then
                                setSQL.Append("[" & CType(newRow, DataRow).Table.Columns(i).ColumnName & "]='" & CType(newRow, DataRow)(CType(newRow, DataRow).Table.Columns(i).ColumnName).ToString.Replace("'", "''") & "'")
                            Else
                                setSQL.Append("[" & CType(newRow, DataRow).Table.Columns(i).ColumnName & "]=NULL")
                            End If
                        End If
                    Next i

                    sql = sql & setSQL.ToString
                    ' The key value is taken from oldRow, so if the key column itself was edited,
                    ' the statement still targets the row by its original key.
                    sql = sql & " WHERE [" & keyColumn & "]='" & CType(oldRow, DataRow)(keyColumn).ToString.Replace("'", "''") & "'"
                    ' When no column changed, the whole statement is replaced by a SQL comment
                    ' line, so running it does nothing.
                    If changedColumns.Count = 0 Then
                        sql = "-- No changes in [" & CStr(tableName) & "]"
                    End If
                End If
            Catch ex As Exception
                ' Throw passes the original exception on unchanged. The Finally block closes the
                ' connection whether the statement was built or an error occurred.
                Throw
            Finally
                If cnUpdate IsNot Nothing Then
                    If cnUpdate.State = ConnectionState.Open Then cnUpdate.Close()
                End If
            End Try
            Return sql
        End Function

    End Module
End Namespace
