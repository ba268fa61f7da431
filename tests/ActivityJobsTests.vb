''' <summary>
''' Exercises the plug-in's history and activity entry points against a fresh session and a private
''' temporary folder for each test. Each instance creates the folder, starts a session whose
''' transfer helper uses that folder as its host root, and deletes the folder on Dispose. Tests call
''' the entry points directly, then read back what was saved. Most reads go through Stored, which
''' lists activities within a day of Start sorted by start time, and through Items, which flattens
''' linked-record lists so they can be compared. Calendar grants are made inside each test before
''' the calls that need them, because several results depend on whether a named user has granted
''' access.
''' </summary>
Public Class ActivityJobsTests
    Implements IDisposable

    ''' <summary>
    ''' A new GUID gives each test instance its own folder, so runs do not share files; the folder
    ''' is created here and removed in Dispose.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ActivityJobs" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly Start As New DateTime(2026, 3, 2, 9, 0, 0)
    ''' <summary>
    ''' Field initializers run in declaration order, so Folder already exists when it is handed to
    ''' StartSession; moving this line above Folder would pass Nothing as the host root.
    ''' </summary>
    Private ReadOnly Fw As ActFramework = StartSession(Folder)

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes whatever the tests wrote, such as the docs subfolder.
        Directory.Delete(Folder, True)
    End Sub

    ' The host's part: Ann Lee logged on, Carl Jones (login carl) a second user, and a transfer
    ' helper whose host side is the folder given.
    Private Shared Function StartSession(hostRoot As String) As ActFramework
        Dim framework As New ActFramework()
        framework.LogOn("Ann Lee", "ann")
        ' Carl's user record is linked to a contact of his own, which OwnContact resolves and
        ' which CreateActivity attaches when Carl is named.
        framework.Users.Add("Carl Jones", "carl", framework.Contacts.Add("Carl Jones").ID)
        PlugIn.Start(framework, New Act.Framework.FileTransfers.TransferHelper With {.HostRoot = hostRoot})
        Return framework
    End Function

    Private Function OwnContact(user As Users.User) As Contacts.Contact
        ' Looks the user's linked contact up through the ContactID stored on the user and takes
        ' the first hit.
        Return Fw.Contacts.GetContactsByID(Nothing, {user.ContactID})(0)
    End Function

    Private Function Meeting() As Object
        Return Fw.Activities.GetActivityType(StandardActivityType.Meeting)
    End Function

    ' A company, a group and an opportunity, each in its list.
    Private Function NewLinks() As Object()
        ' Each call adds new records, so two calls in one test give distinct links; the order
        ' company, group, opportunity matches how the tests pass links(0), links(1) and links(2).
        Return {New Companies.CompanyList({Fw.Companies.Add("Acme")}), New Groups.GroupList({Fw.Groups.Add("Team")}), New Opportunities.OpportunityList({Fw.Opportunities.Add("Deal", 0, Nothing, Start, False)})}
    End Function

    Private Shared Function Items(ParamArray lists As Object()) As Object()
        ' Flattens any number of lists into one array so a whole set of links can be compared with
        ' one Assert.Equal, order included; each argument must be an enumerable that is not
        ' Nothing.
        Return lists.SelectMany(Function(l) CType(l, IEnumerable).Cast(Of Object)()).ToArray()
    End Function

    Private Function Stored() As Activity()
        ' The 0 direction is ListSortDirection.Ascending; only activities from a day before to a
        ' day after Start come back, so tests reading through Stored keep their dates inside that
        ' window.
        Return Fw.Activities.GetActivities(New ActivitySortCriteria(New ActivityFieldDescriptor(ActivityField.StartTime), 0), Nothing, Start.AddDays(-1), Start.AddDays(1)).ToArray()
    End Function

    <Fact>
    Public Sub RecordHistoryWithAttachmentSavesTheFileOnANewHistory()
        ' The later call passes lowercase "call" and the saved type is still named Call, so the
        ' type lookup ignores case.
        Fw.Histories.HistoryTypes.Add(New Histories.HistoryType With {.Name = "Call"})
        Dim bob = Fw.Contacts.Add("Bob Smith")
        IO.File.WriteAllBytes(Path.Combine(Folder, "minutes.txt"), {1, 2, 3})

        ' The final 90 is a length in seconds: the saved end time is Start plus 90 seconds.
        Dim id = RecordHistoryWithAttachment(New Contacts.ContactList({bob}), Path.Combine(Folder, "minutes.txt"), Start, "Minutes", "Agreed", "call", Nothing, Nothing, Nothing, 90)

        Dim saved = bob.Histories.Single()
        ' The return value is the new history's ID in string form.
        Assert.Equal(saved.ID.ToString(), id)
        Assert.Equal(New Object() {"Call", Start, Start.AddSeconds(90), "Minutes", "Agreed", "minutes.txt"}, {saved.HistoryType.Name, saved.StartTime, saved.EndTime, saved.Regarding, saved.Details, saved.Attachment.DisplayName})
        ' The attachment carries the file's bytes and its bare file name, not the full path.
        Assert.Equal(New Byte() {1, 2, 3}, saved.Attachment.Content)
    End Sub

    <Fact>
    Public Sub RecordHistoryFallsBackToTheUsersContactAndReportsFailures()
        Dim ann = OwnContact(Fw.CurrentUser)
        Dim links = NewLinks()
        Dim file = Path.Combine(Folder, "a.txt")
        IO.File.WriteAllBytes(file, {1})

        ' With no contact list the history goes on the logged-on user's own contact and keeps all
        ' three links.
        Dim linked = RecordHistoryWithAttachment(Nothing, file, Start, Nothing, Nothing, "none", links(0), links(1), links(2), 0)
        ' An empty contact list falls back the same way; an empty company list adds no companies,
        ' and a length of 0 makes the end time equal the start.
        Dim unlinked = RecordHistoryWithAttachment(New Contacts.ContactList({}), file, Start, "", "", "none", New Companies.CompanyList({}), Nothing, Nothing, 0)
        ' A missing file returns a message instead of an ID, and, as the count of Ann's histories
        ' shows, saves no history.
        Dim failed = RecordHistoryWithAttachment(New Contacts.ContactList({ann}), Path.Combine(Folder, "gone.txt"), Start, "", "", "none", Nothing, Nothing, Nothing, 0)

        ' Only the two successful calls appear, in the order they were made.
        Assert.Equal({linked, unlinked}, ann.Histories.Select(Function(h) h.ID.ToString()).ToArray())
        Dim first = ann.Histories(0)
        Assert.Equal(Items(links), Items(first.Companies, first.Groups, first.Opportunities))
        Assert.Equal(New Object() {0, Start}, {ann.Histories(1).Companies.Count, ann.Histories(1).EndTime})
        ' The failure text begins with Outlook, then the full path, then the bare file name run on
        ' directly after it.
        Assert.StartsWith("Outlook " & Path.Combine(Folder, "gone.txt") & "gone.txt", failed)
        Assert.False(Guid.TryParse(failed, Nothing))
    End Sub

    <Fact>
    Public Sub TryCreateActivitySchedulesOnTheCalendarOfTheNamedUser()
        Dim carl = Fw.Users.GetUser("carl")
        ' The grant is what lets Carl be the scheduler; compare ScheduleActivityGuid below, which
        ' falls back to the current user before a grant.
        Fw.CalendarDelegates.Grant(carl)
        Dim bob = Fw.Contacts.Add("Bob Smith")

        ' The user name is given in capitals and still resolves to Carl Jones, so full-name
        ' matching ignores case; the colour round-trips through Color.ToArgb.
        Assert.True(TryCreateActivity(New Contacts.ContactList({bob}), Start, Start.AddHours(1), Meeting(), "Plan", bSetAlarm:=True, nAlarmLead:=15, sUserName:="CARL JONES", nColor:=&HFF00FF00))

        Dim saved = Stored().Single()
        ' Location was not passed and is stored as an empty string.
        Assert.Equal(New Object() {carl, bob, "Plan", True, 15, &HFF00FF00, ""}, {saved.Scheduler, saved.Contacts.Single(), saved.Regarding, saved.Alarm, saved.AlarmLead, saved.Color.ToArgb(), saved.Location})
    End Sub

    <Fact>
    Public Sub ScheduleActivityGuidUsesTheCalendarOfAGrantorByLogin()
        Dim carl = Fw.Users.GetUser("carl")
        Dim bob As New Contacts.ContactList({Fw.Contacts.Add("Bob Smith")})
        Dim weekly As New ActivityRecurSpec With {.Frequency = "Weekly", .Interval = 1}

        ' Carl has not granted his calendar yet, so the scheduler falls back to the logged-on
        ' user; "Carl" matches the login carl despite its capital.
        Dim before = ScheduleActivityGuid(bob, Start, Start.AddHours(1), Meeting(), "Before", "", sUserName:="Carl")
        Fw.CalendarDelegates.Grant(carl)
        ' The same call after the grant makes Carl the scheduler and stores the recurrence spec
        ' and alarm lead.
        Dim after = ScheduleActivityGuid(bob, Start, Start.AddHours(1), Meeting(), "After", "", bSetAlarm:=True, nAlarmLead:=10, sUserName:="Carl", eRecur:=weekly)

        Dim saved = Stored()
        Assert.Same(Fw.CurrentUser, saved.Single(Function(a) a.ID = before).Scheduler)
        Dim granted = saved.Single(Function(a) a.ID = after)
        Assert.Equal(New Object() {carl, weekly, 10}, {granted.Scheduler, granted.RecurSpec, granted.AlarmLead})
    End Sub

    <Fact>
    Public Sub FailuresAnswerFalseOrAnEmptyGuidAndSaveNothing()
        Dim notContacts As New Companies.CompanyList({Fw.Companies.Add("Acme")})
        Dim answers As New List(Of Boolean)

        ' A company list where contacts are expected yields Guid.Empty rather than an exception.
        Assert.Equal(Guid.Empty, ScheduleActivityGuid(notContacts, Start, Start, Meeting(), "", ""))
        ' TextOfMessageBox runs the call and returns the text of any message box it raised; this
        ' overload fails on the same company list.
        Dim first = TextOfMessageBox(Sub() answers.Add(TryCreateActivity(notContacts, Start, Start, Meeting(), "")))
        ' This overload reports its failure as a message starting with the fixed prefix checked
        ' below.
        Dim second = TextOfMessageBox(Sub() answers.Add(TryCreateActivity(Nothing, Nothing, Nothing, Start, Start, Nothing, 0, assignedUser:="carl;Bob")))

        Assert.Equal({False, False}, answers.ToArray())
        Assert.NotEmpty(first)
        Assert.StartsWith("Adding the activity failed: ", second)
        ' None of the failing calls leaves an activity behind.
        Assert.Empty(Stored())
    End Sub

    <Fact>
    Public Sub CreateActivityForContactsSavesTheOrganizersActivity()
        Dim bob = Fw.Contacts.Add("Bob Smith")
        Dim links = NewLinks()
        ' The name is unique and sits directly in the system temp folder, outside Folder, which is
        ' why the Finally block removes its files.
        Dim name = Path.GetTempPath() & "notes" & Guid.NewGuid().ToString("N")
        Dim file = Path.GetFileName(name & ".txt")
        ' A file already holding the name forces the attachment to be written under a numbered
        ' name instead of overwriting it.
        IO.File.WriteAllBytes(name & ".txt", {9})
        Try
            ' The organizer CARL becomes the scheduler even though this test makes no calendar
            ' grant; the company and group lists are attached alongside.
            Assert.True(CreateActivityForContacts(New Contacts.ContactList({bob}), Start, Start.AddHours(1), Meeting(), "Review", priority:="High",
                organizer:="CARL", bytes:={1, 2}, filename:=file, associatedCompList:=links(0), associatedGrpList:=links(1)))

            Dim saved = Stored().Single()
            ' No colour was given, so the stored colour is Color.Black; the display name is the
            ' bare file name passed in.
            Assert.Equal(New Object() {Fw.Users.GetUser("carl"), bob, "Review", "High", Drawing.Color.Black, file}, {saved.Scheduler, saved.Contacts.Single(), saved.Regarding, saved.Priority.Name, saved.Color, saved.Attachment.DisplayName})
            ' The passed bytes land in name1.txt and on the attachment, while the pre-existing
            ' name.txt keeps its single byte 9.
            Assert.Equal({New Byte() {1, 2}, New Byte() {1, 2}, New Byte() {9}}, {saved.Attachment.Content, IO.File.ReadAllBytes(name & "1.txt"), IO.File.ReadAllBytes(name & ".txt")})
            Assert.Equal(Items(links(0), links(1)), Items(saved.Companies, saved.Groups))
        Finally
            IO.File.Delete(name & ".txt")
            IO.File.Delete(name & "1.txt")
        End Try
    End Sub

    <Fact>
    Public Sub CreateActivityForRelatedContactsFallsBackToTheCurrentUsersContact()
        Dim answer As Boolean

        ' With no contacts, no links and an unknown organizer, no message box appears (the
        ' captured text is Nothing) and the activity is still saved.
        Assert.Null(TextOfMessageBox(Sub() answer = CreateActivityForRelatedContacts(Nothing, Nothing, Nothing, Nothing, Start, Start.AddHours(1), Meeting(), "Alone", organizer:="nobody", bgColor:=&HFF0000FF)))

        Dim saved = Stored().Single()
        Assert.True(answer)
        ' The logged-on user's own contact is attached and that user is the scheduler, since
        ' "nobody" matches no user.
        Assert.Equal(New Object() {OwnContact(Fw.CurrentUser), Fw.CurrentUser, &HFF0000FF}, {saved.Contacts.Single(), saved.Scheduler, saved.Color.ToArgb()})
    End Sub

    <Fact>
    Public Sub TryCreateActivitySavesTheActivityOfTheAssignedUser()
        Dim carl = Fw.Users.GetUser("carl")
        Fw.CalendarDelegates.Grant(carl)
        Dim bob = Fw.Contacts.Add("Bob Smith")
        Dim links = NewLinks()

        ' In this overload the links come before the times, a Nothing type defaults to Meeting,
        ' and actText goes to the lookup result value while the contacts end up in Regarding.
        Assert.True(TryCreateActivity(New Contacts.ContactList({bob}), links(0), links(1), Start, Start.AddHours(1), Nothing, 0,
            actText:="Result", assignedUser:="carl jones", actDetails:="Agenda", actPriority:="High", ol:=links(2)))

        Dim saved = Stored().Single()
        ' Grantor is the delegate entry that Carl's grant created, not the user itself; a one-hour
        ' span gives an activity that is not timeless.
        Assert.Equal(New Object() {Fw.CalendarDelegates.GetValue(carl.ID), bob, "Meeting", "Agenda", "Result", "High", False}, {saved.Grantor, Items(saved.Regarding).Single(), saved.ActivityType.Name, saved.Details, saved.LookupResultValue, saved.Priority.Name, saved.IsTimeless})
        Assert.Equal(Items(links), Items(saved.Companies, saved.Groups, saved.Opportunities))

        ' An unknown priority leaves the template's own.
        Assert.True(TryCreateActivity(New Contacts.ContactList({bob}), Nothing, Nothing, Start, Start, Nothing, 0, assignedUser:="carl jones", actPriority:="Urgent"))
        Assert.Null(Stored().Last().Priority)
    End Sub

    <Fact>
    Public Sub CreateActivityResolvesTheAssignedUserAndAddsTheOtherNames()
        Dim ann = Fw.CurrentUser
        Dim carl = Fw.Users.GetUser("carl")
        ' Both users grant their calendars, so the grantor depends only on which name resolves.
        Fw.CalendarDelegates.Grant(ann)
        Fw.CalendarDelegates.Grant(carl)
        ' FullName is registered before the people are added; names in assignedUser that are not
        ' users are matched to contacts such as Dave Brown.
        Fw.Fields.Add(Database.RecordType.Contact, New Contacts.ContactFieldDescriptor("FullName", Database.FieldDataType.Character))
        Dim bob = Fw.Contacts.Add("Bob Smith")
        Dim dave = Fw.Contacts.Add("Dave Brown")
        Dim eve = Fw.Contacts.Add("Eve Green")

        ' The first name, carl, picks the grantor. The rest join Regarding: Dave Brown by name,
        ' Eve by her ID string, ann lee through her user's own contact, while "nobody" matches
        ' nothing and is dropped. The integer 1 makes the activity timeless.
        Dim listed = CreateActivity(New Contacts.ContactList({bob}), Nothing, Nothing, Start, Start, Nothing, 1, assignedUser:="carl;Dave Brown;" & eve.ID.ToString() & ";ann lee;nobody")
        ' Commas split names as semicolons do; Zed matches no one, so the grantor falls back to
        ' the logged-on user's and only Dave is attached.
        Dim unknown = CreateActivity(New Contacts.ContactList({}), Nothing, Nothing, Start, Start, Nothing, 0, assignedUser:="Zed, Dave Brown")
        ' A user name alone puts that user's own contact in Regarding; isPublic True clears
        ' IsPrivate, which the other calls leave set.
        Dim alone = CreateActivity(Nothing, Nothing, Nothing, Start, Start, Nothing, 0, assignedUser:="Carl Jones", isPublic:=True)

        Assert.Same(Fw.CalendarDelegates.GetValue(carl.ID), listed.Grantor)
        Assert.Equal(New Object() {bob, dave, eve, OwnContact(ann)}.OrderBy(Function(c) c.ID), Items(listed.Regarding).OrderBy(Function(c) c.ID))
        Assert.True(listed.IsTimeless)
        Assert.Same(Fw.CalendarDelegates.GetValue(ann.ID), unknown.Grantor)
        Assert.Equal(New Object() {dave}, Items(unknown.Regarding))
        Assert.Equal(New Object() {OwnContact(carl)}, Items(alone.Regarding))
        Assert.Equal({True, False}, {listed.IsPrivate, alone.IsPrivate})
    End Sub

    <Fact>
    Public Sub CreateActivityTakesTheSessionAndAssignedUsersGrantors()
        Dim ann = Fw.CurrentUser
        Fw.CalendarDelegates.Grant(ann)

        ' With a session user named, EnteredBy is that user's ID and no grantor is set even though
        ' Carl is the assigned user; Regarding gets Ann's own contact.
        Dim onBehalf = CreateActivity(Nothing, Nothing, Nothing, Start, Start, Nothing, 0, assignedSessionUser:="Ann Lee", assignedUser:="Carl Jones")
        ' Passing the user object through newUser instead leaves EnteredBy empty and takes Ann's
        ' delegate entry as grantor.
        Dim given = CreateActivity(Nothing, Nothing, Nothing, Start, Start, Nothing, 0, assignedSessionUser:="Ann Lee", newUser:=ann)

        Assert.Equal(New Object() {ann.ID, Nothing, OwnContact(ann)}, {onBehalf.EnteredBy, onBehalf.Grantor, Items(onBehalf.Regarding).Single()})
        Assert.Equal(New Object() {Nothing, Fw.CalendarDelegates.GetValue(ann.ID)}, {given.EnteredBy, given.Grantor})
    End Sub

    <Fact>
    Public Sub BuildActivityReturnsTheSavedActivityWithItsFile()
        Dim name = "report" & Guid.NewGuid().ToString("N")
        IO.File.WriteAllBytes(Path.Combine(Folder, "plan.txt"), {4, 5})
        ' The second file goes under Folder/docs, which the transfer helper's host root makes
        ' reachable as /docs/.
        IO.File.WriteAllBytes(Path.Combine(Directory.CreateDirectory(Path.Combine(Folder, "docs")).FullName, name & ".pdf"), {7})
        Try
            ' A full local path is read directly, and the display name and bytes come from that
            ' file.
            Dim built = BuildActivity(Nothing, Nothing, Nothing, Start, Start.AddHours(1), Nothing, 0, False, attachmentFile:=Path.Combine(Folder, "plan.txt"))
            ' A path starting with a slash is fetched through the transfer helper relative to
            ' Folder; the copy is named with a leading hyphen and left in the system temp folder,
            ' hence the Finally block.
            Dim fetched = BuildActivity(Nothing, Nothing, Nothing, Start, Start, Nothing, 0, False, attachmentFile:="/docs/" & name & ".pdf")

            ' Each call returns the activity it saved, equal to what the store gives back.
            Assert.Equal({built, fetched}, Stored())
            Assert.Equal(New Object() {"plan.txt", New Byte() {4, 5}, "-" & name, New Byte() {7}}, {built.Attachment.DisplayName, built.Attachment.Content, fetched.Attachment.DisplayName, fetched.Attachment.Content})
        Finally
            IO.File.Delete(Path.GetTempPath() & "-" & name)
        End Try
    End Sub

    ''' <summary>
    ''' Saves a timeless activity of the given type from day to day plus days, optionally marked
    ''' cleared, so range tests can place activities on whole days.
    ''' </summary>
    Private Function Timeless(type As Object, day As Date, days As Integer, Optional cleared As Boolean = False) As Activity
        Dim template = Fw.Activities.CreateActivityTemplate(type, day, day.AddDays(days), Fw.CurrentUser.ID)
        template.IsTimeless = True
        template.IsCleared = cleared
        ' Update saves the template; without it the activity would not be stored.
        template.Update()
        Return template
    End Function

    <Fact>
    Public Sub GetActivitiesInRangeGivesTheOverlappingOnesByStart()
        ' The range is 3 to 5 March. The activities on 1 to 2 March and on 6 March fall outside,
        ' one ending on the 3rd and one starting on the 5th touch an edge and count, and the
        ' cleared one on the 4th is still returned.
        Dim day As New Date(2026, 3, 3)
        Timeless(Meeting(), day.AddDays(-2), 1)
        Dim atEnd = Timeless(Meeting(), day.AddDays(2), 1)
        Dim cleared = Timeless(Meeting(), day.AddDays(1), 0, cleared:=True)
        Dim aCall = Timeless(Fw.Activities.GetActivityType(StandardActivityType.Call), day, 0)
        Dim atStart = Timeless(Meeting(), day.AddDays(-1), 1)
        Timeless(Meeting(), day.AddDays(3), 0)

        ' Results come sorted by start: 2, 3, 4, then 5 March.
        Assert.Equal({atStart, aCall, cleared, atEnd}, GetActivitiesInRange(day, day.AddDays(2)))
        ' The extra field and value arrays filter on activity type, so the Call on the 3rd drops
        ' out.
        Assert.Equal({atStart, cleared, atEnd}, GetActivitiesInRange(day, day.AddDays(2), {ActivityField.ActivityType}, {New Object() {Meeting()}}))
    End Sub

End Class
