' Builds an activity from loosely typed inputs and passes it to ActivityX.UtilizeWorkflow.
' CreateActivity fills an activity template in stages: an optional attachment (a local file, or
' one fetched through the late-bound _scriptHelper), dates and type, an assigned user resolved
' from a free-text name list, extra regarding contacts parsed from that same list, and grantor and
' entered-by users matched against a user list cached in _cachedGrantors. It then sets priority,
' privacy, companies, groups and opportunities. BuildActivity forwards every argument to
' CreateActivity when updateHistory is False; when it is True, it instead assembles a
' comma-separated list of quoted IDs from the contacts, companies, groups and opportunities.
Imports System.IO
Imports System.Text
Imports Act.Framework
Imports Act.Framework.Activities
Imports Act.Framework.CalendarDelegates
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Lookups
Imports Act.Framework.Opportunities
Imports Act.Framework.SupplementalFiles
Imports Act.Framework.Users

Namespace Act.Framework.FieldUpdates
Partial Module ActivityFactory

    ''' <summary>
    ''' Typed as Object, so Download and ResolvePath, and the Source, Target, Mode and Close members
    ''' of the object Download returns, are all bound at run time.
    ''' </summary>
    Private _scriptHelper As Object

    ''' <summary>
    ''' Returns the activity produced by the workflow call. Any exception on the way is caught at
    ''' the end and turns into Nothing after a message box.
    ''' </summary>
    Public Function CreateActivity(ByVal reg_contacts As Object, ByVal reg_accts As Object, ByVal reg_grps As Object, ByVal act_sd As Date, ByVal act_ed As Date, _
                                ByVal act_type As Object, ByVal act_subtype As Object, Optional ByVal show_calendar As Boolean = False, Optional ByVal isScheduled As Boolean = False, _
                                Optional ByVal scheduleID As Integer = 0, Optional ByVal actText As String = "", Optional ByVal assignedSessionUser As String = "", _
                                Optional ByVal assignedUser As String = "", Optional ByVal isPublic As Boolean = False, Optional ByVal actDetails As String = "", _
                                Optional ByVal actPriority As String = "Low", Optional ByVal usr As User = Nothing, Optional ByVal newUser As User = Nothing, _
                                Optional ByVal ol As OpportunityList = Nothing, Optional ByVal attachmentFile As String = "") As Activity

        Dim tempAct As ActivityTemplate = App.Activities.CreateActivityTemplate()
        Try
            Dim fileAttachment As Attachment = Nothing
            Dim attachmentKey As String = ""
            ' An attachment is made only for a non-empty path; the remote branch is taken whenever
            ' the path does not exist locally.
            If attachmentFile.Length > 0 Then
                If File.Exists(attachmentFile) Then
                    fileAttachment = App.SupplementalFileManager.CreateAttachment(CType(2, AttachmentMate), attachmentFile, Path.GetFileName(attachmentFile), False)
                Else
                    Dim transfer As Object = Nothing
                    ' The key is the temp path, a dash, and the file name with its extension text
                    ' removed. For example, with a temp path of C:\Temp\ and a file named
                    ' report.pdf, this gives C:\Temp\-report, which the next line turns into
                    ' C:-Temp--report.
                    attachmentKey = Path.GetTempPath() & "-" & Path.GetFileName(attachmentFile).Replace(Path.GetExtension(attachmentFile), "")
                    attachmentKey = attachmentKey.Replace("\", "-")
                    ' A key that starts with a dash (a temp path beginning with a backslash) gets
                    ' a second dash in front.
                    If Mid(attachmentKey, 1, 1) = "-" Then
                        attachmentKey = "-" & attachmentKey
                    End If
                    ' The download object is configured and closed before the attachment is
                    ' created from the key, so the fetched file must exist under that key by then.
                    transfer = _scriptHelper.Download(attachmentKey)
                    transfer.Source = _scriptHelper.ResolvePath(attachmentFile)
                    transfer.Target = _scriptHelper.ResolvePath(Path.GetDirectoryName(attachmentFile))
                    transfer.Mode = 4
                    transfer.Close()

                    fileAttachment = App.SupplementalFileManager.CreateAttachment(CType(2, AttachmentMate), attachmentKey, Path.GetFileName(attachmentKey), False)
                End If

                If Not fileAttachment Is Nothing Then tempAct.Attachment = fileAttachment
            End If

            ' The conversion is late-bound: non-zero numbers and the string True give True.
            tempAct.IsTimeLess = CBool(act_subtype)
            tempAct.StartDate = act_sd
            tempAct.EndDate = act_ed
            tempAct.StandardActivityType = act_type
            ' When act_type is Nothing, the template falls back to a standard type fetched by the
            ' numeric value in the CType below.
            If tempAct.StandardActivityType Is Nothing Then
                tempAct.StandardActivityType = App.Activities.GetActivityType(CType(2, StandardActivityType))
            End If
            tempAct.IsAllDayEvent = show_calendar


            ' When isScheduled is False, scheduleID is ignored and the template keeps its own
            ' schedule defaults.
            If isScheduled = True Then
                tempAct.IsScheduled = True
                tempAct.ScheduleID = scheduleID
            End If
            Dim cdg As CalendarDelegateGrantor = Nothing
            Dim ecd As CalendarDelegateGrantor = Nothing
            Dim tempUser As String = ""
            ' The name lookup runs only when no User object is given; a given usr simply supplies
            ' tempUser, and assignedUser is left unchanged.
            If (usr Is Nothing) Then
                Dim tmpSplit As String()

                Try
                    ' assume that assigneduser is a full name. done for service and import features.
                    tempUser = App.Users.GetUserByFullName(assignedUser).Name
                Catch ex As Exception
                End Try
                tmpSplit = Nothing
                ' The split happens only when the whole string is not a full name, so tmpSplit
                ' stays Nothing after a direct match and no extra contacts are added below. A
                ' semicolon takes priority over a comma as the separator.
                If tempUser.Length < 1 Then
                    ' if the full name is not found try again with other names.
                    If assignedUser.Contains(";") Then
                        tmpSplit = assignedUser.Split(";"c)
                        tempUser = tmpSplit(0)
                    ElseIf assignedUser.Contains(",") Then
                        tmpSplit = assignedUser.Split(","c)
                        tempUser = tmpSplit(0)
                    Else
                        tempUser = assignedUser
                    End If

                    ' The fallbacks run in order: full name of the first entry, then GetUserByName
                    ' on it, then the full name of the whole original string, and finally the
                    ' current user. As a result, tempUser always ends up with some user name.
                    Try
                        tempUser = App.Users.GetUserByFullName(tempUser).Name
                    Catch ex As Exception
                        Try
                            tempUser = GetUserByName(tempUser).Name
                        Catch ex2 As Exception
                            Try
                                tempUser = App.Users.GetUserByFullName(assignedUser).Name
                            Catch ex3 As Exception
                                tempUser = App.GetCurrentUser().Name
                            End Try
                        End Try
                    End Try
                End If
                assignedUser = tempUser

                ' Entries after the first are extra regarding contacts. For example, "UserA;UserB"
                ' assigns UserA and then looks up UserB.
                If (Not tmpSplit Is Nothing) AndAlso tmpSplit.Length > 1 Then
                    Dim dic As New List(Of Contact)
                    Dim guids As List(Of Guid)

                    For ix As Integer = 1 To tmpSplit.Length - 1
                        Dim contactFound As Boolean = False
                        ' An entry matches a user when, after case-insensitive trimmed comparison,
                        ' it equals the user's full name, the user's ID string, or the full name
                        ' of the user's contact. The first match wins.
                        For y As Integer = 0 To App.Users.GetUsers().Length - 1
                            Dim userContact As Contact = App.Contacts.GetContactsByID(Nothing, New Guid() {App.Users.GetUsers()(y).ContactID})(0)
                            If LCase(Trim(App.Users.GetUsers()(y).FullName)) = LCase(Trim(tmpSplit(ix))) Or LCase(App.Users.GetUsers()(y).ID.ToString()) = LCase(Trim(tmpSplit(ix))) Or LCase(Trim(userContact.FullName)) = LCase(Trim(tmpSplit(ix))) Then
                                dic.Add(userContact)
                                contactFound = True
                                Exit For
                            End If
                        Next
                        If Not contactFound Then
                            'try to find contact by lookup
                            Dim c As Contact = FirstContact(FindContact("FullName", Trim(tmpSplit(ix)), CType(3, OperatorEnum)))
                            If c Is Nothing Then
                                'try to find contact by id
                                Try
                                    c = App.Contacts.GetContactsByID(Nothing, New Guid() {New Guid(tmpSplit(ix))})(0)
                                Catch ex As Exception
                                    c = Nothing
                                End Try
                            End If
                            If Not c Is Nothing Then
                                dic.Add(c)
                            End If
                        End If
                    Next
                    'add the keys of the found contacts to the reg_contacts variable
                    guids = New List(Of Guid)
                    ' The existing regarding contacts come first in the ID list, and the combined
                    ' list is reloaded as one contact collection.
                    For ix As Integer = 0 To reg_contacts.Count - 1
                        guids.Add(CType(reg_contacts(ix), Contact).ID)
                    Next
                    For ix As Integer = 0 To dic.Count - 1
                        guids.Add(dic(ix).ID)
                    Next
                    reg_contacts = App.Contacts.GetContactsByID(Nothing, guids.ToArray())
                End If
            Else
                tempUser = usr.Name
            End If

            If (Not reg_contacts Is Nothing) Then
                Dim x As Integer = 0
                Do While (x <= reg_contacts.Count - 1)
                    tempAct.Regarding.Add(reg_contacts(x))
                    x += 1
                Loop
            End If

            ' The priority is looked up by name (default Low); if the lookup yields Nothing, the
            ' template keeps its own priority.
            Dim priority As ActivityPriority = App.Activities.GetActivityPriority(actPriority)
            Dim defaultUser As Guid = New Guid

            ' get the delegate data
            If _cachedGrantors Is Nothing Then
                ' The user list is filled once and reused by later calls, so it reflects the users
                ' present at the first fill.
                _cachedGrantors = App.Users.GetUsers()
            End If
            If newUser Is Nothing Then
                Dim i As Integer = 0
                ' The session user's match supplies both the entered-by grantor check (ecd) and
                ' defaultUser; if nothing matches, defaultUser stays an empty Guid.
                Do While (i <= DirectCast(_cachedGrantors, Array).Length - 1)
                    ' first check the session user name, in case a delegate (other than the session user) has a delegator on the session user's behalf
                    If LCase(Trim(DirectCast(_cachedGrantors, User())(i).Name)) = LCase(Trim(assignedSessionUser)) Or LCase(Trim(DirectCast(_cachedGrantors, User())(i).FullName)) = LCase(Trim(assignedSessionUser)) Then
                        ecd = DirectCast(App.CalendarDelegateGrantors.GetValue(DirectCast(_cachedGrantors, User())(i).ID), CalendarDelegateGrantor)
                        defaultUser = DirectCast(_cachedGrantors, User())(i).ID
                        Exit Do
                    End If
                    i += 1
                Loop
                Dim i2 As Integer = 0
                ' The assigned user's match supplies the grantor placed on the activity; the
                ' comparison uses the same trimmed, case-insensitive name or full-name rules.
                Do While (i2 <= DirectCast(_cachedGrantors, Array).Length - 1)
                    ' now, check the assigned user
                    If LCase(Trim(DirectCast(_cachedGrantors, User())(i2).Name)) = LCase(Trim(tempUser)) Or LCase(Trim(DirectCast(_cachedGrantors, User())(i2).FullName)) = LCase(Trim(tempUser)) Then
                        cdg = DirectCast(App.CalendarDelegateGrantors.GetValue(DirectCast(_cachedGrantors, User())(i2).ID), CalendarDelegateGrantor)
                        Exit Do
                    End If
                    i2 += 1
                Loop
            Else
                ' With an explicit newUser, no session-user match happens, so ecd stays Nothing
                ' and EnteredBy is not set below.
                defaultUser = newUser.ID
                cdg = DirectCast(App.CalendarDelegateGrantors.GetValue(newUser.ID), CalendarDelegateGrantor)
            End If

            If Not cdg Is Nothing Then
                tempAct.Grantor = cdg
            End If

            ' EnteredBy is set only when the session user was found among the cached users; a
            ' failure to set it is ignored.
            If Not ecd Is Nothing Then
                Try
                    ' only use the calendar delegate, if the current user has permision to create an activity on behalf of someone else.
                    tempAct.EnteredBy = defaultUser
                Catch ex As Exception
                    ' let go
                End Try
            End If
            If Not priority Is Nothing Then
                tempAct.Priority = priority
            End If

            tempAct.ActivityText = actDetails
            ' isPublic defaults to False, so activities are private unless asked otherwise.
            tempAct.IsPrivate = Not isPublic

            If Not reg_grps Is Nothing Then
                tempAct.Groups = reg_grps
            End If
            If Not reg_accts Is Nothing Then
                tempAct.Companies = reg_accts
            End If

            Try
                If Not ol Is Nothing Then
                    ' The opportunities are applied through a late-bound call; any failure is
                    ' swallowed, and the activity is still created without them.
                    CObj(tempAct).Opportunities(ol)
                End If
            Catch ex As Exception
            End Try

            tempAct.LookupResultValue = actText

            ' An activity with no regarding contacts gets one: the grantor's contact when a
            ' grantor was found, otherwise the current user's contact.
            If tempAct.Regarding.Count = 0 Then
                If Not cdg Is Nothing Then
                    tempAct.Regarding.Add(App.Contacts.GetContactsByID(Nothing, New Guid() {cdg.ContactID})(0))
                Else
                    tempAct.Regarding.Add(App.Contacts.GetContactsByID(Nothing, New Guid() {App.GetCurrentUser().ContactID})(0))
                End If
            End If
            CreateActivity = ActivityX.UtilizeWorkflow(tempAct)
        Catch ex As Exception
            ' Any failure shows the message and stack trace and returns Nothing. No activity is
            ' created.
            MsgBox("Adding the activity failed: " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly)
            Return Nothing
        End Try
    End Function

    Public Function BuildActivity(ByVal reg_contacts As Object, ByVal reg_accts As Object, ByVal reg_grps As Object, ByVal act_sd As Date, ByVal act_ed As Date, _
        ByVal act_type As Object, ByVal act_subtype As Object, ByVal updateHistory As Boolean, Optional ByVal show_calendar As Boolean = False, Optional ByVal isScheduled As Boolean = False, _
        Optional ByVal scheduleID As Integer = 0, Optional ByVal actText As String = "", Optional ByVal assignedSessionUser As String = "", _
        Optional ByVal assignedUser As String = "", Optional ByVal isPublic As Boolean = False, Optional ByVal actDetails As String = "", _
        Optional ByVal actPriority As String = "Low", Optional ByVal usr As User = Nothing, Optional ByVal newUser As User = Nothing, _
        Optional ByVal oppList As OpportunityList = Nothing, Optional ByVal attachmentFile As String = "") As Activity
        ' Each non-empty collection adds its IDs in single quotes, joined by commas. For example,
        ' two contacts and one group give three quoted IDs separated by two commas; the contacts
        ' come first, then companies, groups and opportunities.
        If updateHistory Then
            Dim strSql As New StringBuilder
            If Not reg_contacts Is Nothing Then
                For x As Integer = 0 To reg_contacts.Count - 1
                    If strSql.Length > 0 Then
                        strSql.Append(",")
                    End If
                    strSql.Append("'" & CType(reg_contacts(x), Contact).ID.ToString() & "'")
                Next
            End If
            If Not reg_accts Is Nothing Then
                For y As Integer = 0 To reg_accts.Count - 1
                    If strSql.Length > 0 Then
                        strSql.Append(",")
                    End If
                    strSql.Append("'" & CType(reg_accts(y), Company).ID.ToString() & "'")
                Next
            End If
            If Not reg_grps Is Nothing Then
                For g As Integer = 0 To reg_grps.Count - 1
                    If strSql.Length > 0 Then
                        strSql.Append(",")
                    End If
                    strSql.Append("'" & CType(reg_grps(g), Group).ID.ToString() & "'")
                Next
            End If
            If Not oppList Is Nothing Then
                For z As Integer = 0 To oppList.Count - 1
                    If strSql.Length > 0 Then
                        strSql.Append(",")
                    End If
                    strSql.Append("'" & oppList(z).ID.ToString() & "'")
                Next
            End If
            Dim sql As String = "" & "UPDATE History SET HistoryAccountID = {" & strSql.ToString() & "}" & "" & _
                "UPDATE History SET HistoryContactID = {" & strSql.ToString() & "}" & "" & _
                "UPDATE History SET HistoryOpportunityID = {" & strSql.ToString() & "}" & "" & _
                "UPDATE History SET HistoryGroupID = {" & strSql.ToString() & "}" & ""
        Else
            ' Every argument is passed through unchanged, and only in this branch is BuildActivity
            ' given CreateActivity's result.
            BuildActivity = CreateActivity(reg_contacts, reg_accts, reg_grps, act_sd, act_ed, act_type, act_subtype, show_calendar, isScheduled, scheduleID, actText, assignedSessionUser, assignedUser, isPublic, actDetails, actPriority, usr, newUser, oppList, attachmentFile)
        End If
    End Function

End Module
End Namespace
