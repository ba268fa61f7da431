Public Class ActivityJobsTests
    Implements IDisposable

    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ActivityJobs" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly Start As New DateTime(2026, 3, 2, 9, 0, 0)

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ' The host's part: Ann Lee logged on, Carl Jones (login carl) a second user, and a transfer
    ' helper whose host side is the folder given.
    Private Shared Function StartSession(Optional ByVal hostRoot As String = Nothing) As ActFramework
        Dim framework As New ActFramework()
        framework.LogOn("Ann Lee", "ann")
        framework.Users.Add("Carl Jones", "carl", framework.Contacts.Add("Carl Jones").ID)
        PlugIn.Start(framework, New Act.Framework.FileTransfers.TransferHelper With {.HostRoot = hostRoot})
        Return framework
    End Function

    Private Shared Function ContactsOf(ByVal framework As ActFramework, ByVal ParamArray items As Contacts.Contact()) As Contacts.ContactList
        Return framework.Contacts.GetContactsByID(Nothing, items.Select(Function(c) c.ID).ToArray())
    End Function

    Private Shared Function OwnContact(ByVal framework As ActFramework, ByVal user As Users.User) As Contacts.Contact
        Return framework.Contacts.GetContactsByID(Nothing, {user.ContactID})(0)
    End Function

    Private Shared Function Meeting(ByVal framework As ActFramework) As Object
        Return framework.Activities.GetActivityType(StandardActivityType.Meeting)
    End Function

    Private Shared Function Items(ByVal ParamArray lists As Object()) As Object()
        Return lists.SelectMany(Function(l) CType(l, IEnumerable).Cast(Of Object)()).ToArray()
    End Function

    Private Shared Function ActivitiesAround(ByVal framework As ActFramework, ByVal day As Date) As Activity()
        Dim sort As New ActivitySortCriteria(New ActivityFieldDescriptor(ActivityField.StartTime), ComponentModel.ListSortDirection.Ascending)
        Return framework.Activities.GetActivities(sort, Nothing, day.AddDays(-1), day.AddDays(1)).ToArray()
    End Function

    ' Runs the action; a timer closes the message box that it opens and keeps the box's text.
    Private Shared Function TextOfMessageBox(ByVal action As Action) As String
        Dim text As String = Nothing
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                       Dim field = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                       If field IsNot Nothing Then text = CStr(field.GetValue(box)) : box.Close()
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return text
    End Function

    <Fact>
    Public Sub RecordHistoryWithAttachmentSavesTheFileOnANewHistory()
        Dim framework As ActFramework = StartSession()
        framework.Histories.HistoryTypes.Add(New Histories.HistoryType With {.Name = "Call"})
        Dim bob As Contacts.Contact = framework.Contacts.Add("Bob Smith")
        IO.File.WriteAllBytes(Path.Combine(Folder, "minutes.txt"), {1, 2, 3})

        Dim id As String = ActivityFactory.RecordHistoryWithAttachment(ContactsOf(framework, bob), Path.Combine(Folder, "minutes.txt"), Start, "Minutes", "Agreed", "call", Nothing, Nothing, Nothing, 90)

        Dim saved As Histories.History = bob.Histories.Single()
        Assert.Equal(saved.ID.ToString(), id)
        Assert.Equal(New Object() {"Call", Start, Start.AddSeconds(90), "Minutes", "Agreed", "minutes.txt"}, {saved.HistoryType.Name, saved.StartTime, saved.EndTime, saved.Regarding, saved.Details, saved.Attachment.DisplayName})
        Assert.Equal(New Byte() {1, 2, 3}, saved.Attachment.Content)
    End Sub

    <Fact>
    Public Sub RecordHistoryWithAttachmentFallsBackToTheUsersContactAndReportsAFailure()
        Dim framework As ActFramework = StartSession()
        Dim ann As Contacts.Contact = OwnContact(framework, framework.CurrentUser)
        Dim links As Object() = {framework.Companies.Add("Acme"), framework.Groups.Add("Team"), framework.Opportunities.Add("Deal", Opportunities.OpportunityStatus.Open, Nothing, Start, False)}
        Dim file As String = Path.Combine(Folder, "a.txt")
        IO.File.WriteAllBytes(file, {1})

        Dim linked As String = ActivityFactory.RecordHistoryWithAttachment(Nothing, file, Start, Nothing, Nothing, "none", New Companies.CompanyList({links(0)}), New Groups.GroupList({links(1)}), New Opportunities.OpportunityList({links(2)}), 0)
        Dim unlinked As String = ActivityFactory.RecordHistoryWithAttachment(ContactsOf(framework), file, Start, "", "", "none", New Companies.CompanyList({}), Nothing, Nothing, 0)
        Dim failed As String = ActivityFactory.RecordHistoryWithAttachment(ContactsOf(framework, ann), Path.Combine(Folder, "gone.txt"), Start, "", "", "none", Nothing, Nothing, Nothing, 0)

        Assert.Equal({linked, unlinked}, ann.Histories.Select(Function(h) h.ID.ToString()).ToArray())
        Assert.Equal(links, Items(ann.Histories(0).Companies, ann.Histories(0).Groups, ann.Histories(0).Opportunities))
        Assert.Empty(ann.Histories(1).Companies)
        Assert.Equal(Start, ann.Histories(1).EndTime)
        Assert.StartsWith("Outlook " & Path.Combine(Folder, "gone.txt") & "gone.txt", failed)
        Assert.False(Guid.TryParse(failed, Nothing))
    End Sub

    <Fact>
    Public Sub TryCreateActivitySchedulesOnTheCalendarOfTheNamedUser()
        Dim framework As ActFramework = StartSession()
        Dim carl As Users.User = framework.Users.GetUser("carl")
        framework.CalendarDelegates.Grant(carl)
        Dim bob As Contacts.Contact = framework.Contacts.Add("Bob Smith")

        Assert.True(ActivityFactory.TryCreateActivity(ContactsOf(framework, bob), Start, Start.AddHours(1), Meeting(framework), "Plan", bSetAlarm:=True, nAlarmLead:=15, sUserName:="CARL JONES", nColor:=&HFF00FF00))

        Dim saved As Activity = ActivitiesAround(framework, Start).Single()
        Assert.Same(carl, saved.Scheduler)
        Assert.Equal(New Object() {bob}, saved.Contacts.ToArray())
        Assert.Equal(New Object() {"Plan", True, 15, &HFF00FF00, ""}, {saved.Regarding, saved.Alarm, saved.AlarmLead, saved.Color.ToArgb(), saved.Location})
    End Sub

    <Fact>
    Public Sub ScheduleActivityGuidUsesTheCalendarOfAUserByLoginOnceHeGrantsIt()
        Dim framework As ActFramework = StartSession()
        Dim carl As Users.User = framework.Users.GetUser("carl")
        Dim contacts As Contacts.ContactList = ContactsOf(framework, framework.Contacts.Add("Bob Smith"))
        Dim weekly As New ActivityRecurSpec With {.Frequency = "Weekly", .Interval = 1}

        Dim before As Guid = ActivityFactory.ScheduleActivityGuid(contacts, Start, Start.AddHours(1), Meeting(framework), "Before", "", sUserName:="Carl")
        framework.CalendarDelegates.Grant(carl)
        Dim after As Guid = ActivityFactory.ScheduleActivityGuid(contacts, Start, Start.AddHours(1), Meeting(framework), "After", "", bSetAlarm:=True, nAlarmLead:=10, sUserName:="Carl", eRecur:=weekly)

        Dim saved As Activity() = ActivitiesAround(framework, Start)
        Assert.Same(framework.CurrentUser, saved.Single(Function(a) a.ID = before).Scheduler)
        Dim granted As Activity = saved.Single(Function(a) a.ID = after)
        Assert.Equal(New Object() {carl, weekly, 10}, {granted.Scheduler, granted.RecurSpec, granted.AlarmLead})
    End Sub

    <Fact>
    Public Sub FailuresAnswerFalseOrAnEmptyGuidAndSaveNothing()
        Dim framework As ActFramework = StartSession()
        Dim notContacts As New Companies.CompanyList({framework.Companies.Add("Acme")})
        Dim answers As New List(Of Boolean)

        Assert.Equal(Guid.Empty, ActivityFactory.ScheduleActivityGuid(notContacts, Start, Start, Meeting(framework), "", ""))
        Dim first As String = TextOfMessageBox(Sub() answers.Add(ActivityFactory.TryCreateActivity(notContacts, Start, Start, Meeting(framework), "")))
        Dim second As String = TextOfMessageBox(Sub() answers.Add(ActivityFactory.TryCreateActivity(Nothing, Nothing, Nothing, Start, Start, Nothing, 0, assignedUser:="carl;Bob")))

        Assert.Equal({False, False}, answers.ToArray())
        Assert.NotEmpty(first)
        Assert.StartsWith("Adding the activity failed: ", second)
        Assert.Empty(ActivitiesAround(framework, Start))
    End Sub

    <Fact>
    Public Sub CreateActivityForContactsSavesTheOrganizersActivityWithTheFile()
        Dim framework As ActFramework = StartSession()
        Dim bob As Contacts.Contact = framework.Contacts.Add("Bob Smith")
        Dim links As Object() = {framework.Companies.Add("Acme"), framework.Groups.Add("Team")}
        Dim name As String = Path.GetTempPath() & "notes" & Guid.NewGuid().ToString("N")
        IO.File.WriteAllBytes(name & ".txt", {9})
        Try
            Assert.True(ActivityFactory.CreateActivityForContacts(ContactsOf(framework, bob), Start, Start.AddHours(1), Meeting(framework), "Review", details:="Slides", priority:="High", location:="Room 2",
                organizer:="CARL", bytes:={1, 2}, filename:=Path.GetFileName(name & ".txt"), associatedCompList:=New Companies.CompanyList({links(0)}), associatedGrpList:=New Groups.GroupList({links(1)})))

            Dim saved As Activity = ActivitiesAround(framework, Start).Single()
            Assert.Same(framework.Users.GetUser("carl"), saved.Scheduler)
            Assert.Equal(New Object() {bob}, saved.Contacts.ToArray())
            Assert.Equal(New Object() {"Review", "Slides", "Room 2", "High", Drawing.Color.Black, Path.GetFileName(name & ".txt")}, {saved.Regarding, saved.Details, saved.Location, saved.Priority.Name, saved.Color, saved.Attachment.DisplayName})
            Assert.Equal({New Byte() {1, 2}, New Byte() {1, 2}, New Byte() {9}}, {saved.Attachment.Content, IO.File.ReadAllBytes(name & "1.txt"), IO.File.ReadAllBytes(name & ".txt")})
            Assert.Equal(links, Items(saved.Companies, saved.Groups))
        Finally
            IO.File.Delete(name & ".txt")
            IO.File.Delete(name & "1.txt")
        End Try
    End Sub

    <Fact>
    Public Sub CreateActivityForRelatedContactsFallsBackToTheCurrentUsersContact()
        Dim framework As ActFramework = StartSession()
        Dim answer As Boolean

        Assert.Null(TextOfMessageBox(Sub() answer = ActivityFactory.CreateActivityForRelatedContacts(Nothing, Nothing, Nothing, Nothing, Start, Start.AddHours(1), Meeting(framework), "Alone", organizer:="nobody", bgColor:=&HFF0000FF)))

        Dim saved As Activity = ActivitiesAround(framework, Start).Single()
        Assert.True(answer)
        Assert.Equal(New Object() {OwnContact(framework, framework.CurrentUser)}, saved.Contacts.ToArray())
        Assert.Equal(New Object() {framework.CurrentUser, &HFF0000FF}, {saved.Scheduler, saved.Color.ToArgb()})
    End Sub

    <Fact>
    Public Sub TryCreateActivitySavesTheActivityOfTheAssignedUser()
        Dim framework As ActFramework = StartSession()
        Dim carl As Users.User = framework.Users.GetUser("carl")
        framework.CalendarDelegates.Grant(carl)
        Dim bob As Contacts.Contact = framework.Contacts.Add("Bob Smith")
        Dim links As Object() = {framework.Companies.Add("Acme"), framework.Groups.Add("Team"), framework.Opportunities.Add("Deal", Opportunities.OpportunityStatus.Open, Nothing, Start, False)}

        Assert.True(ActivityFactory.TryCreateActivity(ContactsOf(framework, bob), New Companies.CompanyList({links(0)}), New Groups.GroupList({links(1)}), Start, Start.AddHours(1), Nothing, 0,
            actText:="Result", assignedUser:="carl jones", actDetails:="Agenda", actPriority:="High", ol:=New Opportunities.OpportunityList({links(2)})))

        Dim saved As Activity = ActivitiesAround(framework, Start).Single()
        Assert.Same(framework.CalendarDelegates.GetValue(carl.ID), saved.Grantor)
        Assert.Equal(New Object() {bob}, Items(saved.Regarding))
        Assert.Equal(New Object() {"Meeting", "Agenda", "Result", "High", False}, {saved.ActivityType.Name, saved.Details, saved.LookupResultValue, saved.Priority.Name, saved.IsTimeless})
        Assert.Equal(links, Items(saved.Companies, saved.Groups, saved.Opportunities))
    End Sub

    <Fact>
    Public Sub CreateActivityResolvesTheAssignedUserAndAddsTheOtherNames()
        Dim framework As ActFramework = StartSession()
        Dim ann As Users.User = framework.CurrentUser
        Dim carl As Users.User = framework.Users.GetUser("carl")
        framework.CalendarDelegates.Grant(ann)
        framework.CalendarDelegates.Grant(carl)
        framework.Fields.Add(Database.RecordType.Contact, New Contacts.ContactFieldDescriptor("FullName", Database.FieldDataType.Character))
        Dim bob As Contacts.Contact = framework.Contacts.Add("Bob Smith")
        Dim dave As Contacts.Contact = framework.Contacts.Add("Dave Brown")
        Dim eve As Contacts.Contact = framework.Contacts.Add("Eve Green")

        Dim listed As Activity = ActivityFactory.CreateActivity(ContactsOf(framework, bob), Nothing, Nothing, Start, Start, Nothing, 1, assignedUser:="carl;Dave Brown;" & eve.ID.ToString() & ";ann lee;nobody")
        Dim unknown As Activity = ActivityFactory.CreateActivity(ContactsOf(framework), Nothing, Nothing, Start, Start, Nothing, 0, assignedUser:="Zed, Dave Brown")
        Dim alone As Activity = ActivityFactory.CreateActivity(Nothing, Nothing, Nothing, Start, Start, Nothing, 0, assignedUser:="Carl Jones")

        Assert.Same(framework.CalendarDelegates.GetValue(carl.ID), listed.Grantor)
        Assert.Equal(New Object() {bob, dave, eve, OwnContact(framework, ann)}.OrderBy(Function(c) c.ID), Items(listed.Regarding).OrderBy(Function(c) c.ID))
        Assert.True(listed.IsTimeless)
        Assert.Same(framework.CalendarDelegates.GetValue(ann.ID), unknown.Grantor)
        Assert.Equal(New Object() {dave}, Items(unknown.Regarding))
        Assert.Equal(New Object() {OwnContact(framework, carl)}, Items(alone.Regarding))
    End Sub

    <Fact>
    Public Sub CreateActivityTakesTheGrantorsOfTheSessionUserAndTheAssignedUser()
        Dim framework As ActFramework = StartSession()
        Dim ann As Users.User = framework.CurrentUser
        framework.CalendarDelegates.Grant(ann)

        Dim onBehalf As Activity = ActivityFactory.CreateActivity(Nothing, Nothing, Nothing, Start, Start, Nothing, 0, assignedSessionUser:="Ann Lee", assignedUser:="Carl Jones")
        Dim given As Activity = ActivityFactory.CreateActivity(Nothing, Nothing, Nothing, Start, Start, Nothing, 0, assignedSessionUser:="Ann Lee", newUser:=ann)

        Assert.Equal(New Object() {ann.ID, Nothing, OwnContact(framework, ann)}, {onBehalf.EnteredBy, onBehalf.Grantor, Items(onBehalf.Regarding).Single()})
        Assert.Equal(New Object() {Nothing, framework.CalendarDelegates.GetValue(ann.ID)}, {given.EnteredBy, given.Grantor})
    End Sub

    <Fact>
    Public Sub BuildActivityReturnsTheSavedActivityWithItsFileFromHereOrFetched()
        Dim framework As ActFramework = StartSession(hostRoot:=Folder)
        Dim name As String = "report" & Guid.NewGuid().ToString("N")
        IO.File.WriteAllBytes(Path.Combine(Folder, "plan.txt"), {4, 5})
        IO.File.WriteAllBytes(Path.Combine(Directory.CreateDirectory(Path.Combine(Folder, "docs")).FullName, name & ".pdf"), {7})
        Try
            Dim built As Activity = ActivityFactory.BuildActivity(Nothing, Nothing, Nothing, Start, Start.AddHours(1), Nothing, 0, False, attachmentFile:=Path.Combine(Folder, "plan.txt"))
            Dim fetched As Activity = ActivityFactory.BuildActivity(Nothing, Nothing, Nothing, Start, Start, Nothing, 0, False, attachmentFile:="/docs/" & name & ".pdf")

            Assert.Equal({built, fetched}, ActivitiesAround(framework, Start))
            Assert.Equal(New Object() {"plan.txt", New Byte() {4, 5}, "-" & name, New Byte() {7}}, {built.Attachment.DisplayName, built.Attachment.Content, fetched.Attachment.DisplayName, fetched.Attachment.Content})
        Finally
            IO.File.Delete(Path.GetTempPath() & "-" & name)
        End Try
    End Sub

    ' A timeless activity of the type from the day given to days later.
    Private Shared Function Timeless(ByVal framework As ActFramework, ByVal type As Object, ByVal day As Date, ByVal days As Integer, Optional ByVal cleared As Boolean = False) As Activity
        Dim template As ActivityTemplate = framework.Activities.CreateActivityTemplate(type, day, day.AddDays(days), framework.CurrentUser.ID)
        template.IsTimeless = True
        template.IsCleared = cleared
        template.Update()
        Return template
    End Function

    <Fact>
    Public Sub GetActivitiesInRangeGivesTheOverlappingActivitiesByStartOfTheTypesGiven()
        Dim framework As ActFramework = StartSession()
        Dim day As New Date(2026, 3, 3)
        Timeless(framework, Meeting(framework), day.AddDays(-2), 1)
        Dim atEnd As Activity = Timeless(framework, Meeting(framework), day.AddDays(2), 1)
        Dim cleared As Activity = Timeless(framework, Meeting(framework), day.AddDays(1), 0, cleared:=True)
        Dim aCall As Activity = Timeless(framework, framework.Activities.GetActivityType(StandardActivityType.Call), day, 0)
        Dim atStart As Activity = Timeless(framework, Meeting(framework), day.AddDays(-1), 1)
        Timeless(framework, Meeting(framework), day.AddDays(3), 0)

        Assert.Equal({atStart, aCall, cleared, atEnd}, ActivityFactory.GetActivitiesInRange(day, day.AddDays(2)))
        Assert.Equal({atStart, cleared, atEnd}, ActivityFactory.GetActivitiesInRange(day, day.AddDays(2), {ActivityField.ActivityType}, {New Object() {Meeting(framework)}}))
    End Sub

End Class
