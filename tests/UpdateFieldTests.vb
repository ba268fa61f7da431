''' <summary>
''' Exercises ActivityFactory's field updates, value conversion, history logging, record access and
''' catalogue formatting against a fresh ActFramework session per test, whose database is a randomly
''' named catalog on the fixture's shared SQL server. The Sql helper reads and seeds that same
''' catalog directly, so tests can check rows ActivityFactory wrote or prepare lookup tables it
''' reads. Field must register a descriptor on the session before a record's field is assigned or
''' updated. The catalogue test sets the shared ActivityFactory.EntryList and resets it to Nothing
''' in Finally, so other tests never see its entries.
''' </summary>
Public Class UpdateFieldTests
    Implements IClassFixture(Of SqlServerFixture)

    ''' <summary>
    ''' Shared by every test in the class, because xUnit creates one fixture per class and passes
    ''' that same instance to each test's constructor.
    ''' </summary>
    Private ReadOnly _server As Stubs.SqlServerStandIn
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts its own session here rather
    ''' than sharing one.
    ''' </summary>
    Private ReadOnly _framework As ActFramework = ActivityTests.StartSession()

    Public Sub New(ByVal fixture As SqlServerFixture)
        ' The Guid in "N" form is 32 hex digits with no hyphens, and the "u" prefix makes the
        ' catalog name start with a letter, so each test gets a distinct, valid database name.
        _server = fixture.Server
        ' The host's database: this test's own database on the SQL Server stand-in.
        _framework.Database.ConnectionString = New SqlConnectionStringBuilder With {.DataSource = _server.DataSource,
            .InitialCatalog = "u" & Guid.NewGuid().ToString("N"), .UserID = "sa", .Password = "pw"}.ConnectionString
    End Sub

    ' Runs SQL on the host's database with the values as @p0, @p1, ...; gives the first value.
    Private Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        ' Each call opens and disposes its own connection, so nothing is held open between calls
        ' and the connection string in force at call time is the one used.
        Using c As New SqlConnection(_framework.Database.ConnectionString), command As New SqlCommand(text, c)
            c.Open()
            For i As Integer = 0 To values.Length - 1
                ' Parameters are named by position, so values(0) binds to @p0 and values(1) to
                ' @p1; the SQL text must use exactly these names.
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            ' ExecuteScalar gives the first column of the first row, or Nothing when there is
            ' none, so INSERT and CREATE calls return Nothing and callers ignore it.
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Function Field(ByVal type As Act.Framework.Database.RecordType, ByVal name As String, ByVal dataType As Act.Framework.Database.FieldDataType) As Act.Framework.Database.FieldDescriptor
        Dim descriptor As Act.Framework.Database.FieldDescriptor
        ' Opportunity and Activity have no dedicated descriptor class here and fall to the Else
        ' branch, which uses the record type's name as the table name.
        Select Case type
            Case Act.Framework.Database.RecordType.Contact : descriptor = New Act.Framework.Contacts.ContactFieldDescriptor(name, dataType)
            Case Act.Framework.Database.RecordType.Company : descriptor = New Act.Framework.Companies.CompanyFieldDescriptor(name, dataType)
            Case Act.Framework.Database.RecordType.Group : descriptor = New Act.Framework.Groups.GroupFieldDescriptor(name, dataType)
            Case Act.Framework.Database.RecordType.Note : descriptor = New Act.Framework.Notes.NoteFieldDescriptor(name, dataType)
            Case Act.Framework.Database.RecordType.History : descriptor = New Act.Framework.Histories.HistoryFieldDescriptor(name, dataType)
            Case Else : descriptor = New Act.Framework.MutableEntities.MutableEntityFieldDescriptor(name, type.ToString(), dataType)
        End Select
        ' Registration is what lets the records' Fields indexer accept the name afterwards; the
        ' descriptor is also returned for callers that need it.
        _framework.Fields.Add(type, descriptor)
        Return descriptor
    End Function

    Private Function NewOpportunity() As Act.Framework.Opportunities.Opportunity
        ' Every opportunity is made the same way: "Deal", Open, no process argument, today's date.
        Return _framework.Opportunities.Add("Deal", Act.Framework.Opportunities.OpportunityStatus.Open, Nothing, Date.Today, False)
    End Function

    <Fact>
    Public Sub UpdateFieldClearsTheFieldOfEachRecordKind()
        Dim records As New Dictionary(Of Act.Framework.Database.RecordType, Act.Framework.MutableEntities.MutableEntity) From {
            {Act.Framework.Database.RecordType.Contact, _framework.Contacts.Add("Bob Smith")},
            {Act.Framework.Database.RecordType.Company, _framework.Companies.Add("Acme")},
            {Act.Framework.Database.RecordType.Group, _framework.Groups.Add("Team")},
            {Act.Framework.Database.RecordType.Note, New Act.Framework.Notes.Note()},
            {Act.Framework.Database.RecordType.History, New Act.Framework.Histories.History()},
            {Act.Framework.Database.RecordType.Opportunity, NewOpportunity()},
            {Act.Framework.Database.RecordType.Activity, New Activity()}}
        ' Each kind gets its own "Budget" currency field, so the loop checks the same clearing
        ' rule once per record type.
        For Each kind In records
            Field(kind.Key, "Budget", Act.Framework.Database.FieldDataType.Currency)
            kind.Value.Fields("Budget") = 5D
            ' An empty string for a Currency field ends as Nothing rather than as zero, as the
            ' next assertion requires.
            ActivityFactory.UpdateField(kind.Value, "Budget", "")
            Assert.Null(kind.Value.Fields("Budget"))
        Next

        ' Notes names the fixed Note field; DBNull is written as "", which clears a text field with "".
        Dim bob As Act.Framework.Contacts.Contact = records(Act.Framework.Database.RecordType.Contact)
        ' The field is registered as "Note" while the updates below pass "Notes".
        Field(Act.Framework.Database.RecordType.Contact, "Note", Act.Framework.Database.FieldDataType.Text)
        bob.Fields("Note") = "old"
        ActivityFactory.UpdateField(bob, "Notes", DBNull.Value)
        Assert.Equal(CObj(""), bob.Fields("Note"))
        ' With pvwIgnoreNull a null value leaves the field as it is.
        bob.Fields("Note") = "kept"
        ' The same DBNull that blanked the field above now changes nothing.
        ActivityFactory.UpdateField(bob, "Notes", DBNull.Value, pvwIgnoreNull:=True)
        Assert.Equal(CObj("kept"), bob.Fields("Note"))
    End Sub

    <Fact>
    Public Sub UpdateFieldFailureReachesTheCallerWithItsStageUnlessSuppressed()
        Dim bob As Act.Framework.Contacts.Contact = _framework.Contacts.Add("Bob Smith")
        Field(Act.Framework.Database.RecordType.Contact, "Budget", Act.Framework.Database.FieldDataType.Currency)
        ' The starting value 5D is what the assertion after the suppressed call expects to find
        ' untouched.
        bob.Fields("Budget") = 5D
        ' A value is loaded only after reading the descriptor's properties whose names are hidden
        ' strings: with their blank names the load fails, and the record keeps its value.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() ActivityFactory.UpdateField(bob, "Budget", 12.5, pvwNoExecute:=True))
        ' The message begins with "UpdateField", then the stage text, so a caller can tell from
        ' the message where the update failed.
        Assert.StartsWith("UpdateField : SetFieldAction End Nothing Capable : ", ex.Message)
        ' With suppression the same failure raises nothing, and the assertion shows the record
        ' still holds 5D.
        ActivityFactory.UpdateField(bob, "Budget", 12.5, pvwSuppressException:=True, pvwNoExecute:=True)
        Assert.Equal(CObj(5D), bob.Fields("Budget"))

        ' With no connection string, the LogActivity path fails at its database step, and the
        ' message then carries the field name after the stage text.
        _framework.Database.ConnectionString = Nothing
        ex = Assert.ThrowsAny(Of Exception)(Sub() ActivityFactory.UpdateField(bob, "LogActivity", Date.Now))
        Assert.StartsWith("UpdateField : SetFieldAction o : LogActivity : ", ex.Message)
        ' No assertion follows: the test passes only if no exception escapes when suppression is
        ' on.
        ActivityFactory.UpdateField(bob, "LogActivity", Date.Now, pvwSuppressException:=True)
    End Sub

    Private Shared Function Convert(ByVal type As Act.Framework.Database.FieldDataType, ByVal value As Object, Optional ByVal table As String = "Contact", Optional ByVal name As String = "F") As Object
        ' Defaults to the Contact table and a field named "F", so only the data type decides the
        ' rule unless a table and name are given.
        Return ActivityFactory.ConvertValue(New Act.Framework.MutableEntities.MutableEntityFieldDescriptor(name, table, type), value)
    End Function

    <Fact>
    Public Sub ConvertValueFollowsEachFieldTypeRule()
        ' "yes" gives False while "True" gives True, so only text that parses as a Boolean yields
        ' True.
        Assert.Equal(False, Convert(Act.Framework.Database.FieldDataType.Boolean, "yes"))
        Assert.Equal(True, Convert(Act.Framework.Database.FieldDataType.Boolean, "True"))
        Assert.Equal(New Date(2026, 3, 2, 9, 0, 0), Convert(Act.Framework.Database.FieldDataType.DateAndTime, "2026-03-02 09:00"))
        ' A DateAndTime value on 1900-01-01 becomes Nothing even with a time, whereas AnnualEvent
        ' keeps the same day.
        Assert.Null(Convert(Act.Framework.Database.FieldDataType.DateAndTime, "1900-01-01 14:30"))
        Assert.Null(Convert(Act.Framework.Database.FieldDataType.DateOnly, "2201-05-01"))
        ' Text that is no time at all becomes Nothing rather than raising, as does Nothing itself
        ' on the next line.
        Assert.Null(Convert(Act.Framework.Database.FieldDataType.TimeOnly, "later"))
        Assert.Null(Convert(Act.Framework.Database.FieldDataType.DateAndTime, Nothing))
        Assert.Equal(New Date(1900, 1, 1), Convert(Act.Framework.Database.FieldDataType.AnnualEvent, "1900-01-01"))
        Assert.Null(Convert(Act.Framework.Database.FieldDataType.Currency, "abc"))
        ' The integer 3 comes back as Decimal 3D, so the numeric type is changed, not just passed
        ' through.
        Assert.Equal(CObj(3D), Convert(Act.Framework.Database.FieldDataType.Decimal, 3))
        ' A Phone field turns the number 5 into the text "5".
        Assert.Equal("5", Convert(Act.Framework.Database.FieldDataType.Phone, 5))
        Assert.Null(Convert(Act.Framework.Database.FieldDataType.Text, ""))
        Assert.Null(Convert(Act.Framework.Database.FieldDataType.Enumeration, DBNull.Value))
        Assert.Equal("Male", Convert(Act.Framework.Database.FieldDataType.Enumeration, "Male", "Contact", "Gender"))
        ' Status on the Opportunity table maps the name "Won" to the enum member; an unknown name
        ' gives Nothing, yet on the Contact table the same field name keeps "Maybe" as plain text.
        Assert.Equal(CObj(Act.Framework.Opportunities.OpportunityStatus.Won), Convert(Act.Framework.Database.FieldDataType.List, "Won", "Opportunity", "Status"))
        Assert.Null(Convert(Act.Framework.Database.FieldDataType.List, "Maybe", "Opportunity", "Status"))
        Assert.Equal("Maybe", Convert(Act.Framework.Database.FieldDataType.List, "Maybe", "Contact", "Status"))
    End Sub

    <Fact>
    Public Sub ActionDescSetsTheOwnerOfEachRecordKind()
        Dim owner As Act.Framework.Users.User = _framework.CurrentUser
        ' Activity is absent from this list, so the ActionDesc rule is checked for six record
        ' kinds only.
        For Each record As Act.Framework.MutableEntities.MutableEntity In New Act.Framework.MutableEntities.MutableEntity() {
                _framework.Contacts.Add("Bob Smith"), _framework.Companies.Add("Acme"), _framework.Groups.Add("Team"),
                New Act.Framework.Notes.Note(), New Act.Framework.Histories.History(), NewOpportunity()}
            ' Passing the User object as the value is what sets Owner; the assertion requires the
            ' very same instance.
            ActivityFactory.UpdateField(record, "ActionDesc", owner)
            Assert.Same(owner, record.Owner)
        Next
    End Sub

    <Fact>
    Public Sub LogCommandsComposeTheNameTextOnTheContact()
        Dim bob As Act.Framework.Contacts.Contact = _framework.Contacts.Add("John Smith")
        bob.FirstName = "John"
        bob.LastName = "Smith"
        ' Company holds the full name text that the log commands below rewrite.
        bob.Company = "Dr John Smith Jr"
        ActivityFactory.UpdateField(bob, "LogActivityWithContact", "A")
        ActivityFactory.UpdateField(bob, "LogActivityWithContactAll", "B")
        ' Worked through: WithContact puts "A" in place of the first name "John", giving "Dr A
        ' Smith Jr"; WithContactAll puts "B" in place of the last name "Smith", giving "Dr John B
        ' Jr"; histories are read in the order they were logged.
        Assert.Equal({"Dr A Smith Jr", "Dr John B Jr"}, bob.Histories.Select(Function(h) h.Regarding).ToArray())

        ' The user name "Ann" set here is the middle part of the text composed by the next two
        ' calls.
        ActivityFactory.UpdateField(bob, "LogUser", "Ann")
        ActivityFactory.UpdateField(bob, "LogActivityWithContactA_C", "after")
        ActivityFactory.UpdateField(bob, "LogActivityWithContactC_A", "before")
        ' A_C appends its value after the user name and C_A puts its value before it, leaving
        ' Company as "before Ann after".
        Assert.Equal("before Ann after", bob.Company)
    End Sub

    <Fact>
    Public Sub LogStageCommandsSetTheStageByProcessAndStageName()
        Dim sales As New Act.Framework.Opportunities.Process With {.Name = "Sales"}
        Dim lead = sales.AddStage("Lead"), won = sales.AddStage("Won")
        Dim other As New Act.Framework.Opportunities.Process With {.Name = "Other"}
        other.AddStage("Won")
        ' Other is listed first and also has a "Won" stage, so the later lookup must not take the
        ' first name match across processes.
        _framework.Opportunities.Processes.AddRange({other, sales})
        Dim deal As Act.Framework.Opportunities.Opportunity = NewOpportunity()

        ' Before version 12 the stage is set through the call form, from 12 on as a property.
        ActivityFactory.UpdateField(deal, "LogStageFromOpportunityProperty", "SALES")
        ' "SALES" matches the process name without regard to case and sets that process's first
        ' stage, Lead.
        Assert.Same(lead, deal.Stage)
        _framework.CTIVersion = "12.0"
        ActivityFactory.UpdateField(deal, "LogStageFromEventDynamicProperty", "won")
        ' "won" lands on Sales's Won stage, not Other's, although Other comes first in the list.
        Assert.Same(won, deal.Stage)
        ' "None" clears the stage to Nothing instead of looking up a stage.
        ActivityFactory.UpdateField(deal, "LogStageFromOpportunityProperty", "None")
        Assert.Null(deal.Stage)
    End Sub

    <Fact>
    Public Sub ApplyRecordAccessStoresNothingWhileTheManagersMethodNamesAreHidden()
        Dim ann As New Act.Framework.Contacts.Accessor With {.Name = "Ann"}, bob As New Act.Framework.Contacts.Accessor With {.Name = "Bob"}
        _framework.Contacts.Accessors.AddRange({ann, bob})
        Dim limited As Act.Framework.Contacts.Contact = _framework.Contacts.Add("Cy Lee")
        limited.AccessType = Act.Framework.Contacts.AccessType.Limited
        limited.Accessors.Add(ann)
        ' Which manager method reads and stores a record's list, and which record kinds have one, are
        ' hidden strings: with their blank names no list is read or stored, and the record is not saved.
        ActivityFactory.ApplyRecordAccess(New Object() {" bob "}, limited)
        ActivityFactory.ApplyRecordAccess(New Object() {"Bob"}, limited, addAccess:=True)
        ' After both calls the list still holds only Ann, in the same order.
        Assert.Equal({ann}, limited.Accessors.ToArray())
    End Sub

    <Fact>
    Public Sub LogActivityCommandsWriteHistoryRowsOfEachRecordKind()
        Dim call_ As Guid = Guid.NewGuid()
        ' The description contains an apostrophe, so the later lookup by this text must cope with
        ' a quote character.
        Sql("INSERT INTO HistoryTypes (_HstTypUId, _Description) VALUES (@p0, @p1)", call_, "Bob's call")
        Dim records As New Dictionary(Of String, Act.Framework.MutableEntities.MutableEntity) From {
            {"_ContactUID", _framework.Contacts.Add("Bob Smith")}, {"_GroupUID", _framework.Groups.Add("Team")},
            {"_CompanyUID", _framework.Companies.Add("Acme")}, {"_OpportunityUID", NewOpportunity()}}
        ' The caller's culture is kept here and put back after each LogActivity call, so only that
        ' call runs under en-GB.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        For Each kind In records
            ' The date reaches the server as the same date under a day-first culture.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
            ' The time 09:30:45 is sent, and the row read back holds 09:30:00, so the seconds are
            ' dropped.
            ActivityFactory.UpdateField(kind.Value, "LogActivity", New Date(2026, 3, 13, 9, 30, 45))
            Threading.Thread.CurrentThread.CurrentCulture = culture
            ActivityFactory.UpdateField(kind.Value, "LogActivityWithResult", "Bob's call")
            ' "Unknown" matches no history type and adds no row, which is why the count below is
            ' two, not three.
            ActivityFactory.UpdateField(kind.Value, "LogActivityWithResult", "Unknown")
            ' Both sides are upper-cased, because the ID column's text case may differ from
            ' Guid.ToString, which gives lower case.
            Dim rows As String = "FROM _History WHERE upper(" & kind.Key & ") = @p0"
            ' The two rows are the dated LogActivity row and the typed row for "Bob's call".
            Assert.Equal(2L, CLng(Sql("SELECT count(*) " & rows, kind.Value.ID.ToString().ToUpper())))
            Assert.Equal(New Date(2026, 3, 13, 9, 30, 0), CDate(Sql("SELECT _Date " & rows & " AND _HstTypUId IS NULL", kind.Value.ID.ToString().ToUpper())))
            ' The typed row carries the history type's ID and no date, the reverse of the
            ' LogActivity row.
            Assert.Equal(call_.ToString().ToUpper(), CStr(Sql("SELECT upper(_HstTypUId) " & rows & " AND _Date IS NULL", kind.Value.ID.ToString().ToUpper())))
        Next
    End Sub

    Private Class Wrapped(Of T)
        ''' <summary>
        ''' FormatFieldValue is given this wrapper and reads the code from its public Value field.
        ''' </summary>
        Public Value As T
    End Class

    <Fact>
    Public Sub FormatFieldValueLooksUpTheCataloguedValueText()
        ' The Deployment column is what a catalogue entry's IPv4Address matches below, so "dep"
        ' ties the Color entry to this row.
        Sql("INSERT INTO BNTable (lCodeName, lName, lCodeSpace, lBNTableName, Deployment) VALUES ('Colors', 'ColorNames', 'cs', 'system.string Translations', 'dep')")
        ' lName and lCodeName name the table and columns as schema.table.column, here the label
        ' and code columns of ColorText.
        Sql("INSERT INTO BNItem (iCodeSpace, iTableName, lName, lCodeName) VALUES ('cs', 'ColorNames', 'dbo.ColorText.Label', 'dbo.ColorText.Code')")
        Sql("CREATE TABLE ColorText (Code nvarchar(10), Label nvarchar(50))")
        ' Code "B" has an empty label, used by the List(Of Color) case below.
        Sql("INSERT INTO ColorText (Code, Label) VALUES ('R', 'Red'), ('B', '')")
        ' With a type (lType), the linked table is matched on its column value and the type column.
        Sql("INSERT INTO BNTable (lCodeName, lName, lCodeSpace, lBNTableName, Deployment) VALUES ('Tints', 'TintNames', 'ts', 'system.string Translations', 'typed')")
        Sql("INSERT INTO BNItem (iCodeSpace, iTableName, lName, lType, iCodeName) VALUES ('ts', 'TintNames', 'dbo.Colours.name', 'paint', 'dbo.Colours.kind')")
        Sql("CREATE TABLE Colours (value nvarchar(10), name nvarchar(50), kind nvarchar(10))")
        Sql("INSERT INTO Colours (value, name, kind) VALUES ('R', 'Red', 'paint')")
        ' Without a BNItem row, the code table itself is matched on its column value.
        Sql("INSERT INTO BNTable (lCodeName, lName, lCodeSpace, lBNTableName, Deployment) VALUES ('Shapes', 'name', 'ss', 'system.string Translations', 'plain')")
        Sql("CREATE TABLE Shapes (value nvarchar(10), name nvarchar(50))")
        Sql("INSERT INTO Shapes (value, name) VALUES ('T', 'Triangle')")
        ' One Text descriptor serves the three plain entries, so they differ only in which
        ' catalogue row they reach.
        Dim text As New Act.Framework.Contacts.ContactFieldDescriptor("Color", Act.Framework.Database.FieldDataType.Text)
        ActivityFactory.EntryList = New EntryCatalog.CatalogEntry() {New EntryCatalog.CatalogEntry("Color", Nothing) With {.IPv4Address = "dep", .Field = text},
            New EntryCatalog.CatalogEntry("Tint", Nothing) With {.IPv4Address = "typed", .Field = text},
            New EntryCatalog.CatalogEntry("Shape", Nothing) With {.IPv4Address = "plain", .Field = text},
            New EntryCatalog.CatalogEntry("List(Of Color)", Nothing) With {.IPv4Address = "dep", .Field = New Act.Framework.Contacts.ContactFieldDescriptor("Due", CType(12, Act.Framework.Database.FieldDataType))}}
        Try
            Assert.Equal("Red", ActivityFactory.FormatFieldValue(New Wrapped(Of String) With {.Value = "R"}, "Color"))
            Assert.Equal("Red", ActivityFactory.FormatFieldValue(New Wrapped(Of String) With {.Value = "R"}, "Tint"))
            Assert.Equal("Triangle", ActivityFactory.FormatFieldValue(New Wrapped(Of String) With {.Value = "T"}, "Shape"))
            ' Code "G" has no row in ColorText and comes back as "", not Nothing.
            Assert.Equal("", ActivityFactory.FormatFieldValue(New Wrapped(Of String) With {.Value = "G"}, "Color"))
            ' An empty text in a list gives the placeholder date, which types 10 to 13 show as blank.
            Assert.Equal("", ActivityFactory.FormatFieldValue(New Wrapped(Of String) With {.Value = "B"}, "List(Of Color)"))
            ' "Size" names no entry in EntryList, and that gives Nothing rather than "".
            Assert.Null(ActivityFactory.FormatFieldValue(New Wrapped(Of String) With {.Value = "R"}, "Size"))
        Finally
            ' EntryList is shared state, so it is cleared even when an assertion fails.
            ActivityFactory.EntryList = Nothing
        End Try
    End Sub

End Class
