' A stand-in for the host's framework: activities, their templates and their look-ups.

Namespace Act.Framework.Activities
    Public Enum StandardActivityType
        [Call] = 1
        Meeting = 2
        ToDo = 3
    End Enum

    Public Enum StandardActivityPriority
        Low
        Medium
        High
    End Enum

    Public Enum ActivityField
        StartTime
        EndTime
        ActivityType
        Priority
        IsCleared
        Regarding
    End Enum

    Public Class ActivityType
        Public Property ID As Guid = Guid.NewGuid()
        Public Property Name As String
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class ActivityPriority
        Public Property Name As String
    End Class

    Public Class ActivityRecurSpec
        Public Property Frequency As String
        Public Property Interval As Integer
    End Class

    ''' <summary>An activity on a calendar; a template saved by Update becomes one.</summary>
    Public Class Activity
        Inherits MutableEntity
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property ActivityType As Object
        Public Property Regarding As Object = New List(Of Act.Framework.Contacts.Contact)
        Public Property Details As String
        Public Property Location As String
        Public Property Priority As ActivityPriority
        Public Property IsTimeless As Boolean
        Public Property IsAllDayEvent As Boolean
        Public Property IsCleared As Boolean
        Public Property Alarm As Boolean
        Public Property AlarmLead As Integer
        Public Property Color As System.Drawing.Color
        Public Property RecurSpec As ActivityRecurSpec
        Public Property Attachment As Act.Framework.SupplementalFiles.Attachment
        Public Property Grantor As Act.Framework.CalendarDelegates.CalendarDelegateGrantor
        Public Property Scheduler As Act.Framework.Users.User
        Public Property EnteredBy As Object
        Public Property IsScheduled As Boolean
        Public Property ScheduleID As Integer
        Public Property LookupResultValue As String
        Public Property Groups As Object
        Public Property Companies As Object
        Private linkedOpportunities As Object
        ''' <summary>The linked opportunities; called with a list, as CreateActivity does, it links that list.</summary>
        Public Property Opportunities(Optional ByVal list As Object = Nothing) As Object
            Get
                If list IsNot Nothing Then linkedOpportunities = list
                Return linkedOpportunities
            End Get
            Set(ByVal value As Object)
                linkedOpportunities = value
            End Set
        End Property
        Public ReadOnly Property Contacts As New ContactCollection


        Public ReadOnly Property StartTimeText As String
            Get
                Return If(IsTimeless, "", StartTime.ToString("HH:mm:ss"))
            End Get
        End Property
        Public ReadOnly Property EndTimeText As String
            Get
                Return If(IsTimeless, "", EndTime.ToString("HH:mm:ss"))
            End Get
        End Property
    End Class

    ''' <summary>The activity being made; the files name several of its settings twice.</summary>
    Public Class ActivityTemplate
        Inherits Activity
        Public Property StartDate As Date
            Get
                Return StartTime
            End Get
            Set(ByVal value As Date)
                StartTime = value
            End Set
        End Property
        Public Property EndDate As Date
            Get
                Return EndTime
            End Get
            Set(ByVal value As Date)
                EndTime = value
            End Set
        End Property
        Public Property StandardActivityType As Object
            Get
                Return ActivityType
            End Get
            Set(ByVal value As Object)
                ActivityType = value
            End Set
        End Property
        Public Property ActivityText As String
            Get
                Return Details
            End Get
            Set(ByVal value As String)
                Details = value
            End Set
        End Property
        Public Property IsAlarmed As Boolean
            Get
                Return Alarm
            End Get
            Set(ByVal value As Boolean)
                Alarm = value
            End Set
        End Property
        Public Property AlarmLeadTime As Integer
            Get
                Return AlarmLead
            End Get
            Set(ByVal value As Integer)
                AlarmLead = value
            End Set
        End Property
        Public Property AssociatedGroupList As Object
            Get
                Return Groups
            End Get
            Set(ByVal value As Object)
                Groups = value
            End Set
        End Property
        Public Property AssociatedCompanyList As Object
            Get
                Return Companies
            End Get
            Set(ByVal value As Object)
                Companies = value
            End Set
        End Property

        Public Sub Save()
            Update()
        End Sub
    End Class

    ''' <summary>The contacts of an activity; Add takes one contact or a list of them.</summary>
    Public Class ContactCollection
        Inherits List(Of Act.Framework.Contacts.Contact)
        Public Overloads Sub Add(ByVal item As Object)
            If TypeOf item Is IEnumerable Then
                AddRange(CType(item, IEnumerable).Cast(Of Act.Framework.Contacts.Contact)())
            Else
                MyBase.Add(CType(item, Act.Framework.Contacts.Contact))
            End If
        End Sub
    End Class

    Public Class ActivityList
        Inherits List(Of Activity)
        Public Sub New(ByVal items As IEnumerable(Of Activity))
            MyBase.New(items.Where(Function(a) a IsNot Nothing))
        End Sub
        Public Sub New(ByVal items As Activity(), ByVal sortField As ActivityFieldDescriptor, ByVal direction As ListSortDirection)
            Me.New(If(direction = ListSortDirection.Ascending, items.Where(Function(a) a IsNot Nothing).OrderBy(Function(a) sortField.GetValue(a)), items.Where(Function(a) a IsNot Nothing).OrderByDescending(Function(a) sortField.GetValue(a))))
        End Sub
    End Class

    Public Class ActivityFieldDescriptor
        Inherits Act.Framework.Database.FieldDescriptor
        Public ReadOnly Property Field As ActivityField
        Public Sub New(ByVal field As ActivityField)
            MyBase.New(field.ToString(), "Activity", Act.Framework.Database.FieldDataType.Character)
            Me.Field = field
        End Sub
        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return CallByName(component, Field.ToString(), CallType.Get)
        End Function
    End Class

    Public Class ActivitySortCriteria
        Inherits Act.Shared.Collections.SortCriteria
        Public Sub New(ByVal field As ActivityFieldDescriptor, ByVal direction As ListSortDirection)
            MyBase.New(field, direction)
        End Sub
    End Class

    ''' <summary>Keeps the activities whose field value is one of the values given.</summary>
    Public Class ActivityInFilterCriteria
        Public ReadOnly Property Field As ActivityFieldDescriptor
        Public ReadOnly Property Values As Array
        Public Sub New(ByVal field As ActivityFieldDescriptor, ByVal values As Array)
            Me.Field = field
            Me.Values = values
        End Sub
        Friend Function Matches(ByVal activity As Activity) As Boolean
            Dim value As Object = Field.GetValue(activity)
            For Each allowed As Object In Values
                If TypeOf value Is Boolean Then
                    If CBool(value) = CBool(allowed) Then Return True
                ElseIf Object.Equals(value, allowed) OrElse (value IsNot Nothing AndAlso allowed IsNot Nothing AndAlso value.ToString() = allowed.ToString()) Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

    Public Class ActivityManager
        Friend ReadOnly Stored As New List(Of Activity)
        Friend Framework As ActFramework

        Public Function CreateActivityTemplate() As ActivityTemplate
            Return New ActivityTemplate With {.Store = Stored, .Scheduler = Framework.CurrentUser}
        End Function

        ''' <summary>A template on the calendar of the user given by ID, or of the first of a user list.</summary>
        Public Function CreateActivityTemplate(ByVal activityType As Object, ByVal startTime As Date, ByVal endTime As Date, ByVal users As Object) As ActivityTemplate
            Dim template As ActivityTemplate = CreateActivityTemplate()
            template.ActivityType = activityType
            template.StartTime = startTime
            template.EndTime = endTime
            If TypeOf users Is Guid Then
                template.Scheduler = Framework.Users.GetUsers().FirstOrDefault(Function(u) u.ID = CType(users, Guid))
            ElseIf TypeOf users Is IEnumerable Then
                template.Scheduler = CType(users, IEnumerable).Cast(Of Act.Framework.Users.User)().FirstOrDefault()
            End If
            Return template
        End Function

        Public Function GetActivityPriority(ByVal priority As Object) As ActivityPriority
            Dim level As StandardActivityPriority
            If TypeOf priority Is String Then
                If Not [Enum].TryParse(CStr(priority), True, level) Then Return Nothing
            Else
                level = CType(priority, StandardActivityPriority)
            End If
            Return New ActivityPriority With {.Name = level.ToString()}
        End Function

        Public Function GetActivityType(ByVal type As StandardActivityType) As ActivityType
            Return New ActivityType With {.Name = type.ToString()}
        End Function

        Public Function GetActivities(ByVal sort As ActivitySortCriteria, ByVal filters As ActivityInFilterCriteria(), ByVal startTime As Date, ByVal endTime As Date) As ActivityList
            Dim found = Stored.Where(Function(a) a.EndTime >= startTime AndAlso a.StartTime <= endTime AndAlso (filters Is Nothing OrElse filters.All(Function(f) f.Matches(a))))
            Return New ActivityList(found.ToArray(), CType(sort.Field, ActivityFieldDescriptor), sort.Direction)
        End Function
    End Class
End Namespace
