' A stand-in for the host's framework: the session that the host hands to the plug-in, and the
' managers through which it keeps and finds its records.

Namespace Act.Framework
    ''' <summary>The host's session: one user logged on to one database.</summary>
    Public Class ActFramework
        Public ReadOnly Property Contacts As New Act.Framework.Contacts.ContactManager
        Public ReadOnly Property Companies As New Act.Framework.Companies.CompanyManager
        Public ReadOnly Property Groups As New Act.Framework.Groups.GroupManager
        Public ReadOnly Property Opportunities As New Act.Framework.Opportunities.OpportunityManager
        Public ReadOnly Property Activities As New Act.Framework.Activities.ActivityManager With {.Framework = Me}
        Public ReadOnly Property Histories As New Act.Framework.Histories.HistoryManager
        Public ReadOnly Property Notes As New Act.Framework.Notes.NoteManager
        Public ReadOnly Property Users As New Act.Framework.Users.UserManager
        Public ReadOnly Property CalendarDelegates As New Act.Framework.CalendarDelegates.CalendarDelegateManager
        Public ReadOnly Property SupplementalFiles As New Act.Framework.SupplementalFiles.SupplementalFileManager
        Public ReadOnly Property Lookups As New Act.Framework.Lookups.LookupManager With {.Framework = Me}
        Public ReadOnly Property Fields As New Act.Framework.Database.FieldManager
        Public ReadOnly Property Database As New Act.Framework.Database.DatabaseManager
        Public ReadOnly Property PickLists As New Act.Framework.PickLists.PickListManager
        Public ReadOnly Property Templates As New Act.Framework.Database.TemplateManager
        Public ReadOnly Property MetaData As New Act.Framework.MetaData.MetaDataManager
        Public ReadOnly Property Products As New Act.Framework.Opportunities.ProductManager
        Public Property Features As Object
        Public Property CurrentUser As Act.Framework.Users.User
        Public Property CTIVersion As String = "1.0"
        Public Property CurrentUserToken As Guid = Guid.NewGuid()

        ''' <summary>What the session lists: the sales processes with their stages.</summary>
        Public ReadOnly Property SessionList As ActFramework
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property OpportunityStages As Act.Framework.Opportunities.Process()
            Get
                Return Opportunities.GetProcesses()
            End Get
        End Property

        Public Sub New()
            Fields.Database = Database
            Templates.Database = Database
            Contacts.Fields = Fields
        End Sub

        Public ReadOnly Property EntityFactory As ActFramework
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property CustomEntities As ActFramework
            Get
                Return Me
            End Get
        End Property

        ''' <summary>A new opportunity, saved by its Update.</summary>
        Public Function NewOpportunity() As Act.Framework.Opportunities.Opportunity
            Return Opportunities.NewOpportunity()
        End Function

        ''' <summary>
        ''' The name and the type argument are ignored here, and every call gives a new product-line
        ''' factory, whereas the host gives the manager named.
        ''' </summary>
        Public Function GetManager(Of T)(ByVal name As String) As Act.Framework.Opportunities.OpportunityProductFactory
            Return New Act.Framework.Opportunities.OpportunityProductFactory
        End Function

        Public Function GetCurrentUser() As Act.Framework.Users.User
            Return CurrentUser
        End Function

        Public ReadOnly Property CalendarDelegateGrantors As Act.Framework.CalendarDelegates.CalendarDelegateManager
            Get
                Return CalendarDelegates
            End Get
        End Property

        Public ReadOnly Property SupplementalFileManager As Act.Framework.SupplementalFiles.SupplementalFileManager
            Get
                Return SupplementalFiles
            End Get
        End Property

        Public ReadOnly Property StageManager As Act.Framework.Opportunities.OpportunityManager
            Get
                Return Opportunities
            End Get
        End Property

        ''' <summary>Logs a user on: the user and his own contact record.</summary>
        Public Function LogOn(ByVal name As String, ByVal loginName As String) As Act.Framework.Users.User
            ' Unlike the host's log-on, which connects to a database and checks the user's
            ' credentials, this stub checks nothing and connects to nothing: it adds a contact
            ' with the given name, then adds a user linked to that contact, and makes that user
            ' current.
            Dim contact As Act.Framework.Contacts.Contact = Contacts.Add(name)
            CurrentUser = Users.Add(name, loginName, contact.ID)
            Return CurrentUser
        End Function
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Public Class ContactManager
        Friend ReadOnly Stored As New List(Of Contact)
        Friend Fields As Act.Framework.Database.FieldManager
        ''' <summary>The users and teams that may be given access to limited records.</summary>
        Public ReadOnly Property Accessors As New List(Of Accessor)

        Public Function GetAccessors() As Accessor()
            Return Accessors.ToArray()
        End Function

        Public Function GetContactFieldDescriptors() As ContactFieldDescriptor()
            Return Fields.GetFields(Act.Framework.Database.RecordType.Contact).OfType(Of ContactFieldDescriptor)().ToArray()
        End Function

        Public Function Add(ByVal fullName As String) As Contact
            Dim added As New Contact With {.Store = Stored}
            added.Fields("FullName") = fullName
            added.Update()
            Return added
        End Function

        Public Function GetContactsByID(ByVal sorts As Act.Shared.Collections.SortCriteria(), ByVal ids As Guid()) As ContactList
            ' The sort criteria are ignored in this stub, unlike the host, which orders the
            ' contacts by them; contacts come back in the order they were stored, and IDs that
            ' match no contact are simply left out.
            Return New ContactList(Stored.Where(Function(c) ids.Contains(c.ID)))
        End Function
    End Class
End Namespace

Namespace Act.Framework.Companies
    Public Class CompanyManager
        Friend ReadOnly Stored As New List(Of Company)

        Public Function Add(ByVal name As String) As Company
            Dim added As New Company With {.Store = Stored}
            added.Fields("Name") = name
            added.Update()
            Return added
        End Function
    End Class
End Namespace

Namespace Act.Framework.Groups
    Public Class GroupManager
        Friend ReadOnly Stored As New List(Of Group)

        Public Function Add(ByVal name As String) As Group
            Dim added As New Group With {.Store = Stored}
            added.Fields("Name") = name
            added.Update()
            Return added
        End Function
    End Class
End Namespace

Namespace Act.Framework.Histories
    Public Class HistoryManager
        Friend ReadOnly Stored As New List(Of History)
        Public ReadOnly Property HistoryTypes As New List(Of HistoryType)

        Public Function GetHistoryType(ByVal type As Object) As HistoryType
            If TypeOf type Is HistoryType Then Return CType(type, HistoryType)
            Return HistoryTypes.FirstOrDefault(Function(t) String.Equals(t.Name, CStr(type), StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>A new history for the contacts; saved by its Update.</summary>
        Public Function CreateHistory(ByVal contacts As IEnumerable, ByVal regardingID As Object, ByVal type As HistoryType, ByVal isPrivate As Boolean, ByVal startTime As Date, ByVal endTime As Date, ByVal regarding As String, ByVal details As String, ByVal attachment As Act.Framework.SupplementalFiles.Attachment) As History
            Dim created As New History With {.Store = Stored, .HistoryType = type, .IsPrivate = isPrivate, .StartTime = startTime, .EndTime = endTime, .Regarding = regarding, .Details = details, .Attachment = attachment}
            For Each contact As Act.Framework.Contacts.Contact In contacts
                created.Contacts.Add(contact)
            Next
            Return created
        End Function
    End Class
End Namespace

Namespace Act.Framework.Notes
    Public Class NoteManager
        Public ReadOnly Property NoteTypes As New List(Of NoteType)
        Public Function GetNoteTypes() As NoteType()
            Return NoteTypes.ToArray()
        End Function
    End Class
End Namespace

Namespace Act.Framework.Users
    Public Class UserManager
        Friend ReadOnly Stored As New List(Of User)

        Public Function Add(ByVal name As String, ByVal loginName As String, ByVal contactID As Guid) As User
            Dim added As New User With {.Name = name, .LoginName = loginName, .ContactID = contactID}
            Stored.Add(added)
            Return added
        End Function

        Public Function GetUsers() As User()
            Return Stored.ToArray()
        End Function

        Public Function GetAllUsers() As User()
            Return GetUsers()
        End Function

        Public Function GetUser(ByVal loginName As String) As User
            Return Stored.FirstOrDefault(Function(u) String.Equals(u.LoginName, loginName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetUserByFullName(ByVal name As String) As User
            Return Stored.FirstOrDefault(Function(u) String.Equals(u.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class
End Namespace

Namespace Act.Framework.CalendarDelegates
    ''' <summary>The users who let others keep their calendars, by user ID.</summary>
    Public Class CalendarDelegateManager
        Friend ReadOnly Grantors As New Dictionary(Of Guid, CalendarDelegateGrantor)

        Public Sub Grant(ByVal user As Act.Framework.Users.User)
            Grantors(user.ID) = New CalendarDelegateGrantor With {.UserID = user.ID, .ContactID = user.ContactID}
        End Sub

        Public Function GetValue(ByVal userID As Guid) As CalendarDelegateGrantor
            Dim grantor As CalendarDelegateGrantor = Nothing
            Grantors.TryGetValue(userID, grantor)
            Return grantor
        End Function

        Public Function GetCalendarDelegateGrantor(ByVal contactID As Guid) As CalendarDelegateGrantor
            Return Grantors.Values.FirstOrDefault(Function(g) g.ContactID = contactID)
        End Function
    End Class
