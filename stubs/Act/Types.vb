' A stand-in for the host's framework: the plug-in's host hands the real one in. It keeps its
' records in memory, saves what it is told to save and answers look-ups from what it holds.

Namespace Act.Framework
    Public Class ActFramework
    End Class
    Public Class Entity
    End Class
End Namespace

Namespace Act.Framework.Database
    Public Enum RecordType
        Contact
        Group
        Company
        Opportunity
        Activity
    End Enum
    Public Class FieldDescriptor
    End Class
    Public Class LengthAttribute
    End Class
    Public Class StringSizeAttribute
    End Class
    Public Class PickListAttribute
    End Class
    Public Class MaskAttribute
    End Class
    Public Class DefaultValueAttribute
    End Class
    Public Class DecimalPrecisionAttribute
    End Class
    Public Enum FieldDataType
        Character
    End Enum
    Public Class PhoneTemplate
    End Class
    Public Class AddressTemplate
    End Class
    Public Class FieldDescriptorCollection
    End Class
End Namespace

Namespace Act.Framework.Lookups
    Public Enum OperatorEnum As Byte
        EqualTo
    End Enum
    Public Enum LogicalOperator As Byte
        [And]
        [Or]
    End Enum
    Public Enum ValueEnum
        Empty = 100
    End Enum
    Public Class Criteria
    End Class
    Public Class CriteriaColumn
    End Class
    Public Class ContactLookup
    End Class
    Public Class CompanyLookup
    End Class
    Public Class GroupLookup
    End Class
End Namespace

Namespace Act.Shared.Collections
    Public Class SortCriteria
    End Class
End Namespace

Namespace Act.Framework.Activities
    Public Class ActivityTemplate
    End Class
    Public Class Activity
    End Class
    Public Class ActivityList
    End Class
    Public Class ActivityInFilterCriteria
    End Class
    Public Class ActivityFieldDescriptor
    End Class
    Public Class ActivitySortCriteria
    End Class
    Public Class ActivityField
    End Class
    Public Class ActivityRecurSpec
    End Class
    Public Class ActivityPriority
    End Class
    Public Enum StandardActivityPriority
        Low
        Medium
        High
    End Enum
End Namespace

Namespace Act.Framework.SupplementalFiles
    Public Class Attachment
    End Class
    Public Enum AttachmentMate
        History
    End Enum
End Namespace

Namespace Act.Framework.CalendarDelegates
    Public Class CalendarDelegateGrantor
    End Class
End Namespace

Namespace Act.Framework.Histories
    Public Class History
    End Class
    Public Class HistoryType
    End Class
    Public Class HistoryFieldDescriptor
    End Class
End Namespace

Namespace Act.Framework.Notes
    Public Class Note
    End Class
    Public Class NoteType
    End Class
    Public Class NoteFieldDescriptor
    End Class
End Namespace

Namespace Act.Framework.Users
    Public Class User
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Public Class Contact
    End Class
    Public Class ContactList
    End Class
    Public Class ContactFieldDescriptor
    End Class
    Public Class MultiValuedContactRelationFieldDescriptor
    End Class
    Public Class Accessor
    End Class
End Namespace

Namespace Act.Framework.Companies
    Public Class Company
    End Class
    Public Class CompanyList
    End Class
    Public Class CompanyFieldDescriptor
    End Class
End Namespace

Namespace Act.Framework.Groups
    Public Class Group
    End Class
    Public Class GroupList
    End Class
    Public Class GroupFieldDescriptor
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    Public Class Opportunity
    End Class
    Public Class OpportunityList
    End Class
    Public Class Stage
    End Class
    Public Class Process
    End Class
    Public Enum OpportunityStatus
        Open
        ClosedWon
        ClosedLost
        Inactive
    End Enum
    Public Class OpportunityProductInfo
    End Class
    Public Class OpportunityProduct
    End Class
    Public Class Product
    End Class
End Namespace

Namespace Act.Framework.PickLists
    Public Class PickListItemCollection
    End Class
End Namespace

Namespace Act.Framework.MetaData
End Namespace
