' A stand-in for the host's framework: look-ups evaluate their criteria on the records it holds.

Namespace Act.Framework.Lookups
    Public Enum OperatorEnum As Byte
        EqualTo = 0
        NotEqualTo = 1
        Contains = 2
        StartsWith = 3
        LessThan = 4
        GreaterThan = 5
        IsEmpty = 100
        IsNotEmpty = 101
    End Enum

    ''' <summary>Joins a criterion with the next one; the last one's is not read.</summary>
    Public Enum LogicalOperator As Byte
        [And] = 0
        [Or] = 1
        [End] = 2
    End Enum

    Public Enum ValueEnum
        Yes = 1
        No = 2
        Empty = 100
    End Enum

    Public Class CriteriaColumn
        Public ReadOnly Property FieldDescriptor As Act.Framework.Database.FieldDescriptor
        Public Sub New(ByVal field As Act.Framework.Database.FieldDescriptor)
            FieldDescriptor = field
        End Sub
        Public ReadOnly Property DisplayName As String
            Get
                Return FieldDescriptor.DisplayName
            End Get
        End Property
        Public ReadOnly Property TableName As String
            Get
                Return FieldDescriptor.TableName
            End Get
        End Property
    End Class

    Public Class Criteria
        Public Property LogicalOperator As LogicalOperator
        Public Property OpenParens As Integer
        Public Property CloseParens As Integer
        Public Property Column As CriteriaColumn
        Public Property [Operator] As OperatorEnum
        Public Property Value As Object

        Public Sub New(ByVal logicalOperator As LogicalOperator, ByVal openParens As Integer, ByVal closeParens As Integer, ByVal column As CriteriaColumn, ByVal [operator] As OperatorEnum, ByVal value As Object)
            Me.LogicalOperator = logicalOperator
            Me.OpenParens = openParens
            Me.CloseParens = closeParens
            Me.Column = column
            Me.Operator = [operator]
            Me.Value = value
        End Sub

        ''' <summary>
        ''' Each criterion is tested here in memory against the value the field descriptor reads
        ''' from the record, whereas the host runs look-ups as database queries. Text compares
        ''' without regard to case. On a date field, an empty value or a wanted value that is not a
        ''' date makes every operator other than NotEqualTo false.
        ''' </summary>
        Friend Function Matches(ByVal record As Object) As Boolean
            Dim field As Object = Column.FieldDescriptor.GetValue(record)
            Dim text As String = If(field Is Nothing OrElse TypeOf field Is DBNull, "", field.ToString())
            Select Case [Operator]
                Case OperatorEnum.IsEmpty
                    Return text = ""
                Case OperatorEnum.IsNotEmpty
                    Return text <> ""
            End Select
            Dim wanted As Object = Value
            If TypeOf wanted Is ValueEnum Then
                Select Case CType(wanted, ValueEnum)
                    Case ValueEnum.Yes : wanted = True
                    Case ValueEnum.No : wanted = False
                    Case Else : wanted = ""
                End Select
            End If
            Dim order As Integer
            Dim dateKinds As Act.Framework.Database.FieldDataType() = {Act.Framework.Database.FieldDataType.DateOnly, Act.Framework.Database.FieldDataType.TimeOnly,
                Act.Framework.Database.FieldDataType.DateAndTime, Act.Framework.Database.FieldDataType.AnnualEvent}
            If dateKinds.Contains(Column.FieldDescriptor.DataType) OrElse TypeOf field Is Date OrElse TypeOf wanted Is Date Then
                If text = "" OrElse Not IsDate(wanted) Then Return [Operator] = OperatorEnum.NotEqualTo
                order = Date.Compare(CDate(field), CDate(wanted))
            ElseIf TypeOf wanted Is Boolean Then
                order = If(CBool(If(text = "", False, field)) = CBool(wanted), 0, 1)
            Else
                order = String.Compare(text, If(wanted Is Nothing, "", wanted.ToString()), StringComparison.OrdinalIgnoreCase)
            End If
            Select Case [Operator]
                Case OperatorEnum.EqualTo : Return order = 0
                Case OperatorEnum.NotEqualTo : Return order <> 0
                Case OperatorEnum.Contains : Return text.IndexOf(CStr(wanted), StringComparison.OrdinalIgnoreCase) >= 0
                Case OperatorEnum.StartsWith : Return text.StartsWith(CStr(wanted), StringComparison.OrdinalIgnoreCase)
                Case OperatorEnum.LessThan : Return order < 0
                Case OperatorEnum.GreaterThan : Return order > 0
            End Select
            Return False
        End Function
    End Class

    ''' <summary>A search over records of one kind: Criteria joined by their operators and brackets.</summary>
    Public Class Lookup
        Private ReadOnly Records As IEnumerable
        Private ReadOnly Conditions As Criteria()

        Friend Sub New(ByVal records As IEnumerable, ByVal conditions As Criteria())
            Me.Records = records
            Me.Conditions = conditions
        End Sub

        Friend Function Find(ByVal sorts As Act.Shared.Collections.SortCriteria()) As List(Of Object)
            Dim found As New List(Of Object)
            For Each record As Object In Records
                If Conditions Is Nothing OrElse Conditions.Length = 0 OrElse Evaluate(Tokens(record), 0).Value Then found.Add(record)
            Next
            If sorts IsNot Nothing Then
                For Each sort As Act.Shared.Collections.SortCriteria In sorts.Reverse()
                    Dim ordered As IEnumerable(Of Object) = If(sort.Direction = ListSortDirection.Ascending,
                        found.OrderBy(Function(r) sort.Field.GetValue(r)), found.OrderByDescending(Function(r) sort.Field.GetValue(r)))
                    found = ordered.ToList()
                Next
            End If
            Return found
        End Function

        ' The criteria as a token list: "(", True or False, ")", "And", "Or". Empty slots are left out.
        Private Function Tokens(ByVal record As Object) As List(Of Object)
            Dim list As New List(Of Object)
            Dim present As Criteria() = Conditions.Where(Function(c) c IsNot Nothing).ToArray()
            For index As Integer = 0 To present.Length - 1
                Dim current As Criteria = present(index)
                For count As Integer = 1 To current.OpenParens : list.Add("(") : Next
                list.Add(current.Matches(record))
                For count As Integer = 1 To current.CloseParens : list.Add(")") : Next
                If index < present.Length - 1 Then list.Add(If(current.LogicalOperator = LogicalOperator.Or, "Or", "And"))
            Next
            Return list
        End Function

        ' Or joins terms and And joins factors; a factor is a value or a bracketed expression.
        ' Returns the value and the position after it.
        Private Function Evaluate(ByVal list As List(Of Object), ByVal position As Integer) As KeyValuePair(Of Integer, Boolean)
            Dim result As Boolean = False
            Dim term As Boolean = True
            Do While position < list.Count
                Dim value As Boolean
                If "(".Equals(list(position)) Then
                    Dim inner As KeyValuePair(Of Integer, Boolean) = Evaluate(list, position + 1)
                    value = inner.Value
                    position = inner.Key + 1
                Else
                    value = CBool(list(position))
                    position += 1
                End If
                term = term And value
                If position >= list.Count OrElse ")".Equals(list(position)) Then Exit Do
                If "Or".Equals(list(position)) Then
                    result = result Or term
                    term = True
                End If
                position += 1
            Loop
            Return New KeyValuePair(Of Integer, Boolean)(position, result Or term)
        End Function
    End Class
End Namespace