End Namespace

Namespace Act.Framework.SupplementalFiles
    Public Class SupplementalFileManager
        Public ReadOnly Property Attachments As New List(Of Attachment)

        ''' <summary>Keeps a copy of the file's bytes under its display name.</summary>
        Public Function CreateAttachment(ByVal mate As AttachmentMate, ByVal path As String, ByVal displayName As String, ByVal link As Boolean) As Attachment
            Dim created As New Attachment With {.Mate = mate, .DisplayName = displayName, .Content = IO.File.ReadAllBytes(path)}
            Attachments.Add(created)
            Return created
        End Function
    End Class
End Namespace

Namespace Act.Framework.PickLists
    Public Class PickListItem
        Public Property Name As String
    End Class

    Public Class PickListItemCollection
        Inherits List(Of PickListItem)
    End Class

    Public Class PickList
        Public Property ID As Guid = Guid.NewGuid()
        Public Property Name As String
        Public ReadOnly Property Items As New PickListItemCollection
        Public Function GetList() As PickListItemCollection
            Return Items
        End Function
    End Class

    Public Class PickListManager
        Public ReadOnly Property Lists As New List(Of PickList)
        Public Function GetPickList(ByVal id As Guid) As PickList
            Return Lists.FirstOrDefault(Function(p) p.ID = id)
        End Function
    End Class
End Namespace

Namespace Act.Framework.MetaData
    ''' <summary>A kind of record, by name.</summary>
    Public Class Entity
        Public Property Name As String
        Public Property RecordType As Act.Framework.Database.RecordType
    End Class

    Public Class MetaDataManager
        Public Function Entities(ByVal name As String) As Entity
            Return New Entity With {.Name = name, .RecordType = CType([Enum].Parse(GetType(Act.Framework.Database.RecordType), name, True), Act.Framework.Database.RecordType)}
        End Function
    End Class
