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
	''' Turns raw value o into the typed value for field e, which is late-bound. Empty, null and
	''' unconvertible input gives Nothing, except for booleans.
	''' </summary>
	Function ConvertValue(ByVal e As Object, ByVal o As Object) As Object
		Try
		' Any error in this first pass is swallowed, and conversion continues with the Select Case
		' below.
		Try
			If e.DataType <> Framework.Database.FieldDataType.Boolean And e.DataType <> Framework.Database.FieldDataType.DateOnly _
			 And e.DataType <> Framework.Database.FieldDataType.TimeOnly And e.DataType <> Framework.Database.FieldDataType.DateAndTime Then
				If o Is Nothing Then Return Nothing
				If TypeOf (o) Is DBNull Then Return Nothing
				If TypeOf (o) Is String And o = "" Then Return Nothing
				If TypeOf (o) Is String And o = String.Empty Then Return Nothing
			ElseIf e.DataType = Framework.Database.FieldDataType.DateOnly Or e.DataType = Framework.Database.FieldDataType.TimeOnly _
			 Or e.DataType = Framework.Database.FieldDataType.DateAndTime Then
				If o Is Nothing Then Return Nothing
				Try
					Dim d As DateTime = CDate(o)
				Catch ex As Exception
					Return Nothing
				End Try
			ElseIf e.DataType = Framework.Database.FieldDataType.Boolean Then
				' Booleans never yield Nothing here. Text like "yes" makes Convert.ToBoolean
				' throw, and the result is False.
				Try
					Return Convert.ToBoolean(o)
				Catch ex As Exception
					Return False
				End Try
			ElseIf CType(e, MutableEntityFieldDescriptor).TableName = "Opportunity" And CType(e, MutableEntityFieldDescriptor).FullName = "Status" Then
				Select Case Convert.ToString(o)
					Case "Open" : Return Opportunities.OpportunityStatus.Open
					Case "Won" : Return Opportunities.OpportunityStatus.Won
					Case "Lost" : Return Opportunities.OpportunityStatus.Lost
					Case "Inactive" : Return Opportunities.OpportunityStatus.Inactive
				End Select
			Else
				If o Is Nothing Then Return Nothing
				If TypeOf (o) Is DBNull Then Return Nothing
				If TypeOf (o) Is String And o = "" Then Return Nothing
				If TypeOf (o) Is String And o = String.Empty Then Return Nothing
			End If
		Catch : End Try

		Select Case e.DataType
			Case Framework.Database.FieldDataType.DateAndTime
				Try
					Dim t As DateTime = CDate(o)
					' And binds tighter than Or, so this drops 1 Jan 1900 and any year after 2200.
					' Only the date is checked, so 1900-01-01 14:30 also becomes Nothing.
					If t.Day = 1 And t.Month = 1 And t.Year = 1900 Or t.Year > 2200 Then Return Nothing
					Return CDate(o)
				Catch ex As Exception
					Return Nothing
				End Try
			Case Framework.Database.FieldDataType.Enumeration
				Try

				If CType(e, MutableEntityFieldDescriptor).FullName = "Gender" And CType(e, MutableEntityFieldDescriptor).TableName = "Contact" Then
					Return Convert.ToString(o)
				ElseIf CType(e, MutableEntityFieldDescriptor).FullName = "Gender" And CType(e, MutableEntityFieldDescriptor).TableName = "Opportunity" Then
				End If
				Return Convert.ToString(o)
				Catch ex As Exception
					Return Convert.ToString(o)
				End Try
			Case Framework.Database.FieldDataType.Currency
				' Non-numeric text makes CDec throw. The outer Catch then returns Nothing.
				Return CDec(o)
			Case Framework.Database.FieldDataType.DateOnly
				Try
					Dim t As DateTime = CDate(o)
					If t.Day = 1 And t.Month = 1 And t.Year = 1900 Or t.Year > 2200 Then Return Nothing
					Return CDate(o)
				Catch ex As Exception
					Return Nothing
				End Try
			Case Framework.Database.FieldDataType.TimeOnly
				Try
				Dim t As DateTime = CDate(o)
				If t.Day = 1 And t.Month = 1 And t.Year = 1900 Or t.Year > 2200 Then Return Nothing
				Return CDate(o)
				Catch ex As Exception
					Return Nothing
				End Try
			Case Framework.Database.FieldDataType.Decimal
				Return CDec(o)
			Case Framework.Database.FieldDataType.Text
				Return Convert.ToString(o)
			Case Framework.Database.FieldDataType.Rtf
				Return Convert.ToString(o)
			Case Framework.Database.FieldDataType.ExtendedText
				Return Convert.ToString(o)
			Case Framework.Database.FieldDataType.EMail
				Return Convert.ToString(o)
			Case Framework.Database.FieldDataType.List
				Try
				' Opportunity status text becomes OpportunityStatus. Text matching none of the
				' four cases skips every Return and ends at the final Return Nothing.
				If CType(e, MutableEntityFieldDescriptor).TableName = "Opportunity" And CType(e, MutableEntityFieldDescriptor).FullName = "Status" Then
					Select Case Convert.ToString(o)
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
					Return CStr(o)
					End If
				Catch ex As Exception
					Return CStr(o)
				End Try
			Case Framework.Database.FieldDataType.Website
				Return Convert.ToString(o)
			Case Framework.Database.FieldDataType.AnnualEvent
				' Unlike the other date types, annual events skip the 1900/2200 placeholder check.
				Return CDate(o)
			Case Framework.Database.FieldDataType.Phone
				Return Convert.ToString(o)
			Case Framework.Database.FieldDataType.ExternalLink
				Return Convert.ToString(o)
			Case Framework.Database.FieldDataType.Boolean
				Return Convert.ToBoolean(o)
			Case Else
				Return Convert.ToString(o)
		End Select
		Catch ex As Exception
			Return Nothing
		End Try
		Return Nothing

	End Function

	''' <summary>
	''' Dispatches on the exact runtime type name. A type with any other name is left unchanged. If
	''' o is not a User, the cast throws.
	''' </summary>
	Sub AssignOwner(ByRef e As Object, ByVal o As Object)

		Dim me_ As String = e.GetType.Name
		Dim l As User = o

		Select Case me_
			Case "Note"
				DirectCast(e, Note).Owner = l
			Case "Opportunity"
				Dim p As Opportunity = e
				' Opportunity owner is set through SetValue with the owner field name, not an
				' Owner property.
				p.SetValue(OpportunityEntity.FIELDNAME_OWNER, l)
			Case "Company"
				Dim p As Company = e
				p.Owner = l
			Case "Contact"
				Dim p As Contact = e
				p.Owner = l
			Case "Group"
				Dim p As Group = e
				p.Owner = l
			Case "History"
				Dim p As History = e
				p.Owner = l
		End Select

	End Sub
End Module
End Namespace
