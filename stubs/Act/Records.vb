' A stand-in for the host's framework: its kinds of record and their lists.


Namespace Act.Framework.Contacts
    Public Enum AccessType
        [Public]
        [Private]
        Limited
    End Enum

    Public Enum ContactType
        Contact
        User
    End Enum

    Public Class Contact
        Inherits MutableEntity
        Public Property AccessType As AccessType
        Public Property ContactType As ContactType
        Public ReadOnly Property Histories As New Act.Framework.Histories.HistoryList
        Public ReadOnly Property FullName As String
            Get
                Return CStr(Fields("FullName"))
            End Get
        End Property
        Public Property FirstName As String
            Get
                Return CStr(Fields("FirstName"))
            End Get
            Set(ByVal value As String)
                Fields("FirstName") = value
            End Set
        End Property
        Public Property LastName As String
            Get
                Return CStr(Fields("LastName"))
            End Get
            Set(ByVal value As String)
                Fields("LastName") = value
            End Set
        End Property
        Public Property Company As String
            Get
                Return CStr(Fields("Company"))
            End Get
            Set(ByVal value As String)
                Fields("Company") = value
            End Set
        End Property
        ''' <summary>Records an event on the contact: a history whose regarding text is the event.</summary>
        Public Sub LogEvent(ByVal text As String)
            Dim entry As New Act.Framework.Histories.History With {.Regarding = text}
            entry.Contacts.Add(Me)
            Histories.Add(entry)
        End Sub
    End Class

    Public Class ContactList
        Inherits RecordList(Of Contact)
        Public Sub New(ByVal items As IEnumerable)
            MyBase.New(items)
        End Sub
    End Class

    Public Class ContactFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Public Sub New(ByVal name As String, ByVal dataType As Act.Framework.Database.FieldDataType)
            MyBase.New(name, "Contact", dataType)
        End Sub
    End Class

    Public Class MultiValuedContactRelationFieldDescriptor
        Inherits ContactFieldDescriptor
        Public Sub New(ByVal name As String)
            MyBase.New(name, Act.Framework.Database.FieldDataType.Character)
        End Sub
    End Class

    ''' <summary>A user or team that may see a limited record.</summary>
    Public Class Accessor
        Public Property ID As Guid = Guid.NewGuid()
        Public Property Name As String
    End Class
End Namespace

Namespace Act.Framework.Companies
    Public Class Company
        Inherits MutableEntity
    End Class

    Public Class CompanyList
        Inherits RecordList(Of Company)
        Public Sub New(ByVal items As IEnumerable)
            MyBase.New(items)
        End Sub
    End Class

    Public Class CompanyFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Public Sub New(ByVal name As String, ByVal dataType As Act.Framework.Database.FieldDataType)
            MyBase.New(name, "Company", dataType)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Groups
    Public Class Group
        Inherits MutableEntity
    End Class

    Public Class GroupList
        Inherits RecordList(Of Group)
        Public Sub New(ByVal items As IEnumerable)
            MyBase.New(items)
        End Sub
    End Class

    Public Class GroupFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Public Sub New(ByVal name As String, ByVal dataType As Act.Framework.Database.FieldDataType)
            MyBase.New(name, "Group", dataType)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Notes
    Public Class Note
        Inherits MutableEntity
    End Class

    Public Class NoteType
        Public Property ID As Guid = Guid.NewGuid()
        Public Property Name As String
    End Class

    Public Class NoteFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Public Sub New(ByVal name As String, ByVal dataType As Act.Framework.Database.FieldDataType)
            MyBase.New(name, "Note", dataType)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Histories
    Public Class History
        Inherits MutableEntity
        Public Property HistoryType As HistoryType
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property Regarding As String
        Public Property Details As String
        Public Property Attachment As Act.Framework.SupplementalFiles.Attachment
        Public ReadOnly Property Contacts As New List(Of Act.Framework.Contacts.Contact)
        Public ReadOnly Property Companies As New List(Of Act.Framework.Companies.Company)
        Public ReadOnly Property Groups As New List(Of Act.Framework.Groups.Group)
        Public ReadOnly Property Opportunities As New List(Of Act.Framework.Opportunities.Opportunity)

        Public Sub SetCompanies(ByVal items As IEnumerable)
            Companies.Clear()
            Companies.AddRange(items.Cast(Of Act.Framework.Companies.Company)())
        End Sub
        Public Sub SetGroups(ByVal items As IEnumerable)
            Groups.Clear()
            Groups.AddRange(items.Cast(Of Act.Framework.Groups.Group)())
        End Sub
        Public Sub SetOpportunities(ByVal items As IEnumerable)
            Opportunities.Clear()
            Opportunities.AddRange(items.Cast(Of Act.Framework.Opportunities.Opportunity)())
        End Sub

        ''' <summary>Saves the history; it is then among each of its contacts' histories.</summary>
        Public Overrides Sub Update()
            MyBase.Update()
            For Each contact As Act.Framework.Contacts.Contact In Contacts
                If Not contact.Histories.Contains(Me) Then contact.Histories.Add(Me)
            Next
        End Sub
    End Class

    Public Class HistoryList
        Inherits List(Of History)
    End Class

    Public Class HistoryType
        Public Property ID As Guid = Guid.NewGuid()
        Public Property Name As String
    End Class

    Public Class HistoryFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Public Sub New(ByVal name As String, ByVal dataType As Act.Framework.Database.FieldDataType)
            MyBase.New(name, "History", dataType)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Users
    Public Class User
        Public Property ID As Guid = Guid.NewGuid()
        Public Property Name As String
        Public Property LoginName As String
        Public Property ContactID As Guid
        Public ReadOnly Property Logon As String
            Get
                Return LoginName
            End Get
        End Property
        Public ReadOnly Property FullName As String
            Get
                Return Name
            End Get
        End Property
    End Class
End Namespace

Namespace Act.Framework.CalendarDelegates
    ''' <summary>A user who lets others keep his calendar.</summary>
    Public Class CalendarDelegateGrantor
        Public Property ContactID As Guid
        Public Property UserID As Guid
    End Class
End Namespace

Namespace Act.Framework.SupplementalFiles
    Public Enum AttachmentMate
        History = 1
        Activity = 2
        Note = 3
    End Enum

    ''' <summary>A file kept with a record: its name and a copy of its bytes.</summary>
    Public Class Attachment
        Public Property ID As Guid = Guid.NewGuid()
        Public Property Mate As AttachmentMate
        Public Property DisplayName As String
        Public Property Content As Byte()
    End Class
End Namespace