End Namespace

Namespace Act.Framework.Lookups
    Public Class ContactLookup
        Inherits Lookup
        Friend Sub New(ByVal records As IEnumerable, ByVal conditions As Criteria())
            MyBase.New(records, conditions)
        End Sub
        Public Function GetContacts(ByVal sorts As Act.Shared.Collections.SortCriteria()) As Act.Framework.Contacts.ContactList
            Return New Act.Framework.Contacts.ContactList(Find(sorts))
        End Function
    End Class

    Public Class CompanyLookup
        Inherits Lookup
        Friend Sub New(ByVal records As IEnumerable, ByVal conditions As Criteria())
            MyBase.New(records, conditions)
        End Sub
        Public Function GetCompanies(ByVal sorts As Act.Shared.Collections.SortCriteria()) As Act.Framework.Companies.CompanyList
            Return New Act.Framework.Companies.CompanyList(Find(sorts))
        End Function
    End Class

    Public Class GroupLookup
        Inherits Lookup
        Friend Sub New(ByVal records As IEnumerable, ByVal conditions As Criteria())
            MyBase.New(records, conditions)
        End Sub
        Public Function GetGroups(ByVal sorts As Act.Shared.Collections.SortCriteria()) As Act.Framework.Groups.GroupList
            Return New Act.Framework.Groups.GroupList(Find(sorts))
        End Function
    End Class

    Public Class LookupManager
        Friend Framework As ActFramework

        Public Function GetCriteriaColumn(ByVal tableName As String, ByVal fieldName As String, ByVal realName As Boolean) As CriteriaColumn
            Dim field As Act.Framework.Database.FieldDescriptor = Framework.Fields.Descriptors.FirstOrDefault(Function(f) String.Equals(f.TableName, tableName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(f.Name, fieldName, StringComparison.OrdinalIgnoreCase))
            Return If(field Is Nothing, Nothing, New CriteriaColumn(field))
        End Function

        Public Function GetCriteriaColumn(ByVal field As Act.Framework.Database.FieldDescriptor) As CriteriaColumn
            Return New CriteriaColumn(field)
        End Function

        Public Function GetCriteriaColumns(ByVal entity As Act.Framework.MetaData.Entity) As CriteriaColumn()
            Return Framework.Fields.GetFields(entity.RecordType).Select(Function(f) New CriteriaColumn(f)).ToArray()
        End Function

        Public Function LookupContactsReplace(ByVal conditions As Criteria(), Optional ByVal replace As Boolean = True, Optional ByVal realNames As Boolean = True) As ContactLookup
            Return New ContactLookup(Framework.Contacts.Stored, conditions)
        End Function

        Public Function LookupCompaniesReplace(ByVal conditions As Criteria()) As CompanyLookup
            Return New CompanyLookup(Framework.Companies.Stored, conditions)
        End Function

        Public Function LookupCompanies(ByVal conditions As Criteria()) As CompanyLookup
            Return LookupCompaniesReplace(conditions)
        End Function

        Public Function LookupGroupsReplace(ByVal conditions As Criteria()) As GroupLookup
            Return New GroupLookup(Framework.Groups.Stored, conditions)
        End Function
    End Class
End Namespace
