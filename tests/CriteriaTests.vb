''' <summary>
''' Tests how ActivityFactory turns parallel arrays of keys and values plus four byte arrays
''' (joining operator, comparison operator, opening and closing brackets) into lookup criteria, and
''' runs them over contacts, companies and groups. Each test first builds a session with its own
''' fields and records, which also sets SortField. Sorted reads that field, so it only works after a
''' session builder has run. The ActivityFactory calls take no session argument and work against the
''' session just started. Results are compared by reading one field of each record as a string
''' through Names.
''' </summary>
Public Class CriteriaTests

    ''' <summary>
    ''' Builds the byte arrays, one entry per key, kept in step with the keys array.
    ''' </summary>
    Private Shared Function B(ByVal ParamArray values As Byte()) As Byte()
        Return values
    End Function

    Private Shared Function Names(ByVal list As IEnumerable, ByVal field As String) As String()
        ' Cast expects every result to be a MutableEntity, and the named field must exist on each.
        Return list.Cast(Of MutableEntities.MutableEntity)().Select(Function(r) CStr(r.Fields(field))).ToArray()
    End Function

    ' Descending by the session's sort field.
    Private Function Sorted() As Global.Act.Shared.Collections.SortCriteria()
        Return {New Global.Act.Shared.Collections.SortCriteria(SortField, System.ComponentModel.ListSortDirection.Descending)}
    End Function

    ''' <summary>
    ''' Session fills this in row order, so People(0) is Bob and People(1) is Cy.
    ''' </summary>
    Private ReadOnly People As New List(Of Contacts.Contact)
    Private SortField As Database.FieldDescriptor

    ' A session with contacts: region and level (fields that GetCriteriaColumns offers), yes/no and
    ' date fields; Ann Lee, the user, has no values.
    Private Function Session() As ActFramework
        Dim framework As ActFramework = ActivityTests.StartSession()
        SortField = New Contacts.ContactFieldDescriptor("BinderKey_Region", Database.FieldDataType.Character)
        framework.Fields.Add(Database.RecordType.Contact, SortField)
        framework.Fields.Add(Database.RecordType.Contact, New Contacts.ContactFieldDescriptor("DatabaseCustomisation_Level", Database.FieldDataType.Character))
        framework.Fields.Add(Database.RecordType.Contact, New Contacts.ContactFieldDescriptor("Active", Database.FieldDataType.Boolean))
        framework.Fields.Add(Database.RecordType.Contact, New Contacts.ContactFieldDescriptor("Birthday", Database.FieldDataType.DateOnly))
        ' Four contacts besides the logged-on user: only Bob has Active and Birthday set, South
        ' holds Cy and Dee, and Dee alone is Silver.
        For Each row As Object() In {New Object() {"Bob", "North", "Gold", True, New Date(1990, 5, 1)}, New Object() {"Cy", "South", "Gold", False, Nothing},
                                     New Object() {"Dee", "South", "Silver", Nothing, Nothing}, New Object() {"Eve", "West", "Gold", Nothing, Nothing}}
            Dim contact As Contacts.Contact = framework.Contacts.Add(CStr(row(0)))
            contact.Fields("BinderKey_Region") = row(1)
            contact.Fields("DatabaseCustomisation_Level") = row(2)
            contact.Fields("Active") = row(3)
            contact.Fields("Birthday") = row(4)
            People.Add(contact)
        Next
        Return framework
    End Function

    <Fact>
    Public Sub FindContactFindsTheContactsWhoseFieldMatches()
        Session()
        ' Only the two South contacts match, with Cy before Dee.
        Assert.Equal({"Cy", "Dee"}, Names(ActivityFactory.FindContact("BinderKey_Region", "South"), "FullName"))
    End Sub

    <Fact>
    Public Sub FindContactComparesYesNoAndDateFieldsAndSearchesEmptyOrNot()
        ' Bob's birthday is repeated in a BinderKey_ field for the FindContacts call below, which
        ' resolves keys through the criteria columns.
        Session().Fields.Add(Database.RecordType.Contact, New Contacts.ContactFieldDescriptor("BinderKey_Born", Database.FieldDataType.DateOnly))
        People(0).Fields("BinderKey_Born") = New Date(1990, 5, 1)
        Assert.Equal({"Bob"}, Names(ActivityFactory.FindContact("Active", True), "FullName"))
        ' The text False matches Cy's stored false and also every contact with no value, Ann Lee
        ' included.
        Assert.Equal({"Ann Lee", "Cy", "Dee", "Eve"}, Names(ActivityFactory.FindContact("Active", "False"), "FullName"))
        Assert.Equal({"Bob"}, Names(ActivityFactory.FindContact("Birthday", New Date(1990, 5, 1)), "FullName"))
        ' An empty date is neither before nor after a date.
        Assert.Equal({"Bob"}, Names(ActivityFactory.FindContact("Birthday", New Date(2019, 1, 1), Lookups.OperatorEnum.LessThan), "FullName"))
        ' Operator code 4 on the copied date gives the same answer as LessThan above: only Bob,
        ' born in 1990.
        Assert.Equal({"Bob"}, Names(ActivityFactory.FindContacts(New Object() {"BinderKey_Born"}, New Object() {New Date(2019, 1, 1)}, B(0), B(4), B(0), B(0)), "FullName"))
        ' Operator value 100 finds the contacts with no birthday; 101 finds the one that has one.
        Assert.Equal({"Ann Lee", "Cy", "Dee", "Eve"}, Names(ActivityFactory.FindContact("Birthday", Nothing, CType(100, Lookups.OperatorEnum)), "FullName"))
        Assert.Equal({"Bob"}, Names(ActivityFactory.FindContact("Birthday", Nothing, CType(101, Lookups.OperatorEnum)), "FullName"))
    End Sub

    <Fact>
    Public Sub FindContactsJoinsTheCriteriaOfTheArrays()
        Session()
        ' The key Van_BinderKey Region resolves to the BinderKey_Region column; with joining
        ' operators of 0 both criteria must hold, leaving only Cy (South and Gold).
        Dim found = ActivityFactory.FindContacts(New Object() {"Van_BinderKey Region", "DatabaseCustomisation_Level"}, New Object() {"South", "Gold"}, B(0, 0), B(0, 0), B(0, 0), B(0, 0))
        Assert.Equal({"Cy"}, Names(found, "FullName"))
    End Sub

    <Fact>
    Public Sub FindContactsEvaluatesBracketsDropsUnknownKeysAndSorts()
        Session()
        ' (North Or South) And Silver; without brackets And would bind first and find Bob too.
        Dim found = ActivityFactory.FindContacts(New Object() {"BinderKey_Region", "BinderKey_Region", "DatabaseCustomisation_Level"}, New Object() {"North", "South", "Silver"}, B(1, 0, 0), B(0, 0, 0), B(1, 0, 0), B(0, 1, 0))
        Assert.Equal({"Dee"}, Names(found, "FullName"))
        ' A key that no criteria column matches leaves its criterion out (it doesn't take the
        ' column of the key before).
        Dim keys As Object() = {"DatabaseCustomisation_Level", "NoSuchField"}
        ' Only the Gold criterion remains and matches Bob, Cy and Eve.
        Assert.Equal({"Bob", "Cy", "Eve"}, Names(ActivityFactory.FindContacts(keys, New Object() {"Gold", "x"}, B(0, 0), B(0, 0), B(0, 0), B(0, 0)), "FullName"))
        ' Sorted descending by region gives West, South, North.
        Assert.Equal({"Eve", "Cy", "Bob"}, Names(ActivityFactory.FindContacts(keys, New Object() {"Gold", "x"}, B(0, 0), B(0, 0), B(0, 0), B(0, 0), Sorted()), "FullName"))
        ' A value that reads "Unknown" is searched for like any other.
        Assert.Empty(Names(ActivityFactory.FindContacts(New Object() {"BinderKey_Region"}, New Object() {"Unknown"}, B(0), B(0), B(0), B(0)), "FullName"))
    End Sub

    <Fact>
    Public Sub FindContactsLooksASingleBlankKeyUpByIdAndGivesNothingForABlankKeyAmongOthers()
        Session()
        ' A lone blank key takes its value as a contact ID string.
        Assert.Equal({"Cy"}, Names(ActivityFactory.FindContacts(New Object() {""}, New Object() {People(1).ID.ToString()}, B(0), B(0), B(0), B(0)), "FullName"))
        ' A value that is not an ID gives Nothing, not an empty list.
        Assert.Null(ActivityFactory.FindContacts(New Object() {""}, New Object() {"no id"}, B(0), B(0), B(0), B(0)))
        ' A blank key next to another key gives Nothing for the whole search.
        Assert.Null(ActivityFactory.FindContacts(New Object() {"BinderKey_Region", ""}, New Object() {"South", "Gold"}, B(0, 0), B(0, 0), B(0, 0), B(0, 0)))
    End Sub

    ' Companies with a name and an industry of six characters.
    Private Function CompanySession() As ActFramework
        Dim framework As ActFramework = ActivityTests.StartSession()
        SortField = New Companies.CompanyFieldDescriptor("Name", Database.FieldDataType.Character)
        framework.Fields.Add(Database.RecordType.Company, SortField)
        ' The length of 6 is what longer operands below are cut to.
        framework.Fields.Add(Database.RecordType.Company, New Companies.CompanyFieldDescriptor("Industry", Database.FieldDataType.Character) With {.Length = 6})
        ' Dyn has no industry, which the blank-operand search relies on.
        For Each row As String() In {({"Acme", "Retail"}), ({"Bolt", "Retail"}), ({"Core", "Mining"}), ({"Dyn", Nothing})}
            framework.Companies.Add(row(0)).Fields("Industry") = row(1)
        Next
        Return framework
    End Function

    <Fact>
    Public Sub FindCompaniesFindsTheCompaniesThatMatch()
        CompanySession()
        ' Company.Industry resolves to the Industry column; sorted descending by name, Bolt comes
        ' before Acme.
        Dim found = ActivityFactory.FindCompanies(New Object() {"Company.Industry"}, New Object() {"Retail"}, B(0), B(0), B(0), B(0), Sorted())
        Assert.Equal({"Bolt", "Acme"}, Names(found, "Name"))
    End Sub

    <Fact>
    Public Sub FindCompaniesCutsOperandsAndSearchesNotEmptyForABlankOne()
        CompanySession()
        ' Retailers is cut to Retail, the column's length, before the search.
        Assert.Equal({"Bolt", "Acme"}, Names(ActivityFactory.FindCompanies(New Object() {"Industry"}, New Object() {"Retailers"}, B(0), B(0), B(0), B(0), Sorted()), "Name"))
        Dim operators As Byte() = B(0)
        ' A blank operand switches the search to companies whose industry is not empty, which is
        ' all but Dyn.
        Assert.Equal({"Core", "Bolt", "Acme"}, Names(ActivityFactory.FindCompanies(New Object() {"Industry"}, New Object() {""}, B(0), operators, B(0), B(0), Sorted()), "Name"))
        ' The caller's operators array is changed in place to 101, the same value that finds
        ' non-empty dates for contacts.
        Assert.Equal(B(101), operators)
        ' A blank key among others gives Nothing, as it does for contacts.
        Assert.Null(ActivityFactory.FindCompanies(New Object() {"Industry", ""}, New Object() {"Retail", "x"}, B(0, 0), B(0, 0), B(0, 0), B(0, 0), Sorted()))
    End Sub

    <Fact>
    Public Sub FindCompaniesShowsTheCriteriaOfAFailingSearch()
        CompanySession()
        Dim found As Object = "not set"
        ' With no sorts the default sort is by the field that the hidden company table text names:
        ' blank, so there is no field to sort by and the search fails.
        Dim text As String = TextOfMessageBox(Sub() found = ActivityFactory.FindCompanies(New Object() {"Company.Industry"}, New Object() {"Retail"}, B(1), B(2), B(0), B(0)))
        Assert.Null(found)
        ' The message shows the criterion's parts joined without separators, ending in key,
        ' operator and value.
        Assert.Contains("0Or00Company.IndustryContainsRetail", text)
    End Sub

    <Fact>
    Public Sub BuildCriteriaBuildsOneCriterionPerKey()
        Session()
        ' The first criterion joins with Or and opens a bracket, and the second compares with
        ' Contains and closes it; the date value is stored as its ToString text.
        Dim criteria As Lookups.Criteria() = ActivityFactory.BuildCriteria(New Object() {"Van_BinderKey Region", "DatabaseCustomisation_Level"}, New Object() {"South", New Date(2026, 3, 2)}, B(1, 1), B(0, 2), B(1, 0), B(0, 1))
        Assert.Equal({"BinderKey_Region", "DatabaseCustomisation_Level"}, criteria.Select(Function(c) c.Column.FieldDescriptor.Name).ToArray())
        Assert.Equal(New Object() {"South", New Date(2026, 3, 2).ToString()}, criteria.Select(Function(c) c.Value).ToArray())
        Assert.Equal({Lookups.LogicalOperator.Or, Lookups.LogicalOperator.And}, criteria.Select(Function(c) c.LogicalOperator).ToArray())
        Assert.Equal({Lookups.OperatorEnum.EqualTo, Lookups.OperatorEnum.Contains}, criteria.Select(Function(c) c.Operator).ToArray())
        Assert.Equal({1, 0}, criteria.Select(Function(c) c.OpenParens).ToArray())
        Assert.Equal({0, 1}, criteria.Select(Function(c) c.CloseParens).ToArray())
        ' An unknown key still yields a criterion, but with a Nothing column, which FindContacts
        ' then leaves out.
        Assert.Null(ActivityFactory.BuildCriteria(New Object() {"BinderKey_Region", "NoSuchField"}, New Object() {"South", "x"}, B(0, 0), B(0, 0), B(0, 0), B(0, 0))(1).Column)
        ' A whitespace-only key makes the whole result Nothing.
        Assert.Null(ActivityFactory.BuildCriteria(New Object() {"BinderKey_Region", " "}, New Object() {"South", "Gold"}, B(0, 0), B(0, 0), B(0, 0), B(0, 0)))
        Assert.Equal("Unknown", ActivityFactory.BuildCriteria(New Object() {"BinderKey_Region"}, New Object() {"Unknown"}, B(0), B(0), B(0), B(0))(0).Value)
    End Sub

    <Fact>
    Public Sub GetCriteriaColumnsOffersTheContactColumnsOfTheCustomisation()
        Dim framework As ActFramework = Session()
        ' A company field is added to show that only contact columns are offered; the contact
        ' fields Active and Birthday are left out as well.
        framework.Fields.Add(Database.RecordType.Company, New Companies.CompanyFieldDescriptor("BinderKey_Company", Database.FieldDataType.Character))
        Assert.Equal({"BinderKey_Region", "DatabaseCustomisation_Level"}, ActivityFactory.GetCriteriaColumns().Select(Function(c) c.FieldDescriptor.Name).ToArray())
    End Sub

    ' Groups Board, Sales and Staff, in that order.
    Private Function GroupSession() As ActFramework
        Dim framework As ActFramework = ActivityTests.StartSession()
        ' Names are five characters long, so "Staff members" is cut to Staff.
        SortField = New Groups.GroupFieldDescriptor("Name", Database.FieldDataType.Character) With {.Length = 5}
        framework.Fields.Add(Database.RecordType.Group, SortField)
        For Each group As String In {"Board", "Sales", "Staff"}
            framework.Groups.Add(group)
        Next
        Return framework
    End Function

    <Fact>
    Public Sub BuildGroupListFindsTheGroupsThatMatch()
        GroupSession()
        ' Group.Name resolves to the Name column.
        Assert.Equal({"Sales"}, Names(ActivityFactory.BuildGroupList(New Object() {"Group.Name"}, New Object() {"Sales"}, B(0), B(0), B(0), B(0)), "Name"))
    End Sub

    <Fact>
    Public Sub BuildGroupListSortsWhenGivenASortOrder()
        GroupSession()
        Dim keys As Object() = {"Group.Name", "Group.Name"}
        Dim values As Object() = {"Board", "Staff members"}
        ' The search is Board Or Staff; without sorts the groups come as Board, then Staff.
        Assert.Equal({"Board", "Staff"}, Names(ActivityFactory.BuildGroupList(keys, values, B(1, 0), B(0, 0), B(0, 0), B(0, 0)), "Name"))
        ' Sorting descending by name reverses them.
        Assert.Equal({"Staff", "Board"}, Names(ActivityFactory.BuildGroupList(keys, values, B(1, 0), B(0, 0), B(0, 0), B(0, 0), Sorted()), "Name"))
    End Sub

End Class
