' ImportPhoneTemplate cleans an incoming value, registers it as a phone template under a database
' lock and returns the text it used. DeployTemplateSchema works on its own connection to the
' framework's SQL Server database. It picks the first free number from 1 to 999 for a
' context-specific name prefix and derives a category, type name and base name from it. It then
' runs a fixed series of numbered SQL stages. All stages share one generated system id, and the
' stage counter goes into the exception raised when any stage fails. Both methods reach shared
' state only through GetActFramework.
Imports System.Data.SqlClient
Imports Act.Framework
Imports Act.Framework.Database

Namespace Act.Framework.FieldUpdates
    Partial Friend Module ActivityFactory

        Public Function ImportPhoneTemplate(ByVal value As Object, ByVal context As RecordContext) As String
            Dim result As String
            ' The record type comes from the context alone, before the value is checked or
            ' trimmed.
            Dim templateType As RecordType = ToRecordType(context)
            Dim template As PhoneTemplate

            ' Any exception from this check is discarded, so the value goes on to the next check
            ' unchanged.
            Try
                ' For a 20-character value this compares positions 15 to 20 and keeps positions 1
                ' to 14 before trimming, taking positions as 1-based, as the start of 1 below
                ' implies.
                If CompareText(MidText(value, TextLength(value) - 5, 6), GetString(13734), False) = 0 Then
                    ' The trim happens before the next check, so that check sees the shortened
                    ' text rather than the original value.
                    value = TrimText(MidText(value, 1, TextLength(value) - 6))
                End If
            Catch ex As Exception
            End Try

            ' This check also discards its exceptions, and the method then goes on to create the
            ' template.
            Try
                ' For a 20-character value this compares positions 11 to 20. After a six-character
                ' trim, a 20-character value becomes 14 characters or fewer, and the window moves
                ' to match.
                If CompareText(MidText(value, TextLength(value) - 9, 10), GetString(13750), False) = 0 Then
                    ' Returning here skips template creation and the database lock, so the caller
                    ' gets an empty string instead of the value.
                    result = ""
                    Return result
                End If
            Catch ex As Exception
            End Try

            template = New PhoneTemplate(CStr(value), templateType)
            ' The lock is taken only around the add. Because the add's failures are swallowed,
            ' UnlockDatabase below still runs when AddPhoneTemplate throws.
            LockDatabase(GetDatabase(GetActFramework()), CType(6, DatabaseLockReason))
            Try
                AddPhoneTemplate(GetPhoneTemplates(GetActFramework()), template)
            Catch ex As Exception
            End Try
            UnlockDatabase(GetDatabase(GetActFramework()))

            ' The caller gets the possibly trimmed text whether or not the add succeeded.
            result = CStr(value)
            Return result
        End Function

        ''' <summary>
        ''' Builds objects for one phone context in stages over a single connection, and closes that
        ''' connection in Finally once the staged work begins.
        ''' </summary>
        Private Sub DeployTemplateSchema(ByVal context As RecordContext)
            Dim connection As SqlConnection = Nothing

            Try
                ' The primary connection string is used first. Any failure, or a connection that
                ' is not open, falls through to the fallback string.
                connection = Global.DatabaseConnections.ConnectionFactory.OpenConnection(GetConnectionString(GetActFramework()), 30)
                If GetConnectionState(connection) <> ConnectionState.Open Then
                    connection = New SqlConnection(CStr(GetFallbackConnectionString()))
                    OpenConnection(connection)
                End If
            Catch ex As Exception
                ' Fallback failures are discarded. The checks after this Try then end the method
                ' quietly, with nothing run.
                Try
                    connection = New SqlConnection(CStr(GetFallbackConnectionString()))
                    OpenConnection(connection)
                Catch retryEx As Exception
                End Try
            End Try

            If connection Is Nothing Then
                Exit Sub
            End If
            If GetConnectionState(connection) <> ConnectionState.Open Then
                Exit Sub
            End If

            ' All later commands rely on this switch to the framework's database rather than the
            ' connection's default database.
            ChangeDatabase(connection, GetDatabaseName(GetActFramework()))

            Dim command As SqlCommand = Nothing
            Dim category As String = ""
            Dim templateName As String = ""
            Dim sql As String = ""
            ' The existing names are read once. The number scans below compare against this
            ' snapshot only.
            Dim existingNames() As String = Global.DataAccess.ReportHelpers.QueryColumnValuesStrict(connection, False)
            Dim index As Integer = 0
            ' Starting at True is what lets the While loop run its first pass.
            Dim nameTaken As Boolean = True
            ' One id per call is shared by stages 3, 4 and 8 and by the lookup run during stage 9.
            Dim systemId As Guid = NewSystemId()
            Dim phoneType As String = ""
            Dim typeName As String = ""
            Dim baseName As String = ""
            ' Records the last stage started so the outer Catch can report where the failure
            ' happened.
            Dim stage As Integer = 0

            Try
                stage = 1
                Dim number As Integer
                Dim condition As String

                ' For a context other than these four, category, templateName, typeName, phoneType
                ' and baseName stay empty. The stages then run with those empty strings.
                Select Case context
                    Case RecordContext.Home
                        stage = 1
                        ' The For loop tries prefix plus number from 1 upward, and the first
                        ' candidate absent from existingNames wins. For example, if the names hold
                        ' prefix1 and prefix2, number becomes 3. Exit While then leaves both
                        ' loops.
                        While nameTaken
                            For number = 1 To 999
                                nameTaken = False
                                For index = 0 To existingNames.Length - 1
                                    If TextEquals(existingNames(index), Concat2(GetString(13774), ToText(number))) Then
                                        nameTaken = True
                                        Exit For
                                    End If
                                Next
                                If Not nameTaken Then
                                    ' The category joins a second prefix, the chosen number, a
                                    ' separator and the current time formatted by a resource
                                    ' format string.
                                    category = CStr(Concat4(GetString(13804), ToText(number), GetString(13844), GetCurrentTime().ToString(CStr(GetString(13850)))))
                                    templateName = CStr(GetString(11780))
                                    ' phoneType is the text of a fixed code per context: 0 here, 1
                                    ' for Mobile, 2 for Work and 4 for Fax.
                                    phoneType = CStr(ToText(0))
                                    typeName = CStr(Concat2(GetString(13866), ToText(number)))
                                    baseName = CStr(GetString(128))
                                    Exit While
                                End If
                            Next
                        End While

                    ' Same free-number scan as Home, with the Mobile prefixes and code 1.
                    Case RecordContext.Mobile
                        stage = 1
                        While nameTaken
                            For number = 1 To 999
                                nameTaken = False
                                For index = 0 To existingNames.Length - 1
                                    If TextEquals(existingNames(index), Concat2(GetString(13900), ToText(number))) Then
                                        nameTaken = True
                                        Exit For
                                    End If
                                Next
                                If Not nameTaken Then
                                    category = CStr(Concat4(GetString(13932), ToText(number), GetString(13844), GetCurrentTime().ToString(CStr(GetString(13850)))))
                                    templateName = CStr(GetString(13974))
                                    phoneType = CStr(ToText(1))
                                    typeName = CStr(Concat2(GetString(13996), ToText(number)))
                                    baseName = CStr(GetString(146))
                                    Exit While
                                End If
                            Next
                        End While

                    ' Same free-number scan, with the Work prefixes and code 2.
                    Case RecordContext.Work
                        stage = 1
                        While nameTaken
                            For number = 1 To 999
                                nameTaken = False
                                For index = 0 To existingNames.Length - 1
                                    If TextEquals(existingNames(index), Concat2(GetString(14032), ToText(number))) Then
                                        nameTaken = True
                                        Exit For
                                    End If
                                Next
                                If Not nameTaken Then
                                    category = CStr(Concat4(GetString(14058), ToText(number), GetString(13844), GetCurrentTime().ToString(CStr(GetString(13850)))))
                                    templateName = CStr(GetString(14094))
                                    phoneType = CStr(ToText(2))
                                    typeName = CStr(Concat2(GetString(14112), ToText(number)))
                                    baseName = CStr(GetString(164))
                                    Exit While
                                End If
                            Next
                        End While

                    ' Same free-number scan, with the Fax prefixes and code 4.
                    Case RecordContext.Fax
                        stage = 1
                        While nameTaken
                            For number = 1 To 999
                                nameTaken = False
                                For index = 0 To existingNames.Length - 1
                                    If TextEquals(existingNames(index), Concat2(GetString(14142), ToText(number))) Then
                                        nameTaken = True
                                        Exit For
                                    End If
                                Next
                                If Not nameTaken Then
                                    category = CStr(Concat4(GetString(14182), ToText(number), GetString(13844), GetCurrentTime().ToString(CStr(GetString(13850)))))
                                    templateName = CStr(GetString(14232))
                                    phoneType = CStr(ToText(4))
                                    typeName = CStr(Concat2(GetString(14262), ToText(number)))
                                    baseName = CStr(GetString(12644))
                                    Exit While
                                End If
                            Next
                        End While
                End Select

                stage = 2
                ' Stage 2 places category and templateName directly in the command text, so their
                ' content becomes part of the SQL.
                sql = CStr(ConcatAll(New String() {CStr(GetString(14306)), category, CStr(GetString(13204)), category, CStr(GetString(14336)), templateName, CStr(GetString(14432))}))
                command = New SqlCommand(sql, connection)
                ExecuteCommand(command)
                DisposeCommand(command)
                sql = "" ' Clear for error handling

                stage = 3
                ' Stage 3 passes its values as parameters. These are the system id, phone code,
                ' category, type name, current user's identifier, current time and a constant 1.
                sql = CStr(GetString(14490))
                command = New SqlCommand(sql, connection)
                AddParameter(GetParameters(command), New SqlParameter(CStr(GetString(15094)), CObj(systemId)))
                AddParameter(GetParameters(command), New SqlParameter(CStr(GetString(15114)), CObj(phoneType)))
                AddParameter(GetParameters(command), New SqlParameter(CStr(GetString(15146)), CObj(category)))
                AddParameter(GetParameters(command), New SqlParameter(CStr(GetString(15170)), CObj(typeName)))
                AddParameter(GetParameters(command), New SqlParameter(CStr(GetString(15198)), CObj(GetIdentifier(GetCurrentUser(GetActFramework())))))
                AddParameter(GetParameters(command), New SqlParameter(CStr(GetString(15228)), CObj(GetCurrentTime())))
                AddParameter(GetParameters(command), New SqlParameter(CStr(GetString(15254)), CObj(1)))
                ExecuteCommand(command)
                DisposeCommand(command)
                sql = "" ' Clear for error handling

                stage = 4
                ' Stage 4 reuses the system id parameter name from stage 3, so both rows refer to
                ' the same id.
                sql = CStr(GetString(15274))
                command = New SqlCommand(sql, connection)
                AddParameter(GetParameters(command), New SqlParameter(CStr(GetString(15094)), CObj(systemId)))
                AddParameter(GetParameters(command), New SqlParameter(CStr(GetString(15584)), CObj(baseName)))
                ExecuteCommand(command)
                DisposeCommand(command)
                sql = "" ' Clear for error handling

                stage = 5
                ' Stage 5 uses category twice and templateName twice in one statement, joined with
                ' the same separator used in the category.
                sql = CStr(ConcatAll(New String() {CStr(GetString(15610)), category, CStr(GetString(15652)), category, CStr(GetString(13844)), templateName, CStr(GetString(15692)), templateName, CStr(GetString(13216))}))
                command = New SqlCommand(sql, connection)
                ExecuteCommand(command)
                DisposeCommand(command)
                sql = "" ' Clear for error handling

                stage = 6
                ' Stage 6 wraps only the category between two fixed pieces.
                sql = CStr(Concat3(GetString(15754), category, GetString(15836)))
                command = New SqlCommand(sql, connection)
                ExecuteCommand(command)
                DisposeCommand(command)
                sql = "" ' Clear for error handling

                ' Stages 7 and 8 have their own Try. A failure there is discarded and work resumes
                ' at stage 9, and the stage value left behind is not reported.
                Try
                    stage = 7
                    sql = CStr(GetString(15848))
                    command = New SqlCommand(sql, connection)
                    ' The scalar result decides whether stage 8 runs; stage 8 runs only when the
                    ' count is above zero.
                    Dim count As Integer = ToInteger(ExecuteScalar(command))
                    DisposeCommand(command)
                    sql = "" ' Clear for error handling
                    stage = 8
                    If count > 0 Then
                        stage = 8
                        sql = CStr(GetString(15934))
                        command = New SqlCommand(sql, connection)
                        ' Stage 8 again binds the shared system id.
                        AddParameter(GetParameters(command), New SqlParameter(CStr(GetString(15094)), CObj(systemId)))
                        ExecuteCommand(command)
                        DisposeCommand(command)
                        sql = "" ' Clear for error handling
                    End If
                Catch ex As Exception
                End Try

                stage = 9
                ' Stage 9 starts with a plain command, then builds one large statement in sql,
                ' which is empty at this point.
                sql = CStr(GetString(16042))
                command = New SqlCommand(sql, connection)
                ExecuteCommand(command)
                DisposeCommand(command)
                sql = "" ' Clear for error handling

                ' This command combines templateName and the system id. It runs only inside the
                ' concatenation a few lines down, and its result's text is spliced into the
                ' statement there. A Nothing result would raise an exception reported with stage
                ' 9.
                command = New SqlCommand(CStr(ConcatAll(New String() {CStr(GetString(16092)), templateName, CStr(GetString(16206)), systemId.ToString(), CStr(GetString(5520))})), connection)

                ' The category goes in twice in different forms: once with one substring replaced,
                ' once with that substring removed.
                sql = CStr(Concat4(sql, GetString(16244), ReplaceText(category, GetString(16294), GetString(16308)), GetString(16320)))
                sql = CStr(Concat4(sql, GetString(16334), ReplaceText(category, GetString(16294), ""), GetString(16356)))
                sql = CStr(Concat2(sql, GetString(16376)))
                ' typeName and templateName are joined by the same resource piece that stage 10
                ' later replaces in typeName to build its condition.
                sql = CStr(ConcatAll(New String() {sql, CStr(GetString(16386)), typeName, CStr(GetString(3878)), templateName, CStr(GetString(16394))}))
                sql = CStr(Concat2(sql, GetString(16440)))
                sql = CStr(Concat2(sql, GetString(16478)))
                sql = CStr(Concat2(sql, GetString(16490)))
                sql = CStr(Concat2(sql, GetString(16508)))
                sql = CStr(ConcatAll(New String() {sql, CStr(GetString(16576)), ExecuteScalar(command).ToString(), CStr(GetString(16698)), CStr(ReplaceText(category, GetString(16294), "")), CStr(GetString(16734))}))
                sql = CStr(Concat2(sql, GetString(16744)))
                ' This segment uses category and templateName as a pair, and typeName and
                ' templateName as another pair, then closes with the category again.
                sql = CStr(ConcatAll(New String() {sql, CStr(GetString(16766)), category, CStr(GetString(122)), templateName, CStr(GetString(16838)), typeName, CStr(GetString(3878)), templateName, CStr(GetString(16880)), category, CStr(GetString(16734))}))

                ' baseName was set from one of four resources in the Select, so for the four
                ' handled contexts exactly one branch adds its segment. Other contexts add none.
                If CompareText(baseName, GetString(128), False) = 0 Then
                    sql = CStr(ConcatAll(New String() {sql, CStr(GetString(16900)), category, CStr(GetString(122)), templateName, CStr(GetString(17112))}))
                ElseIf CompareText(baseName, GetString(164), False) = 0 Then
                    sql = CStr(ConcatAll(New String() {sql, CStr(GetString(17154)), category, CStr(GetString(122)), templateName, CStr(GetString(17298))}))
                ElseIf CompareText(baseName, GetString(146), False) = 0 Then
                    sql = CStr(ConcatAll(New String() {sql, CStr(GetString(17468)), category, CStr(GetString(122)), templateName, CStr(GetString(5762))}))
                ElseIf CompareText(baseName, GetString(12644), False) = 0 Then
                    sql = CStr(ConcatAll(New String() {sql, CStr(GetString(17624)), category, CStr(GetString(122)), templateName, CStr(GetString(17804))}))
                End If

                ' The statement is finished with two fixed closing pieces before it runs as one
                ' command.
                sql = CStr(Concat2(sql, GetString(17974)))
                sql = CStr(Concat2(sql, GetString(17996)))

                Try
                    command = New SqlCommand(sql, connection)
                    ExecuteCommand(command)
                    DisposeCommand(command)
                Catch ex As Exception
                    ' The rethrown message carries the full generated SQL. The outer Catch then
                    ' wraps it again with stage 9.
                    Throw New Exception(CStr(Concat3(GetMessage(ex), GetString(4910), sql)), ex)
                End Try
                sql = "" ' Clear for error handling

                stage = 10
                ' condition is typeName with one substring swapped for the separator. The six
                ' commands that follow all reuse it.
                condition = CStr(Concat2(GetString(18014), ReplaceText(typeName, GetString(3878), GetString(13844))))
                ' sql was just cleared, so each Concat4 in stage 10 starts a fresh statement
                ' rather than appending to the last one.
                sql = CStr(Concat4(sql, GetString(18026), condition, GetString(18068)))
                sql = CStr(Concat2(sql, GetString(16478)))
                ' This piece removes the same substring from the category as the stage 9 statement
                ' did.
                sql = CStr(Concat4(sql, GetString(18078), ReplaceText(category, GetString(16294), ""), GetString(18126)))
                command = New SqlCommand(sql, connection)
                ExecuteCommand(command)
                DisposeCommand(command)
                sql = "" ' Clear for error handling

                ' Each following command puts condition between its own leading piece and a
                ' trailing piece. The last four share the same trailing piece.
                sql = CStr(Concat4(sql, GetString(18138), condition, GetString(18204)))
                command = New SqlCommand(sql, connection)
                ExecuteCommand(command)
                DisposeCommand(command)
                sql = "" ' Clear for error handling

                sql = CStr(Concat4(sql, GetString(18250), condition, GetString(18314)))
                command = New SqlCommand(sql, connection)
                ExecuteCommand(command)
                DisposeCommand(command)
                sql = "" ' Clear for error handling

                sql = CStr(Concat4(sql, GetString(18354), condition, GetString(18314)))
                command = New SqlCommand(sql, connection)
                ExecuteCommand(command)
                DisposeCommand(command)
                sql = "" ' Clear for error handling

                sql = CStr(Concat4(sql, GetString(18418), condition, GetString(18314)))
                command = New SqlCommand(sql, connection)
                ExecuteCommand(command)
                DisposeCommand(command)
                sql = "" ' Clear for error handling

                sql = CStr(Concat4(sql, GetString(18482), condition, GetString(18314)))
                command = New SqlCommand(sql, connection)
                ExecuteCommand(command)
                DisposeCommand(command)
                sql = "" ' Clear for error handling
            Catch ex As Exception
                ' The stage number and the inner message are combined, and the original exception
                ' is kept as the inner exception.
                Throw New Exception(CStr(Concat4(GetString(18546), ToText(stage), GetString(18578), GetMessage(ex))), ex)
            Finally
                ' Runs on success and on failure of any stage, so the connection opened above is
                ' closed in every case that reaches the Try.
                CloseConnection(connection)
            End Try
        End Sub

    End Module
End Namespace
