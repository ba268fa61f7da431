''' <summary>
''' Tests the ActivityFactory members that read and write field metadata: pick lists, length, mask,
''' decimal precision and scale, default values, field creation, templates and type-to-kind mapping.
''' Each test starts a fresh session with ActivityTests.StartSession and registers descriptors or
''' pick lists directly on the framework. It then calls the factory by field name and record
''' context, and checks both the returned value and what the framework stored. The Field, Attribute
''' and PickList helpers keep that setup and lookup short. Many tests also assert that
''' framework.Database.IsLocked is False at the end, so every save, even one that throws, must leave
''' the database unlocked.
''' </summary>
Public Class FieldTests

    ''' <summary>
    ''' Reads the descriptor back from the framework, so assertions see what was stored under that
    ''' record type and name rather than a local object the test built.
    ''' </summary>
    Private Shared Function Field(ByVal framework As ActFramework, ByVal recordType As RecordType, ByVal name As String) As FieldDescriptor
        Return framework.Fields.GetFields(recordType)(name)
    End Function

    ''' <summary>
    ''' LINQ Single throws unless exactly one attribute of type T is present, so each use also
    ''' proves that a write replaced an attribute instead of adding a second one.
    ''' </summary>
    Private Shared Function Attribute(Of T As System.Attribute)(ByVal field As FieldDescriptor) As T
        Return field.Attributes.OfType(Of T)().Single()
    End Function

    ''' <summary>
    ''' Builds a pick list with one item per name, in the given order, and registers it so that a
    ''' PickListAttribute can refer to it by ID; with no names the list is empty but still
    ''' registered.
    ''' </summary>
    Private Shared Function PickList(ByVal framework As ActFramework, ByVal name As String, ParamArray items As String()) As Act.Framework.PickLists.PickList
        Dim list As New Act.Framework.PickLists.PickList With {.Name = name}
        For Each item As String In items
            list.Items.Add(New Act.Framework.PickLists.PickListItem With {.Name = item})
        Next
        framework.PickLists.Lists.Add(list)
        Return list
    End Function

    <Fact>
    Public Sub GetPickListValueAndItemsGiveTheFieldsPickList()
        Dim framework As ActFramework = ActivityTests.StartSession()
        Dim region As New Act.Framework.Companies.CompanyFieldDescriptor("Region", FieldDataType.Character)
        region.Attributes.Add(New PickListAttribute(PickList(framework, "Regions", "North", "South").ID))
        framework.Fields.Add(RecordType.Company, region)

        ' The field is linked to its list only through the ID in PickListAttribute;
        ' GetPickListValue resolves that ID and returns the list's name.
        Assert.Equal("Regions", ActivityFactory.GetPickListValue("Region", ActivityFactory.RecordContext.Company))
        ' Items come back in the order the helper added them.
        Assert.Equal({"North", "South"}, ActivityFactory.GetPickListItems("Region", ActivityFactory.RecordContext.Company))
    End Sub

    <Fact>
    Public Sub PickListIsBlankWithoutOneAndALaterMissingListWins()
        Dim framework As ActFramework = ActivityTests.StartSession()
        framework.Fields.Add(RecordType.Contact, New Act.Framework.Contacts.ContactFieldDescriptor("Nick", FieldDataType.Character))
        Dim empty As New Act.Framework.Contacts.ContactFieldDescriptor("Empty", FieldDataType.Character)
        empty.Attributes.Add(New PickListAttribute(PickList(framework, "None").ID))
        framework.Fields.Add(RecordType.Contact, empty)
        Dim lost As New Act.Framework.Contacts.ContactFieldDescriptor("Lost", FieldDataType.Character)
        lost.Attributes.Add(New PickListAttribute(PickList(framework, "Kept", "A").ID))
        ' A fresh Guid matches no registered list; this second attribute follows one that points
        ' at the real list Kept.
        lost.Attributes.Add(New PickListAttribute(Guid.NewGuid()))
        framework.Fields.Add(RecordType.Contact, lost)

        Dim contact As ActivityFactory.RecordContext = ActivityFactory.RecordContext.Contact
        ' Each name gives a blank name and Nothing for items: Nick has no PickListAttribute,
        ' Unknown is not a field, and Lost's later attribute points at no list, which overrides
        ' its earlier valid one.
        For Each name As String In {"Nick", "Lost", "Unknown"}
            Assert.Equal("", ActivityFactory.GetPickListValue(name, contact))
            Assert.Null(ActivityFactory.GetPickListItems(name, contact))
        Next
        ' A list that exists but has no items is still reported: its name, and an empty collection
        ' rather than Nothing.
        Assert.Equal("None", ActivityFactory.GetPickListValue("Empty", contact))
        Assert.Empty(ActivityFactory.GetPickListItems("Empty", contact))
    End Sub

    <Fact>
    Public Sub AttributesAreSavedUnderTheLockAndReadBack()
        Dim framework As ActFramework = ActivityTests.StartSession()
        ' Price starts with length 10, mask "#", precision 8 with scale 1 and default "0"; each
        ' Apply call below passes a new value, and the stored attributes must then hold the new
        ' values.
        Dim price As New FieldDescriptor("Price", "Opportunity", FieldDataType.Decimal)
        price.Attributes.AddRange({New LengthAttribute(10), New MaskAttribute("#"), New DecimalPrecisionAttribute(8, 1), New DefaultValueAttribute("0")})
        framework.Fields.Add(RecordType.Opportunity, price)
        Dim context As ActivityFactory.RecordContext = ActivityFactory.RecordContext.Opportunity

        ' ApplyLengthAttribute returns the value it was given, 25, not the earlier 10.
        Assert.Equal(25, ActivityFactory.ApplyLengthAttribute("Price", context, 25))
        Assert.Equal("###.##", ActivityFactory.ApplyMaskAttribute("Price", context, "###.##"))
        ' Precision 12 and scale 2 are applied together, but only the precision is returned;
        ' GetDecimalScale reads the scale back further down.
        Assert.Equal(12, ActivityFactory.ApplyDecimalPrecision("Price", context, 12, 2))
        Assert.Equal("1.5", ActivityFactory.ApplyDefaultValue("Price", context, "1.5"))

        ' Each Apply call saves the descriptor and must release the database lock afterwards.
        Assert.False(framework.Database.IsLocked)
        Dim saved As FieldDescriptor = Field(framework, RecordType.Opportunity, "Price")
        ' Single inside Attribute proves the old LengthAttribute(10) was replaced, not kept
        ' alongside the new one.
        Assert.Equal(25, Attribute(Of LengthAttribute)(saved).Length)
        Assert.Equal("1.5", Attribute(Of DefaultValueAttribute)(saved).Value)
        Assert.Equal("###.##", ActivityFactory.GetMaskValue("Price", context))
        Assert.Equal(12, ActivityFactory.GetDecimalPrecision("Price", context))
        Assert.Equal(2, ActivityFactory.GetDecimalScale("Price", context))
        ' GetDefaultValue matches the attribute's type against a hidden name, which stays blank.
        Assert.Equal("", ActivityFactory.GetDefaultValue("Price", context))
    End Sub

    <Fact>
    Public Sub AFieldWithoutAttributesKeepsHavingNone()
        Dim framework As ActFramework = ActivityTests.StartSession()
        framework.Fields.Add(RecordType.Group, New Act.Framework.Groups.GroupFieldDescriptor("Code", FieldDataType.Character))
        Dim context As ActivityFactory.RecordContext = ActivityFactory.RecordContext.Group

        ' Each Apply call still returns its argument when the field has no attribute of that kind.
        Assert.Equal(5, ActivityFactory.ApplyLengthAttribute("Code", context, 5))
        Assert.Equal("##", ActivityFactory.ApplyMaskAttribute("Code", context, "##"))
        Assert.Equal(4, ActivityFactory.ApplyDecimalPrecision("Code", context, 4, 1))
        Assert.Equal("x", ActivityFactory.ApplyDefaultValue("Code", context, "x"))

        Assert.False(framework.Database.IsLocked)
        ' Those calls added nothing: the attribute list stays empty, so the getters fall back to a
        ' blank mask and zero precision and scale.
        Assert.Empty(Field(framework, RecordType.Group, "Code").Attributes)
        Assert.Equal("", ActivityFactory.GetMaskValue("Code", context))
        Assert.Equal(0, ActivityFactory.GetDecimalPrecision("Code", context))
        Assert.Equal(0, ActivityFactory.GetDecimalScale("Code", context))
    End Sub

    <Fact>
    Public Sub CreateFieldDefinitionCreatesTheFieldAsGiven()
        Dim framework As ActFramework = ActivityTests.StartSession()

        Dim company As ActivityFactory.RecordContext = ActivityFactory.RecordContext.Company
        ' After the record context and kind come four flags, then an item array, length 12,
        ' default "10", mask "#,##0.00", precision 10 and scale 2, as the assertions below read
        ' them back; True means the field was created.
        Assert.True(ActivityFactory.CreateFieldDefinition("Budget", company, ActivityFactory.ColumnPosition.Currency, True, True, True, True, {"10", "20"}, 12, "10", "#,##0.00", 10, 2))

        Assert.False(framework.Database.IsLocked)
        Dim budget As FieldDescriptor = Field(framework, RecordType.Company, "Budget")
        ' The Currency kind is stored as DataType 8, matching the table in the next test.
        Assert.Equal(8, CInt(budget.DataType))
        ' The four True flags end up as these four descriptor properties.
        Assert.True(budget.IsRequired AndAlso budget.IsPrimary AndAlso budget.GenerateHistory AndAlso budget.IsDropDownList)
        Assert.Equal(12, Attribute(Of LengthAttribute)(budget).Length)
        Assert.Equal("10", Attribute(Of DefaultValueAttribute)(budget).Value)
        Assert.Equal("#,##0.00", ActivityFactory.GetMaskValue("Budget", company))
        Assert.Equal(10, ActivityFactory.GetDecimalPrecision("Budget", company))
        Assert.Equal(2, ActivityFactory.GetDecimalScale("Budget", company))

        ' A default given as a number is kept as its text.
        Assert.True(ActivityFactory.CreateFieldDefinition("Seats", company, ActivityFactory.ColumnPosition.Number, False, False, False, False, Nothing, 4, 10, "", 0, 0))
        Assert.Equal("10", Attribute(Of DefaultValueAttribute)(Field(framework, RecordType.Company, "Seats")).Value)
        ' A name is taken per record type: a contact's Budget is a field of its own, a second
        ' company Budget is refused and the first keeps its settings.
        Assert.True(ActivityFactory.CreateFieldDefinition("Budget", ActivityFactory.RecordContext.Contact, ActivityFactory.ColumnPosition.Memo, False, False, False, False, Nothing, 5, "", "", 0, 0))
        ' The Memo kind maps to DataType 11, as in the kind table of the next test.
        Assert.Equal(11, CInt(Field(framework, RecordType.Contact, "Budget").DataType))
        ' ThrowsAny accepts any exception type, so the test fixes only that the duplicate fails,
        ' not how.
        Assert.ThrowsAny(Of Exception)(Function() ActivityFactory.CreateFieldDefinition("Budget", company, ActivityFactory.ColumnPosition.Memo, False, False, False, False, Nothing, 5, "", "", 0, 0))
        ' The failed creation must also leave the database unlocked.
        Assert.False(framework.Database.IsLocked)
        ' Same compares object identity: the refused call did not replace the stored descriptor.
        Assert.Same(budget, Field(framework, RecordType.Company, "Budget"))
        Assert.Equal({8, 12}, {CInt(budget.DataType), Attribute(Of LengthAttribute)(budget).Length})
        Assert.True(budget.IsRequired)
    End Sub

    <Fact>
    Public Sub CreateFieldDefinitionGivesEachKindItsTypeAndTemplates()
        Dim framework As ActFramework = ActivityTests.StartSession()
        ' kinds and types are parallel arrays: kinds(i) names a ColumnPosition and types(i) is its
        ' expected integer DataType; Normal and Character both give 0, and AnnualEvent skips 15 to
        ' give 16.
        Dim kinds As String() = {"Normal", "Character", "Date", "DateTime", "Time", "Email", "Url", "InitialCaps", "Lowercase", "Currency", "Decimal", "Number", "Memo", "Picture", "Uppercase", "YesNo", "AnnualEvent"}
        Dim types As Integer() = {0, 0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 16}
        For i As Integer = 0 To kinds.Length - 1
            ' The kind is parsed from the same text that names the field, so each field is named
            ' after its kind; Enum.Parse throws if a name is not a ColumnPosition member.
            Dim kind As ActivityFactory.ColumnPosition = CType([Enum].Parse(GetType(ActivityFactory.ColumnPosition), kinds(i)), ActivityFactory.ColumnPosition)
            ' Every kind is created on Activity with all flags off, length 0, no default or mask,
            ' precision 6 and scale 1.
            Assert.True(ActivityFactory.CreateFieldDefinition(kinds(i), ActivityFactory.RecordContext.Activity, kind, False, False, False, False, Nothing, 0, "", "", 6, 1))
            Dim created As FieldDescriptor = Field(framework, RecordType.Activity, kinds(i))
            Assert.Equal(types(i), CInt(created.DataType))
            Assert.False(created.IsRequired OrElse created.IsPrimary OrElse created.GenerateHistory OrElse created.IsDropDownList)
            ' A length of 0 is made 1; only Currency and Decimal take the precision.
            Assert.Equal(1, Attribute(Of LengthAttribute)(created).Length)
            ' Currency (8) and Decimal (9) report precision 6; every other kind reports 0,
            ' although 6 was passed.
            Assert.Equal(If(types(i) = 8 OrElse types(i) = 9, 6, 0), ActivityFactory.GetDecimalPrecision(kinds(i), ActivityFactory.RecordContext.Activity))
        Next

        ' Phone and Address kinds register templates instead of fields: Pager becomes a phone
        ' template for Contact and Depot an address template for Group.
        Assert.True(ActivityFactory.CreateFieldDefinition("Pager", ActivityFactory.RecordContext.Contact, ActivityFactory.ColumnPosition.Phone, True, False, False, False, Nothing, 20, "", "", 0, 0))
        Assert.True(ActivityFactory.CreateFieldDefinition("Depot", ActivityFactory.RecordContext.Group, ActivityFactory.ColumnPosition.Address, True, False, False, False, Nothing, 20, "", "", 0, 0))

        Assert.False(framework.Database.IsLocked)
        ' Activity holds exactly the 17 kind fields, and Contact has none, so Pager added no
        ' contact field.
        Assert.Equal(kinds.Length, framework.Fields.GetFields(RecordType.Activity).Count)
        Assert.Empty(framework.Fields.GetFields(RecordType.Contact))
        ' Single also proves exactly one phone template was made, and likewise one address
        ' template below.
        Dim phone As PhoneTemplate = framework.Templates.PhoneTemplates.Single()
        Assert.Equal({"Pager", "Contact"}, {phone.Name, phone.TemplateType.ToString()})
        Dim address As AddressTemplate = framework.Templates.AddressTemplates.Single()
        Assert.Equal({"Depot", "Group"}, {address.Name, address.RecordType.ToString()})
    End Sub

    <Fact>
    Public Sub SetFieldValueSavesTheFieldsDefaultAndSaveAddressTemplateRegistersOne()
        Dim framework As ActFramework = ActivityTests.StartSession()
        Dim status As New Act.Framework.Contacts.ContactFieldDescriptor("Status", FieldDataType.Character)
        status.Attributes.Add(New DefaultValueAttribute("New"))
        framework.Fields.Add(RecordType.Contact, status)

        ' SetFieldValue replaces the default "New" with "Open" and returns the new text; a name
        ' with no field returns "".
        Assert.Equal("Open", ActivityFactory.SetFieldValue("Status", "Open", ActivityFactory.RecordContext.Contact))
        Assert.Equal("Open", Attribute(Of DefaultValueAttribute)(Field(framework, RecordType.Contact, "Status")).Value)
        Assert.Equal("", ActivityFactory.SetFieldValue("Unknown", "Open", ActivityFactory.RecordContext.Contact))

        ' SaveAddressTemplate returns the registered name, and the template takes the given record
        ' context as its record type.
        Assert.Equal("Branch", ActivityFactory.SaveAddressTemplate("Branch", ActivityFactory.RecordContext.Company))
        Dim address As AddressTemplate = framework.Templates.AddressTemplates.Single()
        Assert.Equal({"Branch", "Company"}, {address.Name, address.RecordType.ToString()})
        Assert.False(framework.Database.IsLocked)
    End Sub

    <Fact>
    Public Sub ImportPhoneTemplateRegistersATemplateAndReturnsItsName()
        Dim framework As ActFramework = ActivityTests.StartSession()

        ' The returned name is the one given, and the template's TemplateType follows the record
        ' context, here Company.
        Assert.Equal("Home Phone", ActivityFactory.ImportPhoneTemplate("Home Phone", ActivityFactory.RecordContext.Company))

        Dim phone As PhoneTemplate = framework.Templates.PhoneTemplates.Single()
        Assert.Equal({"Home Phone", "Company"}, {phone.Name, phone.TemplateType.ToString()})
        Assert.False(framework.Database.IsLocked)
    End Sub

    <Fact>
    Public Sub GetFieldLengthReadsTheFieldsMetadata()
        Dim framework As ActFramework = ActivityTests.StartSession()
        ' Ticker's length comes straight from the descriptor's Length of 8; an unknown name gives
        ' 0.
        framework.Fields.Add(RecordType.Company, New Act.Framework.Companies.CompanyFieldDescriptor("Ticker", FieldDataType.Character) With {.Length = 8})
        ' Notes has no Length set, so its lookup takes the fallback described below.
        framework.Fields.Add(RecordType.Company, New Act.Framework.Companies.CompanyFieldDescriptor("Notes", FieldDataType.Memo))

        Assert.Equal(8, ActivityFactory.GetFieldLength("Ticker", ActivityFactory.RecordContext.Company))
        Assert.Equal(0, ActivityFactory.GetFieldLength("Unknown", ActivityFactory.RecordContext.Company))
        ' No length in the metadata: the database query is the fallback, and its text is hidden.
        Assert.Equal(0, ActivityFactory.GetFieldLength("Notes", ActivityFactory.RecordContext.Company))
    End Sub

    <Fact>
    Public Sub TypesAndValuesMapToColumnKinds()
        ' Only a session is needed; no fields are registered.
        ActivityTests.StartSession()
        ' Expected kinds for both lists: Boolean to CheckBox, Integer to Numeric, Decimal to
        ' CurrencyVB, Date to TextDate, String to Normal, and Integer? to Normal rather than
        ' Numeric.
        Dim kinds As ActivityFactory.ColumnPosition() = {ActivityFactory.ColumnPosition.CheckBox, ActivityFactory.ColumnPosition.Numeric, ActivityFactory.ColumnPosition.CurrencyVB, ActivityFactory.ColumnPosition.TextDate, ActivityFactory.ColumnPosition.Normal, ActivityFactory.ColumnPosition.Normal}
        ' GetTypeKind gets Type objects; the values passed to GetObjectKind below line up index by
        ' index, except that a Double sits in the Decimal slot and a Decimal sits in the last one.
        Assert.Equal(kinds, {GetType(Boolean), GetType(Integer), GetType(Decimal), GetType(Date), GetType(String), GetType(Integer?)}.Select(Function(t) ActivityFactory.GetTypeKind(t)).ToArray())
        ' GetObjectKind knows Double but not Decimal.
        Assert.Equal(kinds, New Object() {True, 1, 1.5R, Date.Today, "a", 1.5D}.Select(Function(v) ActivityFactory.GetObjectKind(v)).ToArray())
        ' GetClrType reads the field's data type under a hidden name, which stays blank: no member.
        Dim born As New Act.Framework.Contacts.ContactFieldDescriptor("Born", FieldDataType.DateOnly)
        ' Assert.Throws needs exactly MissingMemberException, not a derived type.
        Assert.Throws(Of MissingMemberException)(Function() ActivityFactory.GetClrType(born))
    End Sub

End Class
