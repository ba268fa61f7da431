' A stand-in for the host's framework, which the host program hands to the plug-in. It keeps its
' records in memory, saves what it is told to save and answers look-ups by evaluating their
' criteria on the records it holds.

Namespace Act.Shared.Collections
    Public Interface IData
        ReadOnly Property ID As Guid
    End Interface

    Public Class DataList(Of T)
        Inherits List(Of T)
        Public Sub New()
        End Sub
        Public Sub New(ByVal items As IEnumerable(Of T))
            MyBase.New(items)
        End Sub
    End Class

    ''' <summary>Records of one kind, read by index as that kind.</summary>
    Public Class RecordList(Of T As IData)
        Inherits DataList(Of IData)
        Public Sub New(ByVal items As IEnumerable)
            MyBase.New(items.Cast(Of IData)())
        End Sub
        Default Public Shadows ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return CType(MyBase.Item(index), T)
            End Get
        End Property
    End Class

    Public Class SortCriteria
        Public ReadOnly Property Field As PropertyDescriptor
        Public ReadOnly Property Direction As ListSortDirection
        Public Sub New(ByVal field As PropertyDescriptor, ByVal direction As ListSortDirection)
            Me.Field = field
            Me.Direction = direction
        End Sub
    End Class
End Namespace

Namespace Act.Framework.MutableEntities

    ''' <summary>A record: an ID and field values by name, saved into its store on Update.</summary>
    Public MustInherit Class MutableEntity
        Implements Act.Shared.Collections.IData
        Public ReadOnly Property ID As Guid = Guid.NewGuid() Implements Act.Shared.Collections.IData.ID
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend Store As IList
        Public Property Owner As Object
            Get
                Return Fields("Owner")
            End Get
            Set(ByVal value As Object)
                Fields("Owner") = value
            End Set
        End Property
        Public ReadOnly Property UId As Guid
            Get
                Return ID
            End Get
        End Property
        Public Property IsPrivate As Boolean
        Public ReadOnly Property Accessors As New List(Of Act.Framework.Contacts.Accessor)

        Public Overridable Property Fields(ByVal name As String, Optional ByVal realName As Boolean = False) As Object
            Get
                Dim value As Object = Nothing
                Values.TryGetValue(name, value)
                Return value
            End Get
            Set(ByVal value As Object)
                Values(name) = value
            End Set
        End Property

        Public Sub SetValue(ByVal name As String, ByVal value As Object)
            Fields(name) = value
        End Sub

        Public Overridable Sub Update()
            If Store IsNot Nothing AndAlso Not Store.Contains(Me) Then Store.Add(Me)
        End Sub
    End Class

    Public Class MutableEntityFieldDescriptor
        Inherits Act.Framework.Database.FieldDescriptor
        Public Sub New(ByVal name As String, ByVal table As String, ByVal dataType As Act.Framework.Database.FieldDataType)
            MyBase.New(name, table, dataType)
        End Sub
    End Class
End Namespace
