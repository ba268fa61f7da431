' Converts raw input into a value typed for a field's data type, and sets the owner user on
' several kinds of record. ConvertValue first screens the input by data type and returns early for
' null, blank or unparseable values. A second pass then picks a conversion for each data type, and
' any exception in that pass yields Nothing. AssignOwner chooses its cast from the record's short
' runtime type name and writes the owner either through an Owner property or, for opportunities,
' through a field value. The two methods share no state and can be called in either order.
Imports Act.Framework
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Histories
Imports Act.Framework.MutableEntities
Imports Act.Framework.Notes
Imports Act.Framework.Opportunities
Imports Act.Framework.Users

Namespace Act.Framework.FieldUpdates
Partial Friend Module ActivityFactory
	
	''' <summary>
	''' Turns the raw value into the typed value for the field, which is late-bound. Empty, null
	''' and unconvertible input gives Nothing, except for booleans.
	''' </summary>
	Function ConvertValue(ByVal field As Object, ByVal value As Object) As Object
		' The outer handler turns any failure in the typed pass below into Nothing, for example
		' CDec on "abc".
		Try
		' This is the screening pass. Its empty catch swallows errors from reading the late-bound
		' DataType, so control still reaches the typed pass.
		Try
			' Fields that are neither boolean nor date-like return Nothing for Nothing, DBNull or
			' an empty string before any conversion runs.
			If field.DataType <> Framework.Database.FieldDataType.Boolean And field.DataType <> Framework.Database.FieldDataType.DateOnly _
			 And field.DataType <> Framework.Database.FieldDataType.TimeOnly And field.DataType <> Framework.Database.FieldDataType.DateAndTime Then
				If value Is Nothing Then Return Nothing
				If TypeOf (value) Is DBNull Then Return Nothing
				If TypeOf (value) Is String And value = "" Then Return Nothing
				If TypeOf (value) Is String And value = String.Empty Then Return Nothing
			ElseIf field.DataType = Framework.Database.FieldDataType.DateOnly Or field.DataType = Framework.Database.FieldDataType.TimeOnly _
			 Or field.DataType = Framework.Database.FieldDataType.DateAndTime Then
				' Date-like fields return Nothing when CDate cannot parse the value, so the typed
				' pass only sees parseable dates.
				If value Is Nothing Then Return Nothing
				Try
					Dim d As DateTime = CDate(value)
				Catch ex As Exception
					Return Nothing
				End Try
			ElseIf field.DataType = Framework.Database.FieldDataType.Boolean Then
				' Booleans never reach the typed pass. Unparseable text such as "yes" gives False
				' rather than Nothing.
				Try
					Return Convert.ToBoolean(value)
				Catch ex As Exception
					Return False
				End Try
			ElseIf CType(field, MutableEntityFieldDescriptor).TableName = "Opportunity" And CType(field, MutableEntityFieldDescriptor).FullName = "Status" Then
				Select Case Convert.ToString(value)
					Case "Open" : Return Opportunities.OpportunityStatus.Open
					Case "Won" : Return Opportunities.OpportunityStatus.Won
					Case "Lost" : Return Opportunities.OpportunityStatus.Lost
					Case "Inactive" : Return Opportunities.OpportunityStatus.Inactive
				End Select
			Else
				If value Is Nothing Then Return Nothing
				If TypeOf (value) Is DBNull Then Return Nothing
				If TypeOf (value) Is String And value = "" Then Return Nothing
				If TypeOf (value) Is String And value = String.Empty Then Return Nothing
			End If
		Catch : End Try

		' This is the typed pass. It is reached by every data type except Boolean.
		Select Case field.DataType
			Case Framework.Database.FieldDataType.DateAndTime
				Try
					Dim t As DateTime = CDate(value)
					' And binds tighter than Or, so this rejects exactly day 1, month 1, year
					' 1900, or any year above 2200. A year of 2201 returns Nothing, while day 2 of
					' that same month in 1900 is kept.
					If t.Day = 1 And t.Month = 1 And t.Year = 1900 Or t.Year > 2200 Then Return Nothing
					Return CDate(value)
				Catch ex As Exception
					Return Nothing
				End Try
			Case Framework.Database.FieldDataType.Enumeration
				Try

				' Every branch here returns the value as text, so enumeration fields always come
				' back as a string.
				If CType(field, MutableEntityFieldDescriptor).FullName = "Gender" And CType(field, MutableEntityFieldDescriptor).TableName = "Contact" Then
					Return Convert.ToString(value)
				ElseIf CType(field, MutableEntityFieldDescriptor).FullName = "Gender" And CType(field, MutableEntityFieldDescriptor).TableName = "Opportunity" Then
				End If
				Return Convert.ToString(value)
				Catch ex As Exception
					Return Convert.ToString(value)
				End Try
			Case Framework.Database.FieldDataType.Currency
				' Null and blank input were already screened out, so only non-numeric text like
				' "abc" throws here, into the outer handler.
				Return CDec(value)
			Case Framework.Database.FieldDataType.DateOnly
				Try
					Dim t As DateTime = CDate(value)
					' This uses the same sentinel rule as date-and-time fields.
					If t.Day = 1 And t.Month = 1 And t.Year = 1900 Or t.Year > 2200 Then Return Nothing
					Return CDate(value)
				Catch ex As Exception
					Return Nothing
				End Try
			Case Framework.Database.FieldDataType.TimeOnly
				Try
				Dim t As DateTime = CDate(value)
				' This uses the same sentinel rule as date-and-time fields.
				If t.Day = 1 And t.Month = 1 And t.Year = 1900 Or t.Year > 2200 Then Return Nothing
				Return CDate(value)
				Catch ex As Exception
					Return Nothing
				End Try
			Case Framework.Database.FieldDataType.Decimal
				Return CDec(value)
			Case Framework.Database.FieldDataType.Text
				Return Convert.ToString(value)
			Case Framework.Database.FieldDataType.Rtf
				Return Convert.ToString(value)
			Case Framework.Database.FieldDataType.ExtendedText
				Return Convert.ToString(value)
			Case Framework.Database.FieldDataType.EMail
				Return Convert.ToString(value)
			Case Framework.Database.FieldDataType.List
				Try
				' Only the Opportunity table's Status list maps names to OpportunityStatus. A name
				' outside the four cases falls out of the Select and ends at the final Return
				' Nothing.
				If CType(field, MutableEntityFieldDescriptor).TableName = "Opportunity" And CType(field, MutableEntityFieldDescriptor).FullName = "Status" Then
					Select Case Convert.ToString(value)
						Case "Open"
							Return OpportunityStatus.Open
					Case "Won"
						Return OpportunityStatus.Won
					Case "Lost"
						Return OpportunityStatus.Lost
					Case "Inactive"
						Return OpportunityStatus.Inactive
					End Select
				Else
					' Every other list field keeps its raw text.
					Return CStr(value)
					End If
				Catch ex As Exception
					Return CStr(value)
				End Try
			Case Framework.Database.FieldDataType.Website
				Return Convert.ToString(value)
			Case Framework.Database.FieldDataType.AnnualEvent
				' Annual events get no sentinel filtering. An unparseable value reaches the outer
				' handler and gives Nothing.
				Return CDate(value)
			Case Framework.Database.FieldDataType.Phone
				Return Convert.ToString(value)
			Case Framework.Database.FieldDataType.ExternalLink
				Return Convert.ToString(value)
			Case Framework.Database.FieldDataType.Boolean
				Return Convert.ToBoolean(value)
			Case Else
				Return Convert.ToString(value)
		End Select
		Catch ex As Exception
			Return Nothing
		End Try
		' This is reached only when an Opportunity Status name matches none of the four cases.
		Return Nothing

	End Function

	''' <summary>
	''' Dispatches on the exact runtime type name. A type with any other name is left unchanged. If
	''' owner is not a User, the cast throws.
	''' </summary>
	Sub AssignOwner(ByRef record As Object, ByVal owner As Object)

		' Name is the short type name without its namespace, so only classes named exactly as in
		' the cases below receive an owner.
		Dim typeName As String = record.GetType.Name
		Dim ownerUser As User = owner

		Select Case typeName
			Case "Note"
				DirectCast(record, Note).Owner = ownerUser
			Case "Opportunity"
				Dim p As Opportunity = record
				' Opportunities get their owner through SetValue under the owner field-name
				' constant, rather than through an Owner property.
				p.SetValue(OpportunityEntity.FIELDNAME_OWNER, ownerUser)
			Case "Company"
				Dim p As Company = record
				p.Owner = ownerUser
			Case "Contact"
				Dim p As Contact = record
				p.Owner = ownerUser
			Case "Group"
				Dim p As Group = record
				p.Owner = ownerUser
			Case "History"
				Dim p As History = record
				p.Owner = ownerUser
		End Select

	End Sub
End Module
End Namespace
