' A stand-in for the host's framework: field definitions, their attributes and the database lock.

Namespace Act.Framework.Database
    Public Enum RecordType
        Contact
        Group
        Company
        Opportunity
        Activity
        Note
        History
    End Enum

    Public Enum FieldDataType
        [Boolean]
        Character
        Text
        Rtf
        ExtendedText
        EMail
        Website
        ExternalLink
        Phone
        List
        Enumeration
        [Decimal]
        Currency
        Number
        DateOnly
        TimeOnly
        DateAndTime
        AnnualEvent
        Picture
        Memo
        Uppercase
        Lowercase
        InitialCaps
        Address
    End Enum

    Public Enum FieldDescriptorAccess
        None
        All
    End Enum

    Public Enum DatabaseLockReason
        None
        Backup
        Restore
        Maintenance
        DefineFields
        Import
        SchemaChange
    End Enum

    ''' <summary>A field of a record type; values are read and written on the record by name.</summary>
    Public Class FieldDescriptor
        Inherits PropertyDescriptor
        Public Property TableName As String
        Public Property DataType As FieldDataType
        Public Property Length As Integer
        Public Property RecordType As RecordType
        Public Property IsRequired As Boolean
        Public Property IsPrimary As Boolean
        Public Property GenerateHistory As Boolean
        Public Property IsDropDownList As Boolean
        Public Shadows ReadOnly Property Attributes As New List(Of Attribute)

        Public Sub New(ByVal name As String, ByVal table As String, ByVal dataType As FieldDataType)
            MyBase.New(name, Nothing)
            TableName = table
            Me.DataType = dataType
        End Sub

        ''' <summary>A new definition of a record type: it carries a length, mask, default value
        ''' and decimal precision attribute, none of them set yet.</summary>
        Public Sub New(ByVal name As String, ByVal recordType As RecordType, ByVal dataType As FieldDataType)
            Me.New(name, recordType.ToString(), dataType)
            Me.RecordType = recordType
            Attributes.AddRange(New Attribute() {New LengthAttribute(0), New MaskAttribute(""), New DefaultValueAttribute(Nothing), New DecimalPrecisionAttribute(0, 0)})
        End Sub

        Public ReadOnly Property FullName As String
            Get
                Return Name
            End Get
        End Property

        ''' <summary>The data type, under the other names that callers read.</summary>
        Public ReadOnly Property FieldType As FieldDataType
            Get
                Return DataType
            End Get
        End Property

        Public ReadOnly Property FieldDataType As FieldDataType
            Get
                Return DataType
            End Get
        End Property

        ''' <summary>Writes a value into the record's field.</summary>
        Public Sub LoadValueToControl(ByVal component As Object, ByVal value As Object)
            SetValue(component, value)
        End Sub

        Public ReadOnly Property TitleCode As String
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property AbsoluteLength As Integer
            Get
                Return Length * 2
            End Get
        End Property

        Public ReadOnly Property PropertyInfo As Reflection.PropertyInfo
            Get
                Return GetType(FieldDescriptor).GetProperty("Length")
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return GetType(MutableEntities.MutableEntity)
            End Get
        End Property
        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return GetType(Object)
            End Get
        End Property
        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return False
        End Function
        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return CType(component, MutableEntities.MutableEntity).Fields(Name)
        End Function
        Public Overrides Sub ResetValue(ByVal component As Object)
        End Sub
        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            CType(component, MutableEntities.MutableEntity).Fields(Name) = value
        End Sub
        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return False
        End Function
    End Class

    Public Class FieldDescriptorCollection
        Inherits List(Of FieldDescriptor)
        Public Sub New(ByVal items As IEnumerable(Of FieldDescriptor))
            MyBase.New(items)
        End Sub
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As FieldDescriptor
            Get
                Return Find(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class LengthAttribute
        Inherits Attribute
        Public Property Length As Integer
        Public Sub New(ByVal length As Integer)
            Me.Length = length
        End Sub
    End Class

    Public Class StringSizeAttribute
        Inherits Attribute
        Public Property Size As Integer
        Public Sub New(ByVal size As Integer)
            Me.Size = size
        End Sub
    End Class

    Public Class PickListAttribute
        Inherits Attribute
        Public Property PickListID As Guid
        Public Sub New(ByVal pickListID As Guid)
            Me.PickListID = pickListID
        End Sub
    End Class

    Public Class MaskAttribute
        Inherits Attribute
        Public Property Mask As String
        Public Sub New(ByVal mask As String)
            Me.Mask = mask
        End Sub
    End Class

    Public Class DefaultValueAttribute
        Inherits Attribute
        Public Property Value As Object
        Public Sub New(ByVal value As Object)
            Me.Value = value
        End Sub
    End Class

    Public Class DecimalPrecisionAttribute
        Inherits Attribute
        Public Property Precision As Integer
        Public Property Scale As Integer
        Public Sub New(ByVal precision As Integer, ByVal scale As Integer)
            Me.Precision = precision
            Me.Scale = scale
        End Sub
    End Class

    Public Class PhoneTemplate
        Public Property Name As String
        Public Property TemplateType As Object
        Public Sub New(ByVal name As String, ByVal templateType As Object)
            Me.Name = name
            Me.TemplateType = templateType
        End Sub
    End Class

    Public Class AddressTemplate
        Public Property Name As String
        Public Property RecordType As RecordType
        Public Sub New(ByVal name As String, ByVal recordType As RecordType)
            Me.Name = name
            Me.RecordType = recordType
        End Sub
    End Class

    ''' <summary>The phone and address templates; saving one needs the lock.</summary>
    Public Class TemplateManager
        Public ReadOnly Property PhoneTemplates As New List(Of PhoneTemplate)
        Public ReadOnly Property AddressTemplates As New List(Of AddressTemplate)

        Public Sub Update(ByVal template As PhoneTemplate)
            If Not Database.IsLocked Then Throw New InvalidOperationException("The database must be locked to change a template.")
            If Not PhoneTemplates.Contains(template) Then PhoneTemplates.Add(template)
        End Sub

        Public Sub Update(ByVal template As AddressTemplate)
            If Not Database.IsLocked Then Throw New InvalidOperationException("The database must be locked to change a template.")
            If Not AddressTemplates.Contains(template) Then AddressTemplates.Add(template)
        End Sub

        Friend Database As DatabaseManager
    End Class

    ''' <summary>The field definitions of each record type.</summary>
    Public Class FieldManager
        Friend ReadOnly Descriptors As New List(Of FieldDescriptor)

        Public Function GetFields(ByVal recordType As RecordType, Optional ByVal access As FieldDescriptorAccess = FieldDescriptorAccess.All) As FieldDescriptorCollection
            Return New FieldDescriptorCollection(Descriptors.Where(Function(f) f.RecordType = recordType))
        End Function

        Public Sub Add(ByVal recordType As RecordType, ByVal field As FieldDescriptor)
            field.RecordType = recordType
            Descriptors.Add(field)
        End Sub

        ''' <summary>Saves a changed definition, or a new one whose name its record type does not
        ''' have yet; only allowed while the database is locked.</summary>
        Public Sub Update(ByVal field As FieldDescriptor)
            If Not Database.IsLocked Then Throw New InvalidOperationException("The database must be locked to change a field.")
            If Descriptors.Any(Function(f) f Is field) Then Return
            If GetFields(field.RecordType)(field.Name) IsNot Nothing Then Throw New InvalidOperationException("A field named " & field.Name & " already exists.")
            Descriptors.Add(field)
        End Sub

        Friend Database As DatabaseManager
    End Class

    Public Class DatabaseManager
        Public Property ConnectionString As String
        Public Property IsLocked As Boolean
        Public Sub LockDatabase(ByVal reason As DatabaseLockReason)
            IsLocked = True
        End Sub
        Public Sub UnlockDatabase()
            IsLocked = False
        End Sub
    End Class
End Namespace
