' A stand-in for the host's framework: opportunities, sales processes and products.

Namespace Act.Framework.Opportunities
    Public Enum OpportunityStatus
        Open = 0
        ClosedWon = 1
        ClosedLost = 2
        Inactive = 3
        Won = ClosedWon
        Lost = ClosedLost
    End Enum

    Public Class Stage
        Public Property ID As Guid = Guid.NewGuid()
        Public Property Name As String
        Public Property Probability As Integer
        Public Property Process As Process
        Public ReadOnly Property Body As Process
            Get
                Return Process
            End Get
        End Property
    End Class

    ''' <summary>A sales process and its stages in order.</summary>
    Public Class Process
        Public Property ID As Guid = Guid.NewGuid()
        Public Property Name As String
        Public Property Stages As Stage() = {}
        Public ReadOnly Property Text As String
            Get
                Return Name
            End Get
        End Property
        Public Function AddStage(ByVal name As String) As Stage
            Dim added As New Stage With {.Name = name, .Process = Me}
            Stages = Stages.Concat({added}).ToArray()
            Return added
        End Function
    End Class

    Public Class Product
        Public Property ID As Guid = Guid.NewGuid()
        Public Property Name As String
        Public Property ItemNumber As String
        Public Property Price As Decimal
        Public Property Cost As Decimal
    End Class

    ''' <summary>A product line of an opportunity.</summary>
    Public Class OpportunityProduct
        Public Property Name As String
        Public Property ItemNumber As String
        Public Property Quantity As Decimal
        Public Property Price As Decimal
        Public Property Cost As Decimal
        Public Property Budget As Decimal
        Public Property Total As Decimal
    End Class

    Public Structure OpportunityProductInfo
        Public Name As String
        Public Description As String
        Public Quantity As Decimal
        Public BasePrice As Decimal
        Public ActivePrice As Decimal
        Public TotalPrice As Decimal
    End Structure

    Public Class Opportunity
        Inherits MutableEntity
        Public Property Name As String
            Get
                Return CStr(Fields("Name"))
            End Get
            Set(ByVal value As String)
                Fields("Name") = value
            End Set
        End Property
        Public Property Status As OpportunityStatus
        Public Property Stage As Stage
        Public Property OpenDate As Date
        Public Property EndDate As Date
        Public Property ActualCloseDate As Date
        Public Property Probability As Integer
        Public Property ProductTotal As Decimal
        Public Property Contacts As Object
        Public Property Groups As Object
        Public Property Companies As Object
        Public ReadOnly Property Products As New List(Of OpportunityProduct)

        ''' <summary>Sets the stage, given as a value or with the user who sets it; gives the stage.</summary>
        Public Property AddStage(Optional ByVal newStage As Stage = Nothing, Optional ByVal user As Act.Framework.Users.User = Nothing) As Stage
            Get
                If newStage IsNot Nothing Then Stage = newStage
                Return Stage
            End Get
            Set(ByVal value As Stage)
                Stage = value
            End Set
        End Property

        Public Sub ClearProducts()
            Products.Clear()
        End Sub
        Public Sub AddProduct(ByVal product As Product, ByVal amount As Double)
            Products.Add(New OpportunityProduct With {.Name = product.Name, .ItemNumber = product.ItemNumber, .Price = product.Price, .Cost = product.Cost, .Quantity = CDec(amount), .Total = product.Price * CDec(amount)})
        End Sub
        Public Sub AddProduct(ByVal name As String, ByVal description As String, ByVal quantity As Decimal, ByVal basePrice As Decimal, ByVal activePrice As Decimal, ByVal totalPrice As Decimal)
            Products.Add(New OpportunityProduct With {.Name = name, .Quantity = quantity, .Price = activePrice, .Total = totalPrice})
        End Sub
        Public Sub Save()
            Update()
        End Sub
        Public Sub AddProducts(ByVal items As IEnumerable, ByVal tag As Object)
            Products.AddRange(items.Cast(Of OpportunityProduct)())
        End Sub
        Public Sub SetOwnerUser(ByVal owner As Act.Framework.Users.User, ByVal changedBy As Act.Framework.Users.User)
            Me.Owner = owner
        End Sub
    End Class

    Public NotInheritable Class OpportunityEntity
        Public Const FIELDNAME_OWNER As String = "Owner"
    End Class

    ''' <summary>The product catalogue.</summary>
    Public Class ProductManager
        Public ReadOnly Property Items As New List(Of Product)
        Public Function Find(Of T)(ByVal name As String) As Object
            Return Items.FirstOrDefault(Function(p) p.Name = name)
        End Function
        Public Function CreateNew() As Product
            Return New Product
        End Function
    End Class

    ''' <summary>Makes new product lines of an opportunity.</summary>
    Public Class OpportunityProductFactory
        Public Function NewItem() As OpportunityProduct
            Return New OpportunityProduct
        End Function
    End Class

    Public Class OpportunityList
        Inherits RecordList(Of Opportunity)
        Public Sub New(ByVal items As IEnumerable)
            MyBase.New(items)
        End Sub
    End Class

    Public Class OpportunityManager
        Friend ReadOnly Stored As New List(Of Opportunity)
        Public ReadOnly Property Processes As New List(Of Process)

        Public ReadOnly Property ActiveProcesses As Process()
            Get
                Return Processes.ToArray()
            End Get
        End Property

        ''' <summary>A new opportunity with all its imported values, saved.</summary>
        Public Function Add(ByVal name As String, ByVal description As String, ByVal isPrivate As Boolean, ByVal contacts As Object, ByVal stage As Stage, ByVal openDate As Date, ByVal closeDate As Date, ByVal probability As Integer, ByVal actualCloseDate As Date, ByVal revenue As Decimal, ByVal currency As Object, ByVal status As OpportunityStatus, ByVal user As Object, ByVal number As Object, ByVal referredBy As Object, ByVal customText As Object, ByVal customLongText As Object, ByVal customContact As Object, ByVal customLookup As Object, ByVal descriptionValue As Object, ByVal customValue As Object, ByVal customSource As Object, ByVal gauge As Object, ByVal products As Object, ByVal groups As Object, ByVal companies As Object, ByVal created As Date) As Opportunity
            Dim added As Opportunity = Add(name, status, stage, closeDate, isPrivate)
            added.Contacts = contacts
            added.Groups = groups
            added.Companies = companies
            added.OpenDate = openDate
            added.Probability = probability
            added.ActualCloseDate = actualCloseDate
            added.ProductTotal = revenue
            added.Owner = user
            added.Fields("Description") = description
            added.Fields("Currency") = currency
            added.Fields("OpportunityNumber") = number
            added.Fields("ReferredBy") = referredBy
            added.Fields("CustomText") = customText
            added.Fields("CustomLongText") = customLongText
            added.Fields("CustomContact") = customContact
            added.Fields("CustomLookup") = customLookup
            added.Fields("CustomValue") = customValue
            added.Fields("CustomSource") = customSource
            added.Fields("Gauge") = gauge
            If products IsNot Nothing Then
                For Each item As Object In CType(products, IEnumerable)
                    If item Is Nothing Then Continue For
                    Dim info As OpportunityProductInfo = CType(item, OpportunityProductInfo)
                    added.Products.Add(New OpportunityProduct With {.Name = info.Name, .Quantity = info.Quantity, .Price = info.ActivePrice, .Total = info.TotalPrice})
                Next
            End If
            Return added
        End Function

        Public Function GetProcesses() As Process()
            Return Processes.ToArray()
        End Function

        ''' <summary>
        ''' The sort criteria are ignored in this stub, unlike the host, which orders the
        ''' opportunities by them; they come back in the order they were stored.
        ''' </summary>
        Public Function GetOpportunities(ByVal sorts As Act.Shared.Collections.SortCriteria()) As OpportunityList
            Return New OpportunityList(Stored)
        End Function

        Friend Function NewOpportunity() As Opportunity
            Return New Opportunity With {.Store = Stored, .OpenDate = Date.Today}
        End Function

        ''' <summary>A new opportunity with its name, status, stage, close date and privacy, saved.</summary>
        Public Function Add(ByVal name As String, ByVal status As OpportunityStatus, ByVal stage As Stage, ByVal closeDate As Date, ByVal isPrivate As Boolean) As Opportunity
            Dim added As Opportunity = NewOpportunity()
            added.Name = name
            added.Status = status
            added.Stage = stage
            added.EndDate = closeDate
            added.IsPrivate = isPrivate
            added.Update()
            Return added
        End Function
    End Class
End Namespace
