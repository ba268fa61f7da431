Namespace Act.Framework.FieldUpdates
    Partial Module ActivityFactory

        ''' <summary>
        ''' The kind of record a field belongs to; the first five map to the framework's record
        ''' types in this order (see GetRecordType). Home, Mobile, Work and Fax name phone kinds.
        ''' </summary>
        Public Enum RecordContext
            Contact
            Company
            Group
            Opportunity
            Activity
            Home
            Mobile
            Work
            Fax
        End Enum

        ''' <summary>
        ''' The kind of a field, as a column is laid out.
        ''' </summary>
        Public Enum ColumnPosition
            Normal
            Character
            [Date]
            [DateTime]
            Time
            Email
            Url
            InitialCaps
            Lowercase
            Uppercase
            Currency
            CurrencyVB
            [Decimal]
            Number
            Numeric
            Memo
            Picture
            YesNo
            CheckBox
            AnnualEvent
            TextDate
            Phone
            Address
            Custom
        End Enum


        ' The host's session: one store, read under every name the files use.
        Friend ActFramework As Global.Act.Framework.ActFramework

        Friend Function GetFramework() As Global.Act.Framework.ActFramework
            Return ActFramework
        End Function

        Friend Function GetActFramework() As Global.Act.Framework.ActFramework
            Return ActFramework
        End Function

        Friend ReadOnly Property ActFwk As Global.Act.Framework.ActFramework
            Get
                Return ActFramework
            End Get
        End Property

        Friend ReadOnly Property App As Global.Act.Framework.ActFramework
            Get
                Return ActFramework
            End Get
        End Property

        Friend ReadOnly Property CurrentFramework As Global.Act.Framework.ActFramework
            Get
                Return ActFramework
            End Get
        End Property

        ''' <summary>
        ''' Called by PlugIn.Start with what the host hands in: its session and its file-transfer
        ''' helper.
        ''' </summary>
        Friend Sub Attach(ByVal framework As Global.Act.Framework.ActFramework, ByVal fileTransfer As Object)
            ActFramework = framework
            _scriptHelper = fileTransfer
            ' The user list cached by the scheduling calls is the former session's.
            _cachedGrantors = Nothing
        End Sub

        ' Kept between calls: once a way of adding products fails, it is skipped (see
        ' CreateOpportunity). Set after an indexed write fails once (see UpdateFieldValue).
        Friend bOkay2, bOkay3, bOkay4 As Boolean
        Friend useLoadValueToControl As Boolean

        ' CriteriaTools' texts. The contact table marker and the excluded prefix are the values
        ' BuildCriteria shows in the same places; the others are hidden texts and stay
        ' blank, except the search text of a String.Replace, which can't be.
        Friend Const PARAM_ContactTable As String = "$#@!"
        Friend Const PARAM_ExcludedPrefix As String = "Van_"
        Friend Const PARAM_ReplaceToken As String = " "
        Friend Const PARAM_CompanyTable As String = ""
        Friend Const PARAM_ContactTableName As String = ""
        Friend Const PARAM_ExcludedField As String = ""
        Friend Const PARAM_CurrentCompany As String = ""
        Friend Const PARAM_DateFormat As String = ""
        Friend Const PARAM_DateTimeFormat As String = ""
        Friend Const PARAM_CreateCompanySearchCriteria As String = ""
        Friend Const PARAM_CreateContactSearchCriteria As String = ""
        Friend Const PARAM_ValidateFields As String = ""
        Friend Const PARAM_For As String = ""
        Friend Const PARAM_UnableToFindFieldAddToLookup As String = ""
        Friend Const PARAM_Dot As String = "."
        Friend Const PARAM_ForField As String = ""
        Friend Const PARAM_Rpar As String = ""
        Friend Const PARAM_AndOperandsItem As String = ""
        Friend Const PARAM_CreateLookup As String = ""
        Friend Const PARAM_CreateList As String = ""
        Friend Const PARAM_EmptyString As String = ""
        Friend Const PARAM_Index As String = ""
        Friend Const PARAM_Colon As String = ""
        Friend Const PARAM_OpenParens As String = ""
        Friend Const PARAM_CloseParens As String = ""
        Friend Const PARAM_FieldIs As String = ""
        Friend Const PARAM_Space As String = ""
        Friend Const PARAM_CompanySearchError As String = ""
        Friend Const PARAM_ContactSearchError As String = ""
        Friend Const PARAM_Separator As String = ""
        Friend Const PARAM_Headline As String = ""
        Friend Const PARAM_Criteria As String = ""
        Friend Const PARAM_EndOfMessage As String = ""
        Friend Const PARAM_StackTrace As String = ""

        ''' <summary>
        ''' The hidden-string decoder under the name the module's files use; inside this module it
        ''' stands beside GetString(value As Object).
        ''' </summary>
        Friend Function GetString(ByVal id As Integer) As String
            Return Global.Crypto.Utilities.CryptoHelper.DecryptResourceString(id)
        End Function

        ''' <summary>
        ''' The text of a looked-up value; Nothing and DBNull give "".
        ''' </summary>
        Friend Function GetString(ByVal value As Object) As String
            Return Global.ListView4Act.General.ToSafeString(value)
        End Function

        ''' <summary>
        ''' The framework's record type of a context, as GetFieldLength maps it: Contact 0, Group 1,
        ''' Company 2, Opportunity 3, Activity 4. Other contexts give Contact.
        ''' </summary>
        Friend Function GetRecordType(ByVal context As RecordContext) As Global.Act.Framework.Database.RecordType
            Select Case context
                Case RecordContext.Group
                    Return CType(1, Global.Act.Framework.Database.RecordType)
                Case RecordContext.Company
                    Return CType(2, Global.Act.Framework.Database.RecordType)
                Case RecordContext.Opportunity
                    Return CType(3, Global.Act.Framework.Database.RecordType)
                Case RecordContext.Activity
                    Return CType(4, Global.Act.Framework.Database.RecordType)
            End Select
            Return CType(0, Global.Act.Framework.Database.RecordType)
        End Function

        Friend Function ToRecordType(ByVal context As RecordContext) As Global.Act.Framework.Database.RecordType
            Return GetRecordType(context)
        End Function

        ''' <summary>
        ''' The field descriptor named fieldName of the record type that entity names: the contact
        ''' table marker, a record's full type name, or blank for any type (Contact first). With
        ''' byDisplayName the display name matches too; with ignoreCase case is ignored. Nothing
        ''' when no field matches.
        ''' </summary>
        Friend Function GetFieldDescriptor(ByVal fieldName As Object, ByVal entity As Object, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean) As Object
            Dim entityName As String = Global.ListView4Act.General.ToSafeString(entity)
            Dim name As String = Global.ListView4Act.General.ToSafeString(fieldName)
            For Each rt As Global.Act.Framework.Database.RecordType In [Enum].GetValues(GetType(Global.Act.Framework.Database.RecordType))
                If entityName = "" OrElse (entityName = PARAM_ContactTable AndAlso rt = 0) OrElse entityName.Contains(rt.ToString()) Then
                    For Each field As Object In GetFieldDescriptors(GetFieldManager(ActFramework), rt)
                        If String.Compare(CStr(field.Name), name, ignoreCase) = 0 OrElse (byDisplayName AndAlso String.Compare(CStr(field.DisplayName), name, ignoreCase) = 0) Then Return field
                    Next
                End If
            Next
            Return Nothing
        End Function

        Friend Function FieldDescriptorStatic(ByVal fieldName As Object, ByVal entity As Object, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean) As Object
            Return GetFieldDescriptor(fieldName, entity, byDisplayName, ignoreCase)
        End Function

        ''' <summary>
        ''' A key is "table.field" or a field name alone; these give its field, and its table or
        ''' the table given.
        ''' </summary>
        Friend Function RetrieveFieldName(ByVal key As Object, ByVal table As Object, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As String
            Dim text As String = Global.ListView4Act.General.ToSafeString(key)
            Return text.Substring(text.IndexOf(".") + 1)
        End Function

        Friend Function RetrieveTableName(ByVal key As Object, ByVal table As Object, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As String
            Dim text As String = Global.ListView4Act.General.ToSafeString(key)
            If text.Contains(".") Then Return text.Substring(0, text.IndexOf("."))
            Return Global.ListView4Act.General.ToSafeString(table)
        End Function

        ''' <summary>
        ''' The text with the excluded prefix, spaces and underscores taken out, in capitals, so
        ''' that keys and display names compare.
        ''' </summary>
        Friend Function RemoveTokens(ByVal value As Object) As String
            Return Global.ListView4Act.General.ToSafeString(value).Replace(PARAM_ExcludedPrefix, "").Replace(" ", "").Replace("_", "").ToUpperInvariant()
        End Function

        Friend Function ConvertStringToGuid(ByVal value As Object) As String
            Return Global.ListView4Act.General.ToSafeString(value)
        End Function

        Friend Function NullToEmpty(ByVal value As Object) As String
            Return Global.ListView4Act.General.ToSafeString(value)
        End Function

        ''' <summary>
        ''' The first contact of a list; Nothing for Nothing or an empty list.
        ''' </summary>
        Friend Function FirstContact(ByVal contacts As Object) As Global.Act.Framework.Contacts.Contact
            If contacts Is Nothing OrElse contacts.Count = 0 Then Return Nothing
            Return contacts(0)
        End Function

        Public Function TryCreateActivity(ByVal reg_contacts As Object, ByVal reg_accts As Object, ByVal reg_grps As Object, ByVal act_sd As Date, ByVal act_ed As Date, _
                                ByVal act_type As Object, ByVal act_subtype As Object, Optional ByVal show_calendar As Boolean = False, Optional ByVal isScheduled As Boolean = False, _
                                Optional ByVal scheduleID As Integer = 0, Optional ByVal actText As String = "", Optional ByVal assignedSessionUser As String = "", _
                                Optional ByVal assignedUser As String = "", Optional ByVal isPublic As Boolean = False, Optional ByVal actDetails As String = "", _
                                Optional ByVal actPriority As String = "Low", Optional ByVal usr As Global.Act.Framework.Users.User = Nothing, Optional ByVal newUser As Global.Act.Framework.Users.User = Nothing, _
                                Optional ByVal ol As Global.Act.Framework.Opportunities.OpportunityList = Nothing, Optional ByVal attachmentFile As String = "") As Boolean
            Return CreateActivity(reg_contacts, reg_accts, reg_grps, act_sd, act_ed, act_type, act_subtype, show_calendar, isScheduled, scheduleID, actText, assignedSessionUser, assignedUser, isPublic, actDetails, actPriority, usr, newUser, ol, attachmentFile) IsNot Nothing
        End Function

        Friend Function GetUserByName(ByVal name As Object) As Global.Act.Framework.Users.User
            Return ActFramework.Users.GetUser(CStr(name))
        End Function

        Friend Function ToUserList(ByVal user As Global.Act.Framework.Users.User) As Global.Act.Framework.Users.User()
            Return New Global.Act.Framework.Users.User() {user}
        End Function

        ' Fields, their attributes and their templates, on the session (late-bound, as the
        ' session's members are the host's).

        Friend Function GetFieldManager(ByVal session As Object) As Object
            Return session.Fields
        End Function

        Friend Function GetFieldDescriptors(ByVal manager As Object, ByVal recordType As Object) As Object
            Return manager.GetFields(recordType)
        End Function

        Friend Function FindField(ByVal fields As Object, ByVal fieldName As Object) As Object
            For Each field As Object In fields
                If CStr(field.Name) = CStr(fieldName) Then Return field
            Next
            Return Nothing
        End Function

        Friend Function GetFieldCount(ByVal fields As Object) As Integer
            Return fields.Count
        End Function

        Friend Function GetFieldAt(ByVal fields As Object, ByVal index As Integer) As Object
            Return fields(index)
        End Function

        Friend Function GetFieldName(ByVal field As Object) As Object
            Return field.Name
        End Function

        Friend Function GetFieldDisplayName(ByVal field As Object) As Object
            Return field.DisplayName
        End Function

        Friend Sub SaveField(ByVal manager As Object, ByVal field As Object)
            manager.Update(field)
        End Sub

        Friend Function GetAttributes(ByVal field As Object) As Object
            Return field.Attributes
        End Function

        Friend Function GetAttributeCount(ByVal attributes As Object) As Integer
            Return attributes.Count
        End Function

        Friend Function GetAttributeAt(ByVal attributes As Object, ByVal index As Integer) As Object
            Return attributes(index)
        End Function

        Friend Sub SetAttributeAt(ByVal attributes As Object, ByVal index As Integer, ByVal value As Object)
            attributes(index) = value
        End Sub

        Friend Function GetDefaultValueOf(ByVal attribute As Object) As Object
            Return attribute.Value
        End Function

        Friend Function FormatValue(ByVal value As Object) As String
            Return Global.ListView4Act.General.ToSafeString(value)
        End Function

        ''' <summary>
        ''' Puts value into the field's default value attribute, as ApplyDefaultValue does; the
        ''' caller saves the field.
        ''' </summary>
        Friend Sub ApplyFieldValue(ByVal field As Object, ByVal value As Object)
            For i As Integer = 0 To GetAttributeCount(GetAttributes(field)) - 1
                If TypeOf GetAttributeAt(GetAttributes(field), i) Is Global.Act.Framework.Database.DefaultValueAttribute Then SetAttributeAt(GetAttributes(field), i, New Global.Act.Framework.Database.DefaultValueAttribute(value))
            Next
        End Sub

        ' SetRequired, SetPrimary, SetGenerateHistory and SetDropDownList follow ApplyLengthAttribute:
        ' the field of the context's record type gets the setting, and is saved under a lock.
        Friend Sub SetRequired(ByVal fieldName As Object, ByVal context As RecordContext, ByVal value As Boolean)
            ApplyFieldSetting(fieldName, context, "IsRequired", value)
        End Sub

        Friend Sub SetPrimary(ByVal fieldName As Object, ByVal context As RecordContext, ByVal value As Boolean)
            ApplyFieldSetting(fieldName, context, "IsPrimary", value)
        End Sub

        Friend Sub SetGenerateHistory(ByVal fieldName As Object, ByVal context As RecordContext, ByVal value As Boolean)
            ApplyFieldSetting(fieldName, context, "GenerateHistory", value)
        End Sub

        Friend Sub SetDropDownList(ByVal fieldName As Object, ByVal context As RecordContext, ByVal list As Object)
            ApplyFieldSetting(fieldName, context, "IsDropDownList", list IsNot Nothing)
        End Sub

        Private Sub ApplyFieldSetting(ByVal fieldName As Object, ByVal context As RecordContext, ByVal setting As String, ByVal value As Object)
            Dim field As Object = CurrentFramework.Fields.GetFields(GetRecordType(context))(fieldName)
            CallByName(field, setting, CallType.Let, value)
            LockDatabase(GetDatabase(CurrentFramework), 6)
            SaveField(GetFieldManager(CurrentFramework), field)
            UnlockDatabase(GetDatabase(CurrentFramework))
        End Sub

        ''' <summary>
        ''' A phone field is a phone template of the context (see ImportPhoneTemplate).
        ''' </summary>
        Friend Sub AddPhoneField(ByVal fieldName As Object, ByVal context As RecordContext)
            ImportPhoneTemplate(fieldName, context)
        End Sub

        Friend Function GetTemplateManager(ByVal session As Object) As Object
            Return session.Templates
        End Function

        Friend Sub SaveTemplate(ByVal manager As Object, ByVal template As Object)
            manager.Update(template)
        End Sub

        Friend Function GetPhoneTemplates(ByVal session As Object) As Object
            Return session.Templates.PhoneTemplates
        End Function

        Friend Sub AddPhoneTemplate(ByVal templates As Object, ByVal template As Object)
            templates.Add(template)
        End Sub

        ''' <summary>
        ''' Reads the context's fields afresh from the session.
        ''' </summary>
        Friend Sub RefreshFields(ByVal context As RecordContext)
            GetFieldDescriptors(GetFieldManager(ActFramework), GetRecordType(context))
        End Sub

        Friend Sub PrepareContext(ByVal context As RecordContext)
            RefreshFields(context)
        End Sub

        Friend Sub PrepareRecordContext(ByVal fieldName As Object, ByVal context As RecordContext, ByVal flag As Boolean)
            RefreshFields(context)
        End Sub

        Friend Function GetDatabase(ByVal session As Object) As Object
            Return session.Database
        End Function

        Friend Sub LockDatabase(ByVal database As Object, ByVal reason As Object)
            database.LockDatabase(reason)
        End Sub

        Friend Sub UnlockDatabase(ByVal database As Object)
            database.UnlockDatabase()
        End Sub

        Friend Function GetCurrentUser(ByVal session As Object) As Object
            Return session.CurrentUser
        End Function

        Friend Function GetIdentifier(ByVal record As Object) As Object
            Return record.ID
        End Function

        ' Records and their access lists.

        Friend Function GetContactManager(ByVal session As Object) As Object
            Return session.Contacts
        End Function

        Friend Function GetSecondManager(ByVal session As Object) As Object
            Return session.Companies
        End Function

        Friend Function GetThirdManager(ByVal session As Object) As Object
            Return session.Groups
        End Function

        Friend Function GetFourthManager(ByVal session As Object) As Object
            Return session.Opportunities
        End Function

        Friend Function GetAllAccessors(ByVal manager As Object) As Object
            Return manager.GetAccessors()
        End Function

        Friend Function AccessorKey(ByVal accessor As Object) As String
            Return CStr(accessor.Name)
        End Function

        Friend Function AccessorKind(ByVal accessor As Object) As String
            Return accessor.GetType().FullName
        End Function

        Friend Function AccessorCount(ByVal accessors As Object) As Integer
            Return accessors.Count
        End Function

        Friend Sub RemoveAccessorAt(ByVal accessors As Object, ByVal index As Integer)
            accessors.RemoveAt(index)
        End Sub

        Friend Function ToAccessorArray(ByVal accessors As Object) As Object
            Return accessors.ToArray()
        End Function

        Friend Function ContactAccessType(ByVal contact As Object) As Object
            Return contact.AccessType
        End Function

        Friend Function ContactKind(ByVal contact As Object) As Object
            Return contact.ContactType
        End Function

        ''' <summary>
        ''' The value of a record's field, as text when asText is set ("" when it can't be read).
        ''' </summary>
        Friend Function GetFieldValue(ByVal record As Object, ByVal fieldName As Object, ByVal realName As Boolean, ByVal flag As Boolean, ByVal asText As Boolean) As Object
            Try
                If asText Then Return Global.ListView4Act.General.ToSafeString(record.Fields(CStr(fieldName), realName))
                Return record.Fields(CStr(fieldName), realName)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Friend Function GetRecordUser(ByVal record As Object) As String
            Return CStr(GetFieldValue(record, "User", False, False, True))
        End Function

        Friend Sub CommitRecord(ByVal record As Object)
            record.Update()
        End Sub

        Friend Function GetSaveOptions() As Object
            Return Nothing
        End Function

        Friend Sub SaveRecord(ByVal record As Object, ByVal options As Object)
            record.Update()
        End Sub

        Friend Function GetStages(ByVal process As Object) As Object
            Return process.Stages
        End Function

        ''' <summary>
        ''' Links the opportunity to the target contacts, as CreateOpportunity in .4 does.
        ''' </summary>
        Friend Sub SetDWO(ByVal opportunity As Object, ByVal target As Object)
            opportunity.Contacts = target
        End Sub

        ''' <summary>
        ''' Saves the histories that carry the logged text.
        ''' </summary>
        Friend Sub AcclarateHistories(ByVal histories As Object, ByVal text As String, ByVal firstName As String, ByVal middleName As String, ByVal lastName As String)
            For Each history As Object In histories
                If CStr(history.Regarding) = text Then history.Update()
            Next
        End Sub

        ' Connections and commands.

        Friend Function GetConnectionString() As String
            Return GetConnectionString(ActFramework)
        End Function

        ''' <summary>
        ''' The connection string that the session's database reports.
        ''' </summary>
        Friend Function GetConnectionString(ByVal framework As Object) As String
            Return CStr(framework.Database.ConnectionString)
        End Function

        Friend ReadOnly Property ConfigurationString As String
            Get
                Return GetConnectionString()
            End Get
        End Property

        Friend Function GetFallbackConnectionString() As String
            Return GetConnectionString()
        End Function

        Friend Function GetDatabaseName(ByVal session As Object) As String
            Return New System.Data.SqlClient.SqlConnectionStringBuilder(GetConnectionString(session)).InitialCatalog
        End Function

        Friend Function GetConnectionState(ByVal connection As System.Data.SqlClient.SqlConnection) As System.Data.ConnectionState
            Return connection.State
        End Function

        Friend Sub OpenConnection(ByVal connection As System.Data.SqlClient.SqlConnection)
            connection.Open()
        End Sub

        Friend Sub CloseConnection(ByVal connection As System.Data.SqlClient.SqlConnection)
            connection.Close()
        End Sub

        ''' <summary>
        ''' Uses the named database on the connection; a blank name keeps the connection's own.
        ''' </summary>
        Friend Sub ChangeDatabase(ByVal connection As System.Data.SqlClient.SqlConnection, ByVal databaseName As String)
            If databaseName <> "" Then connection.ChangeDatabase(databaseName)
        End Sub

        ''' <summary>
        ''' Readies a connection for the user's commands: it is opened if it is not yet open.
        ''' </summary>
        Friend Sub EstablishContext(ByVal connection As System.Data.SqlClient.SqlConnection, ByVal userToken As Object)
            If connection.State <> System.Data.ConnectionState.Open Then connection.Open()
        End Sub

        Friend Function ExecuteCommand(ByVal command As System.Data.SqlClient.SqlCommand) As Integer
            Return command.ExecuteNonQuery()
        End Function

        Friend Function ExecuteScalar(ByVal command As System.Data.SqlClient.SqlCommand) As Object
            Return command.ExecuteScalar()
        End Function

        Friend Sub DisposeCommand(ByVal command As System.Data.SqlClient.SqlCommand)
            command.Dispose()
        End Sub

        Friend Function GetParameters(ByVal command As System.Data.SqlClient.SqlCommand) As System.Data.SqlClient.SqlParameterCollection
            Return command.Parameters
        End Function

        Friend Sub AddParameter(ByVal parameters As System.Data.SqlClient.SqlParameterCollection, ByVal parameter As System.Data.SqlClient.SqlParameter)
            parameters.Add(parameter)
        End Sub

        Friend Function NewSystemId() As Guid
            Return Guid.NewGuid()
        End Function

        Friend Function GetCurrentTime() As Date
            Return Date.Now
        End Function

        ' Text.

        Friend Function ToText(ByVal value As Object) As String
            Return Global.ListView4Act.General.ToSafeString(value)
        End Function

        Friend Function AsText(ByVal value As Object) As String
            Return Global.ListView4Act.General.ToSafeString(value)
        End Function

        Friend Function ToInteger(ByVal value As Object) As Integer
            Return CInt(Global.ListView4Act.General.NullToDecimal(value))
        End Function

        Friend Function Concat2(ByVal a As Object, ByVal b As Object) As String
            Return String.Concat(a, b)
        End Function

        Friend Function Concat3(ByVal a As Object, ByVal b As Object, ByVal c As Object) As String
            Return String.Concat(a, b, c)
        End Function

        Friend Function Concat4(ByVal a As Object, ByVal b As Object, ByVal c As Object, ByVal d As Object) As String
            Return String.Concat(New Object() {a, b, c, d})
        End Function

        Friend Function ConcatAll(ByVal parts As String()) As String
            Return String.Concat(parts)
        End Function

        Friend Function TextEquals(ByVal a As Object, ByVal b As Object) As Boolean
            Return ToText(a) = ToText(b)
        End Function

        Friend Function TextContains(ByVal text As Object, ByVal search As Object) As Boolean
            Return ToText(text).Contains(ToText(search))
        End Function

        Friend Function CompareText(ByVal a As Object, ByVal b As Object, ByVal ignoreCase As Boolean) As Integer
            Return String.Compare(ToText(a), ToText(b), ignoreCase)
        End Function

        Friend Function MidText(ByVal text As Object, ByVal start As Integer, ByVal length As Integer) As String
            Return Mid(ToText(text), start, length)
        End Function

        Friend Function TextLength(ByVal text As Object) As Integer
            Return Len(ToText(text))
        End Function

        Friend Function TrimText(ByVal text As Object) As String
            Return Trim(ToText(text))
        End Function

        ''' <summary>
        ''' The text with each occurrence of search replaced; a blank search leaves it unchanged.
        ''' </summary>
        Friend Function ReplaceText(ByVal text As Object, ByVal search As Object, ByVal replacement As Object) As String
            If ToText(search) = "" Then Return ToText(text)
            Return ToText(text).Replace(ToText(search), ToText(replacement))
        End Function

        Friend Function FoldText(ByVal text As Object) As String
            Return LCase(ToText(text))
        End Function

        Friend Function NormalizeText(ByVal text As Object) As String
            Return Trim(ToText(text))
        End Function

        Friend Function ConvertText(ByVal text As String, ByVal conversion As Integer, ByVal fieldName As Object) As String
            Return StrConv(text, CType(conversion, VbStrConv))
        End Function

        Friend Function GetEnumName(ByVal enumType As Type, ByVal value As Object) As String
            Return [Enum].GetName(enumType, value)
        End Function

        Friend Function GetMessage(ByVal ex As Exception) As String
            Return ex.Message
        End Function

        Friend Function GetExceptionMessage(ByVal ex As Exception) As String
            Return ex.Message
        End Function

        Friend Function ErrorMessage(ByVal ex As Exception) As String
            Return ex.Message
        End Function

        Friend Function ErrorSource(ByVal ex As Exception) As String
            Return ex.Source
        End Function

        Friend Function ShowErrorMessages() As Boolean
            Return True
        End Function

        Friend Function ToFieldNumber(ByVal value As Double) As Double
            Return value
        End Function

        ' Record types by name (UpdateFieldValue).

        Friend Function GetRecordTypeKey(ByVal recordType As Type) As String
            Return recordType.FullName
        End Function

        ''' <summary>
        ''' The last part of a full type name: "Contact" for Act.Framework.Contacts.Contact.
        ''' </summary>
        Friend Function GetRecordTypeName(ByVal key As Object) As Object
            Return ToText(key).Substring(ToText(key).LastIndexOf(".") + 1)
        End Function

        Friend Function NormalizeTypeName(ByVal name As Object) As Object
            Return Trim(ToText(name))
        End Function

        Friend Function NeedsCompletion(ByVal mismatch As TypeMismatchInfo) As Boolean
            Return mismatch.FieldName <> Trim(mismatch.FieldName)
        End Function

        Friend Function CompleteMismatch(ByVal mismatch As TypeMismatchInfo) As TypeMismatchInfo
            Return New TypeMismatchInfo(Trim(mismatch.FieldName), mismatch.TypeName)
        End Function

        ' The catalog that FormatFieldValue reads.

        ''' <summary>
        ''' Readies EntryList: an empty catalog until entries are put in.
        ''' </summary>
        Friend Sub SetVariable()
            If EntryList Is Nothing Then EntryList = New EntryCatalog.CatalogEntry() {}
        End Sub

        Friend Function HasLookup(ByVal entry As EntryCatalog.CatalogEntry) As Boolean
            Return FindEntry(entry) IsNot Nothing
        End Function

        ''' <summary>
        ''' A copy of the catalog's entry with the same key.
        ''' </summary>
        Friend Function ClonedDetails(ByVal entry As EntryCatalog.CatalogEntry) As EntryCatalog.CatalogEntry
            Return FindEntry(entry).Clone()
        End Function

        ''' <summary>
        ''' The catalog entry of the address and deployment; its GetLookupField is the fallback
        ''' when the SQL path finds nothing. Nothing when there is none.
        ''' </summary>
        Friend Function GetLookupSource(ByVal address As Object, ByVal deploymentName As Object, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Object
            SetVariable()
            For Each entry As EntryCatalog.CatalogEntry In CType(EntryList, EntryCatalog.CatalogEntry())
                If entry.IPv4Address = ToText(address) AndAlso entry.BNDeploymentName = ToText(deploymentName) Then Return entry
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The name of the data type that a field's value wraps: the type argument of a generic
        ''' wrapper, otherwise the type itself.
        ''' </summary>
        Friend Function DataType2String(ByVal wrapperType As Type) As String
            If wrapperType.IsGenericType Then Return wrapperType.GetGenericArguments()(0).FullName
            Return wrapperType.FullName
        End Function

    End Module

    Friend Class EntryCatalog
        ''' <summary>
        ''' One field of the catalog: its key (the field's name), its value, where its look-up
        ''' texts live, and the texts it knows for values.
        ''' </summary>
        Friend Class CatalogEntry
            Public Key As String
            Public Value As Object
            Public IPv4Address As String = ""
            Public BNDeploymentName As String = ""
            Public FromTable As String = ""
            Public ToTable As String = ""
            Public Field As Object
            Public LookupFields As New Hashtable

            Public Sub New(ByVal key As String, ByVal value As Object)
                Me.Key = key
                Me.Value = value
            End Sub

            Public Function GetLookupField(ByVal value As Object) As Object
                Return LookupFields(value)
            End Function

            Friend Function Clone() As CatalogEntry
                Return CType(MemberwiseClone(), CatalogEntry)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' The company fields that FillCompanyFields writes; blank ones are left alone. MatchValue is
    ''' a date: a field whose value equals it is overwritten too.
    ''' </summary>
    Public Class CompanyFieldSet
        Public MatchValue As String = ""
        Public UserName As String = ""
        Public Espouse As String = ""
        Public Category As String = ""
        Public Origin As String = ""
        Public Industry As String = ""
        Public WebSite As String = ""
        Public Revenue As String = ""
        Public Region As String = ""
        Public Employees As String = ""
        Public CustomFieldNames As String()
        Public CustomFieldValues As String()

        Public Function CustomFieldCount() As Integer
            If CustomFieldNames Is Nothing Then Return 0
            Return CustomFieldNames.Length
        End Function
    End Class

    ''' <summary>
    ''' A value that did not fit its field: the field's name and the record type's name.
    ''' </summary>
    Friend Class TypeMismatchInfo
        Public FieldName As String
        Public TypeName As String

        Public Sub New(ByVal fieldName As String, ByVal typeName As String)
            Me.FieldName = fieldName
            Me.TypeName = typeName
        End Sub
    End Class

    ''' <summary>
    ''' Saves an activity template through its Update; the saved template is the activity.
    ''' </summary>
    Friend NotInheritable Class ActivityX
        Friend Shared Function UtilizeWorkflow(ByVal template As Object) As Global.Act.Framework.Activities.Activity
            template.Update()
            Return template
        End Function
    End Class

    ''' <summary>
    ''' What the session tells: its user and the user's token, its lists (SessionList's
    ''' OpportunityStages are the sales processes, each with its Name and Stages) and its version.
    ''' </summary>
    Friend NotInheritable Class ServicesUtil
        Friend Shared ReadOnly Property CurrentUser As Object
            Get
                Return ActivityFactory.ActFramework.CurrentUser
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentUserToken As Object
            Get
                Return ActivityFactory.ActFramework.CurrentUserToken
            End Get
        End Property

        Friend Shared ReadOnly Property SessionList As Object
            Get
                Return ActivityFactory.ActFramework.SessionList
            End Get
        End Property

        Friend Shared ReadOnly Property CTIVersion As Object
            Get
                Return ActivityFactory.ActFramework.CTIVersion
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The start: the host calls it with its session and its file-transfer helper.
    ''' </summary>
    Public NotInheritable Class PlugIn
        Public Shared Sub Start(ByVal framework As Global.Act.Framework.ActFramework, Optional ByVal fileTransfer As Object = Nothing)
            ActivityFactory.Attach(framework, fileTransfer)
        End Sub
    End Class

End Namespace

Namespace DatabaseConnections

    Friend NotInheritable Class ConnectionFactory
        ''' <summary>
        ''' A connection on the connection string, opened, that waits at most seconds to connect.
        ''' </summary>
        Friend Shared Function OpenConnection(ByVal connectionString As String, ByVal seconds As Integer) As System.Data.SqlClient.SqlConnection
            Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder(connectionString)
            builder.ConnectTimeout = seconds
            Dim connection As New System.Data.SqlClient.SqlConnection(builder.ConnectionString)
            connection.Open()
            Return connection
        End Function
    End Class

End Namespace
