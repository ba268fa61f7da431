' Runs SQL text against SQL Server in retry loops that pause for a random 0 to 500 milliseconds
' between attempts, and returns a row count, a copied DataTable or the first column as strings.
' ExecuteNonQueryWithRetry retries on any error. The two reconnect routines and
' FillDataTableWithRetry sort failures by matching exception message text: network-name and
' transport errors wait and retry on the same connection, forcibly-closed and severe errors
' rebuild the connection, the timeout message retries at once, and other errors end the call. The
' reconnect routines build and own their connection through CreateConnection. The others use the
' caller's connection, and FillDataTableWithRetry can replace it through its ByRef parameter.
Imports System.Data.SqlClient

Namespace DataAccess
    Partial Module ReportHelpers

        ''' <summary>
        ''' Returns a value from minValue through maxValue. It sums one cryptographic random byte
        ''' per possible value and takes that sum modulo the byte count. For RandomBetween(0, 500)
        ''' there are 501 bytes, the sum is at most 501 * 255 = 127755, and total Mod 501 falls in
        ''' 0..500. If minValue exceeds maxValue, the result still starts at minValue and counts
        ''' upward.
        ''' </summary>
        Private Function RandomBetween(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
            Dim randomBytes As Byte()
            Dim total As Integer
            ' ReDim takes an upper bound, so the array has |max - min| + 1 elements, and that
            ' makes maxValue itself reachable.
            ReDim randomBytes(Math.Abs(maxValue - minValue))
            System.Security.Cryptography.RandomNumberGenerator.Create().GetBytes(randomBytes)
            total = 0

            For i As Integer = 0 To randomBytes.Length - 1
                total += randomBytes(i)
            Next
            ' Taking the sum Mod the element count keeps the offset within 0 to count - 1.
            total = total Mod randomBytes.Length
            Return minValue + total
        End Function

        ' Returns the number of rows affected
        Friend Function ExecuteNonQueryWithRetry( _
            ByVal sqlText As Object, _
            ByRef adoConn As SqlConnection) As Integer

            ' Each attempt builds a new SqlCommand on the caller's connection, and adoConn is
            ' never reassigned, so the caller keeps ownership and must open it first. A closed
            ' connection makes every attempt fail, and the call then ends with the wrapped
            ' exception after ten tries.
            Dim success As Boolean
            Dim retVal As Integer
            Dim loopCount As Integer
            Dim wox As System.Exception

            success = False
            retVal = 0
            loopCount = 0
            wox = Nothing
            Do Until success
                ' After the tenth failure the event-log entry is written and the last error is
                ' thrown, wrapped in one that names the command. wox is always set by then,
                ' because loopCount only grows inside the Catch.
                If loopCount = 10 Then
                    ' Logs the command text and the last error's message and stack trace,
                    ' separated by tabs, under the assembly name as the event source, before
                    ' throwing.
                    EventLog.WriteEntry(My.Application.Info.AssemblyName, _
                        "Timeout. Command never executed: " & CStr(sqlText) & vbTab & wox.Message & vbTab & wox.StackTrace, _
                        System.Diagnostics.EventLogEntryType.Error)
                    Throw New System.Exception("Timeout. Command never executed: " & CStr(sqlText), wox)
                End If
                Try
                    ' ExecuteNonQuery returns the rows affected; SQL Server reports -1 for
                    ' statements that change no rows.
                    retVal = (New SqlCommand(CStr(sqlText), adoConn)).ExecuteNonQuery()
                    success = True
                Catch ex As System.Exception
                    wox = ex
                    loopCount += 1
                    ' The random pause spreads retries out so that callers failing together do not
                    ' hit the server in step.
                    System.Threading.Thread.Sleep(RandomBetween(0, 500))
                End Try
            Loop

            Return retVal
        End Function

        ' Returns the number of rows affected
        Friend Function ExecuteNonQueryWithReconnect( _
            ByVal sqlText As Object, _
            ByVal hostName As Object, _
            ByVal databaseName As Object, _
            ByVal userName As Object, _
            ByVal password As Object) As Integer

            ' Opens its own connection from the host, database and credentials and runs the
            ' command until it succeeds. Unlike ExecuteNonQueryWithRetry, it has no attempt limit:
            ' only an error message it does not recognise ends the loop without a result.
            Dim adoConn As SqlConnection
            Dim success As Boolean
            Dim retVal As Integer

            ' This method owns the connection and closes and disposes it after the command
            ' succeeds or fails.
            adoConn = CreateConnection(hostName, "RoleIdentifier", CStr(databaseName), CStr(userName), CStr(password), 90, 500, "")
            ' The state check accepts a connection from CreateConnection whether it comes back
            ' open or closed.
            If adoConn.State <> ConnectionState.Open Then
                adoConn.Open()
            End If
            success = False
            retVal = 0

            While Not success
                Try
                    retVal = (New SqlCommand(CStr(sqlText), adoConn)).ExecuteNonQuery()
                    success = True
                Catch wox As System.Exception
                    ' Transient network errors keep the same connection and retry after a random
                    ' pause.
                    If wox.Message.Contains("The specified network name is no longer available.") Or _
                        wox.Message.Contains("A transport-level error has occurred") Then
                        System.Threading.Thread.Sleep(RandomBetween(0, 500))
                    ElseIf wox.Message.Contains("An existing connection was forcibly closed by the remote host.") Or _
                        wox.Message.Contains("A severe error occurred on the current command.") Then
                        ' A broken connection is replaced with one built from the same arguments.
                        ' A failing Close is ignored because the link may already be gone.
                        Try
                            adoConn.Close()
                        Catch ex As System.Exception
                        End Try
                        adoConn.Dispose()
                        adoConn = Nothing
                        adoConn = CreateConnection(hostName, "RoleIdentifier", CStr(databaseName), CStr(userName), CStr(password), 90, 500, "")
                        If adoConn.State <> ConnectionState.Open Then
                            adoConn.Open()
                        End If
                    ElseIf Not wox.Message.Contains("Timeout expired.  The timeout period elapsed prior to completion of the operation or the server is not responding.") Then
                        adoConn.Dispose()
                        Throw wox
                    End If
                End Try
            End While

            ' Close and Dispose sit in separate Try blocks so that a failure in one still lets the
            ' other run and the row count be returned.
            Try
                adoConn.Close()
            Catch wox As System.Exception
            End Try
            Try
                adoConn.Dispose()
                adoConn = Nothing
            Catch wox As System.Exception
            End Try

            Return retVal
        End Function

        ' Returns a DataTable
        Friend Function FillDataTableWithRetry( _
            ByRef adoConn As SqlConnection, _
            ByVal sqlText As Object) As DataTable

            ' Returns Nothing when adoConn is Nothing. Otherwise it reopens a closed connection,
            ' fills a DataSet and returns a copy of its first table with the name kept. Because
            ' adoConn is ByRef, every reconnect here replaces the caller's variable, and the
            ' caller owns that new connection; this method never closes it.
            Dim retVal As DataTable
            Dim myDataTable As DataTable
            Dim resultTable As DataTable
            Dim connStr As String
            Dim connData As String

            If adoConn Is Nothing Then
                retVal = Nothing
            Else
                If adoConn.State <> ConnectionState.Open Then
                    ' The connection string and current database are read before disposal, and
                    ' ChangeDatabase restores the database the old connection had switched to.
                    ' Reopen errors are swallowed, so a failed reopen shows up later as command
                    ' failures in the loop.
                    connStr = adoConn.ConnectionString
                    connData = adoConn.Database
                    Try
                        adoConn.Dispose()
                        adoConn = Nothing
                    Catch wox As System.Exception
                    End Try
                    Try
                        adoConn = New SqlConnection(connStr)
                        adoConn.Open()
                        adoConn.ChangeDatabase(connData)
                    Catch wox As System.Exception
                    End Try
                End If

                myDataTable = Nothing

                Try
                    Dim success As Boolean = False
                    Dim attempts As Integer = 0

                    While Not success
                        Try
                            Dim command As New SqlCommand(CStr(sqlText), adoConn)
                            ' A CommandTimeout of 0 lets the client wait without limit, so long
                            ' report queries are not cut off on that side.
                            command.CommandTimeout = 0
                            Dim adapter As New SqlDataAdapter(command)
                            Dim resultSet As New DataSet("DS")
                            adapter.Fill(resultSet)
                            ' Only the first result set is kept. A batch that returns no result
                            ' set makes Tables(0) throw, and that error is caught below and
                            ' handled in the last branch.
                            myDataTable = resultSet.Tables(0)
                            myDataTable.TableName = resultSet.Tables(0).TableName

                            Try
                                ' Dispose of command object
                                command.Dispose()
                                command = Nothing
                                ' Dispose of data adapter
                                adapter.Dispose()
                                adapter = Nothing
                            Catch wox As System.Exception
                            End Try

                            success = True
                        Catch wox As System.Exception
                            ' attempts counts every failure, including network and timeout
                            ' retries, but only the last branch checks it. After 29 earlier
                            ' retries, a 30th failure of another kind throws before the
                            ' inner-exception check.
                            attempts += 1

                            If wox.Message.Contains("The specified network name is no longer available.") Or _
                                wox.Message.Contains("A transport-level error has occurred") Then
                                System.Threading.Thread.Sleep(RandomBetween(0, 500))
                            ElseIf wox.Message.Contains("An existing connection was forcibly closed by the remote host.") Or _
                                wox.Message.Contains("A severe error occurred on the current command.") Then
                                ' Reconnect with the same connection string and database
                                Dim newConnStr As String = adoConn.ConnectionString
                                Dim newConnData As String = adoConn.Database
                                Try
                                    adoConn.Dispose()
                                    adoConn = Nothing
                                Catch ex As System.Exception
                                End Try
                                Try
                                    adoConn = New SqlConnection(newConnStr)
                                    adoConn.Open()
                                    adoConn.ChangeDatabase(newConnData)
                                Catch ex As System.Exception
                                End Try
                            ElseIf Not wox.Message.Contains("Timeout expired.  The timeout period elapsed prior to completion of the operation or the server is not responding.") Then
                                If attempts >= 30 Then
                                    Throw New System.Exception("Timeout. Command never executed: " & sqlText, wox)
                                End If

                                Dim handled As Boolean = False
                                ' If the inner exception's message contains the text returned by
                                ' GetString(427730), the failure counts as success. The result is
                                ' then an empty table named by GetString(427772) instead of an
                                ' exception.
                                If wox.InnerException IsNot Nothing AndAlso wox.InnerException.Message.Contains(GetString(427730)) Then
                                    handled = True
                                    success = True
                                    myDataTable = New DataTable
                                    myDataTable.TableName = GetString(427772)
                                End If

                                If Not handled Then
                                    Throw New System.Exception("Timeout. Command never executed: " & sqlText, wox)
                                End If
                            End If
                        End Try
                    End While
                Catch wox As SqlException
                    Throw wox
                End Try

                ' The returned table is a copy of the filled one with its name set again, so
                ' disposing the original does not affect the caller.
                resultTable = myDataTable.Copy()
                resultTable.TableName = myDataTable.TableName

                Try
                    myDataTable.Dispose()
                    myDataTable = Nothing
                Catch wox As System.Exception
                End Try

                retVal = resultTable
            End If

            Return retVal
        End Function

        ' Returns a DataTable
        Friend Function FillDataTableWithReconnect( _
            ByVal sqlText As Object, _
            ByVal hostName As Object, _
            ByVal databaseName As Object, _
            ByVal userName As Object, _
            ByVal password As Object) As DataTable

            ' Uses the same error sorting and reconnect steps as ExecuteNonQueryWithReconnect, but
            ' fills a DataTable straight from the adapter instead of through a DataSet. There is
            ' no attempt limit, and the returned table is a copy.
            Dim adoConn As SqlConnection
            Dim myDataTable As DataTable
            Dim retVal As DataTable

            ' This method owns the connection and closes it once the table is filled or the query fails.
            adoConn = CreateConnection(hostName, "RoleIdentifier", CStr(databaseName), CStr(userName), CStr(password), 90, 500, "")
            If adoConn.State <> ConnectionState.Open Then
                adoConn.Open()
            End If

            myDataTable = Nothing

            Try
                Dim success As Boolean = False

                While Not success
                    Try
                        Dim command As New SqlCommand(CStr(sqlText), adoConn)
                        command.CommandTimeout = 0
                        Dim adapter As New SqlDataAdapter(command)
                        ' Each attempt gets a new DataTable, so rows loaded by a failed attempt do
                        ' not carry over into the retry.
                        myDataTable = New DataTable
                        adapter.Fill(myDataTable)

                        Try
                            ' Dispose of command object
                            command.Dispose()
                            command = Nothing
                            ' Dispose of data adapter
                            adapter.Dispose()
                            adapter = Nothing
                        Catch wox As System.Exception
                        End Try

                        success = True
                    Catch wox As System.Exception
                        If wox.Message.Contains("The specified network name is no longer available.") Or _
                            wox.Message.Contains("A transport-level error has occurred") Then
                            System.Threading.Thread.Sleep(RandomBetween(0, 500))
                        ElseIf wox.Message.Contains("An existing connection was forcibly closed by the remote host.") Or _
                            wox.Message.Contains("A severe error occurred on the current command.") Then
                            Try
                                adoConn.Close()
                            Catch ex As System.Exception
                            End Try
                            adoConn.Dispose()
                            adoConn = Nothing
                            adoConn = CreateConnection(hostName, "RoleIdentifier", CStr(databaseName), CStr(userName), CStr(password), 90, 500, "")
                            If adoConn.State <> ConnectionState.Open Then
                                adoConn.Open()
                            End If
                        ElseIf Not wox.Message.Contains("Timeout expired.  The timeout period elapsed prior to completion of the operation or the server is not responding.") Then
                            ' On an unrecognised error the connection is disposed here, because
                            ' the Close at the end is never reached on this path.
                            adoConn.Dispose()
                            Throw wox
                        End If
                    End Try
                End While
            Catch wox As SqlException
                Throw wox
            End Try

            retVal = myDataTable.Copy()

            Try
                myDataTable.Dispose()
                myDataTable = Nothing
            Catch wox As System.Exception
            End Try
            Try
                adoConn.Close()
            Catch wox As System.Exception
            End Try

            Return retVal
        End Function

        ' Returns the values of the first column of every row
        Friend Function GetFirstColumnValues( _
            ByRef adoConn As SqlConnection, _
            ByVal sqlText As Object) As String()

            ' Works on the caller's connection. SqlDataAdapter.Fill opens a closed connection and
            ' closes it again afterwards, but leaves an already open connection open. SQL errors
            ' are shown in a message box instead of being thrown, and the method then returns
            ' whatever rows were loaded.
            Dim adapter As SqlDataAdapter
            Dim myDataTable As DataTable
            Dim values As List(Of String)
            Dim lastRow As Integer

            adapter = New SqlDataAdapter(CStr(sqlText), adoConn)
            myDataTable = New DataTable
            values = New List(Of String)

            Try
                adapter.Fill(myDataTable)
            Catch wox As SqlException
                MsgBox(wox.Message)
            End Try

            ' Rows.Count - 1 is -1 for an empty table, so the loop does not run and an empty array
            ' is returned.
            lastRow = myDataTable.Rows.Count - 1
            For i As Integer = 0 To lastRow
                ' ToString turns each first-column value into text, and a database NULL becomes an
                ' empty string, so rows 7, NULL, 9 give {"7", "", "9"}.
                values.Add(myDataTable.Rows(i)(0).ToString())
            Next

            Return values.ToArray()
        End Function

    End Module
End Namespace
