Public Class OpportunityTests

    Private Shared Function AddProcess(framework As ActFramework, name As String, ParamArray stages As String()) As Opportunities.Process
        Dim process As New Opportunities.Process With {.Name = name}
        For Each stage As String In stages
            process.AddStage(stage)
        Next
        framework.Opportunities.Processes.Add(process)
        Return process
    End Function

    ' The import with its other values left out.
    Private Shared Function Import(process As String, stage As String, expectedClose As Date, Optional name As Object = "Deal", Optional probability As Object = "", Optional openDate As Date = Nothing, Optional contacts As Object = Nothing, Optional label As Object = Nothing, Optional products As Object() = Nothing, Optional quantities As Object() = Nothing, Optional customText As Object = Nothing, Optional currency As Object = Nothing, Optional groups As Object = Nothing, Optional companies As Object = Nothing) As Opportunities.Opportunity
        Return ActivityFactory.CreateOpportunity(contacts, groups, companies, name, 25, probability, openDate, expectedClose, Nothing, False, process, stage, 1500.0, products, Nothing, Nothing, quantities, Nothing, Nothing, Nothing, "ann", label, customText, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, currency, Nothing, Nothing)
    End Function

    <Fact>
    Public Sub CreateOpportunityImportSavesTheOpportunityAtTheNamedStage()
        Dim framework = ActivityTests.StartSession()
        AddProcess(framework, "Service", "Qualify")
        Dim sales = AddProcess(framework, "Sales", "Lead", "Qualify")
        Dim bob = framework.Contacts.Add("Bob Smith")
        Dim contacts = framework.Contacts.GetContactsByID(Nothing, {bob.ID})
        Dim opened = #2/1/2026#, closing = #4/30/2026#
        Dim team As New Groups.GroupList({framework.Groups.Add("Team")}), acme As New Companies.CompanyList({framework.Companies.Add("Acme")})

        Dim opp = Import("Sales", "Qualify", closing, name:="Roof repair", openDate:=opened, contacts:=contacts, label:="Label", groups:=team, companies:=acme)

        Assert.Equal(New Object() {opp}, framework.Opportunities.GetOpportunities(Nothing).ToArray())
        Assert.Equal("Roof repair", opp.Name)
        Assert.Same(sales.Stages(1), opp.Stage)
        Assert.Equal(opened, opp.OpenDate)
        Assert.Equal(closing, opp.EndDate)
        Assert.Same(contacts, opp.Contacts)
        Assert.Equal(New Object() {team, acme}, {opp.Groups, opp.Companies})
        Assert.Same(framework.CurrentUser, opp.Owner)
        Assert.Equal("Label", opp.Fields("Description"))
    End Sub

    <Fact>
    Public Sub CreateOpportunityImportFindsTheStageByNameOrTakesTheFirst()
        Dim framework = ActivityTests.StartSession()
        Dim first = AddProcess(framework, "Service", "Lead", "Won")
        Dim second = AddProcess(framework, "Sales", "Qualify", "Won")
        Dim closing = #4/30/2026#

        ' A stage name alone: any process; the last match wins when the process is not named.
        Assert.Same(second.Stages(1), Import(Nothing, "won", closing).Stage)
        ' A blank process name: the first match.
        Assert.Same(first.Stages(1), Import("", "won", closing).Stage)
        ' A process named but the stage not in it, or nothing named: the first stage of the first.
        Assert.Same(first.Stages(0), Import("Sales", "Lead", closing).Stage)
        Assert.Same(first.Stages(0), Import(Nothing, Nothing, closing).Stage)
    End Sub

    <Fact>
    Public Sub CreateOpportunityImportGivesNothingWithoutAProcess()
        Dim framework = ActivityTests.StartSession()
        Assert.Null(Import("Sales", "Lead", #4/30/2026#))
        Assert.Empty(framework.Opportunities.GetOpportunities(Nothing))
    End Sub

    <Fact>
    Public Sub CreateOpportunityImportRepairsDatesAndReadsTheStatusAndNameFromBlankTexts()
        Dim framework = ActivityTests.StartSession()
        AddProcess(framework, "Sales", "Lead")

        ' Dates before 1970 are missing: opened today, expected to close in 30 days.
        Dim early = Import("Sales", "Lead", New Date(1969, 12, 31), probability:="Closed - Won", openDate:=New Date(1960, 1, 1))
        Assert.Equal(Date.Today, early.OpenDate)
        Assert.Equal(Date.Today.AddDays(30), early.EndDate)
        ' The unset actual close: Add takes Date.MaxValue, the later write the cleared value.
        Assert.Equal(Date.MinValue, early.ActualCloseDate)
        ' The status texts are hidden (blank): the first matches any text, Open.
        Assert.Equal(Opportunities.OpportunityStatus.Open, early.Status)

        ' A close date in 1970 survives the repair but is sent as Date.MaxValue, and stays so.
        Assert.Equal(Date.MaxValue, Import("Sales", "Lead", New Date(1970, 6, 1)).EndDate)

        ' A name over 65 characters is split at the hidden (blank) separator, at its start.
        Dim longName = "R" & New String("o"c, 70)
        Dim split = Import("Sales", "Lead", #4/30/2026#, name:=longName)
        Assert.Equal("", split.Name)
        Assert.Equal(longName.Substring(1) & "<br>", split.Fields("Description"))
    End Sub

    <Fact>
    Public Sub CreateOpportunityImportConvertsCustomValuesByTheirBlankFields()
        Dim framework = ActivityTests.StartSession()
        AddProcess(framework, "Sales", "Lead")
        framework.Fields.Add(Database.RecordType.Opportunity, New MutableEntities.MutableEntityFieldDescriptor("Currency", "Opportunity", Database.FieldDataType.Character) With {.Length = 3})

        Dim opp = Import("Sales", "Lead", #4/30/2026#, customText:="Blue", currency:="Euro")

        ' The fields' names are hidden (blank): no field has them, so no length cuts a value (not
        ' even the 3 of Currency) and conversion without a descriptor gives Nothing.
        Assert.Equal("Euro", opp.Fields("Currency"))
        Assert.Null(opp.Fields("CustomText"))
    End Sub

    <Fact>
    Public Sub CreateOpportunityImportAddsTheProducts()
        Dim framework = ActivityTests.StartSession()
        AddProcess(framework, "Sales", "Lead")

        Dim opp = Import("Sales", "Lead", #4/30/2026#, products:={"Widget", ""}, quantities:={"2", "two"})

        ' A blank name takes the hidden (blank) default and the index; a bad quantity is 0.
        Assert.Equal({"Widget", "1"}, opp.Products.Select(Function(p) p.Name).ToArray())
        Assert.Equal({2D, 0D}, opp.Products.Select(Function(p) p.Quantity).ToArray())
    End Sub

    <Fact>
    Public Sub CreateOpportunityByIndexSavesTheOpportunity()
        Dim framework = ActivityTests.StartSession()
        Dim sales = AddProcess(framework, "Sales", "Lead", "Qualify")
        Dim bob = framework.Contacts.Add("Bob Smith")
        Dim kit As New Opportunities.Product With {.Name = "Kit", .Price = 10D}

        Dim opp = ActivityFactory.CreateOpportunity(Nothing, bob, 0, #4/30/2026#, True, 0, 1, 40.0, {kit}, {3.0}, "ann")

        Assert.Equal(New Object() {opp}, framework.Opportunities.GetOpportunities(Nothing).ToArray())
        Assert.Same(sales.Stages(1), opp.Stage)
        Assert.Equal(#4/30/2026#, opp.EndDate)
        Assert.True(opp.IsPrivate)
        Assert.Same(bob, opp.Contacts)
        Assert.Same(framework.CurrentUser, opp.Owner)
        Assert.Equal(40, opp.Probability)
        Assert.Equal(30D, opp.Products.Single().Total)
    End Sub

    <Fact>
    Public Sub CreateOpportunityByIndexThrowsOutOfRangeAndKeepsProductsThatHaveAnAmount()
        Dim framework = ActivityTests.StartSession()
        AddProcess(framework, "Sales", "Lead")
        Dim kits = {New Opportunities.Product With {.Name = "Kit"}, New Opportunities.Product With {.Name = "Box"}}

        Assert.Throws(Of IndexOutOfRangeException)(Sub() ActivityFactory.CreateOpportunity(Nothing, Nothing, 0, Date.Today, False, 0, 1, 0.0))
        Assert.Throws(Of IndexOutOfRangeException)(Sub() ActivityFactory.CreateOpportunity(Nothing, Nothing, 0, Date.Today, False, 1, 0, 0.0))
        Assert.Empty(framework.Opportunities.GetOpportunities(Nothing))

        ' One amount for two products: the second fails, so does the rebuild of both.
        Dim opp = ActivityFactory.CreateOpportunity(Nothing, Nothing, 0, Date.Today, False, 0, 0, 0.0, kits, {1.0})
        Assert.Equal({"Kit"}, opp.Products.Select(Function(p) p.Name).ToArray())
    End Sub

    <Fact>
    Public Sub FindMatchingOpportunitiesGivesThoseWhoseFieldsEqualTheValues()
        Dim framework = ActivityTests.StartSession()
        Dim stage = AddProcess(framework, "Sales", "Lead").Stages(0)
        Dim opps As New List(Of Opportunities.Opportunity)
        For Each pair In {({"West", "New", "Deal A"}), ({"West", "Old", "Deal B"}), ({"East", "New", "Deal C"})}
            Dim opp = framework.Opportunities.Add(pair(2), Opportunities.OpportunityStatus.Open, stage, Date.Today, False)
            opp.Fields("Region") = pair(0)
            opp.Fields("Kind") = pair(1)
            opps.Add(opp)
        Next

        Assert.Equal({opps(0)}, ActivityFactory.FindMatchingOpportunities({"Region", "Kind"}, {"West", "New"}))
        Assert.Equal({opps(1)}, ActivityFactory.FindMatchingOpportunities({"Name"}, {"Deal B"}))
        Assert.Equal(opps.ToArray(), ActivityFactory.FindMatchingOpportunities({"Region"}, Nothing))
        Assert.Empty(ActivityFactory.FindMatchingOpportunities({"Region"}, {"North"}))
    End Sub

    Private Shared Function CompanyWithFields(framework As ActFramework, ParamArray names As String()) As Companies.Company
        For Each name As String In names
            framework.Fields.Add(Database.RecordType.Company, New Companies.CompanyFieldDescriptor(name, Database.FieldDataType.Character))
        Next
        Return framework.Companies.Add("Acme")
    End Function

    ' Runs the action; a timer closes each message box that it opens and keeps the boxes' texts.
    ' UpdateField reads descriptor properties by hidden (blank) names: each write of a value
    ' fails with a message that starts with the value.
    <Fact>
    Public Sub FillCompanyFieldsWritesTheEmptyFields()
        Dim framework = ActivityTests.StartSession()
        Dim acme = CompanyWithFields(framework, "User", "Industry", "Origin", "Tier", "Size")
        acme.Fields("Origin") = "Referral"
        acme.Fields("Size") = "Small"
        ' The field of the hidden (blank) name holds a date other than the match value.
        acme.Fields("") = "2025-06-30"
        Dim fields As New CompanyFieldSet With {.MatchValue = "2026-01-01", .UserName = "Ann Lee", .Industry = "Retail", .Origin = "Web", .CustomFieldNames = {"Tier", "Size"}, .CustomFieldValues = {"Gold", "Large"}}
        Dim result = Nothing

        Dim texts As List(Of String) = TextsOfMessageBoxes(Sub() result = ActivityFactory.FillCompanyFields(acme, fields))

        Assert.Same(acme, result)
        Assert.Equal(3, texts.Count)
        Assert.StartsWith("Ann Lee", texts(0))
        Assert.StartsWith("Retail", texts(1))
        Assert.StartsWith("Gold", texts(2))
        Assert.Equal("Referral", acme.Fields("Origin"))
        Assert.Equal("Small", acme.Fields("Size"))
    End Sub

    <Fact>
    Public Sub FillCompanyFieldsOverwritesOnTheMatchDateAndFailsWithoutOne()
        Dim framework = ActivityTests.StartSession()
        Dim acme = CompanyWithFields(framework, "Origin")
        acme.Fields("Origin") = "Referral"

        ' The default match value is hidden (blank): CDate of it fails before any write.
        Assert.Throws(Of InvalidCastException)(Sub() ActivityFactory.FillCompanyFields(acme, New CompanyFieldSet With {.Origin = "Web"}))

        ' The record's date equals the match value: the filled field is written too.
        acme.Fields("") = "2026-01-01"
        Dim texts As List(Of String) = TextsOfMessageBoxes(Sub() ActivityFactory.FillCompanyFields(acme, New CompanyFieldSet With {.MatchValue = "2026-01-01", .Origin = "Web"}))
        Assert.StartsWith("Web", texts.Single())
    End Sub

    <Fact>
    Public Sub FindCompanyGivesTheFirstMatch()
        Dim framework = ActivityTests.StartSession()
        CompanyWithFields(framework, "Industry")
        Dim retail = framework.Companies.Add("Shop")
        retail.Fields("Industry") = "Retail"
        framework.Companies.Add("Store").Fields("Industry") = "Retail"

        Assert.Same(retail, ActivityFactory.FindCompany("Industry", "Retail"))
    End Sub

    <Fact>
    Public Sub FindCompanyRetriesIgnoringCaseAndGivesNothingWithoutAMatch()
        Dim framework = ActivityTests.StartSession()
        Dim acme = CompanyWithFields(framework, "Industry")
        acme.Fields("Industry") = "Retail"

        Assert.Same(acme, ActivityFactory.FindCompany("INDUSTRY", "Retail"))
        Assert.Null(ActivityFactory.FindCompany("Industry", "Mining"))
        ' The record type is hidden (blank): a contact's field comes first.
        framework.Fields.Add(Database.RecordType.Contact, New Contacts.ContactFieldDescriptor("Industry", Database.FieldDataType.Character))
        Assert.Throws(Of InvalidCastException)(Sub() ActivityFactory.FindCompany("Industry", "Retail"))
    End Sub

End Class
