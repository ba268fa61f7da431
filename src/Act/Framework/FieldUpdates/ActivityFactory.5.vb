' Builds and updates records through CurrentFramework: CreateOpportunity resolves a sales stage
' from process and stage indices, sets each property of a new opportunity, attaches products and
' an owner, and saves it. FillCompanyFields copies non-blank values from a CompanyFieldSet onto a
' record under a fill-empty-or-match rule and then commits the record once. FindCompany builds a
' single equality criterion from a field descriptor and returns the first company found.
Imports Act.Framework.Companies
Imports Act.Framework.Lookups
Imports Act.Framework.Opportunities
Imports Act.Framework.Users

Namespace Act.Framework.FieldUpdates
Partial Friend Module ActivityFactory

	''' <summary>
	'''	Utility method to create a new Opportunity.
	'''	</summary>
	'''	<param name="processIndex">Sales Process index</param>
	'''	<param name="stageIndex">The process's stage index.</param>
	'''	<returns>A new Opportunity.</returns>
	Public Function CreateOpportunity(ByVal record As Object, ByVal target As Object, ByVal index As Integer, ByVal closeDate As Date, _
			ByVal isPrivate As Boolean, ByVal processIndex As Integer, ByVal stageIndex As Integer, ByVal probability As Double, _
			Optional ByVal products() As Product = Nothing, Optional ByVal amounts() As Double = Nothing, _
			Optional ByVal ownerName As String = "") As Opportunity

		Dim newOpportunity As Opportunity = Nothing
		' The stage is found by indexing the process array with processIndex and that process's
		' stages with stageIndex; this line is outside any Try, so an out-of-range index throws to
		' the caller before anything is created.
		Dim targetStage As Stage = CType(CType(GetStages(CType(CurrentFramework.Opportunities.GetProcesses(), Object())(processIndex)), Object())(stageIndex), Stage)
		' Create the entity.
		Try
			' If creation fails, newOpportunity stays Nothing, each later member access fails
			' inside its own Try, and the function returns Nothing.
			newOpportunity = CType(CurrentFramework.EntityFactory.NewOpportunity, Opportunity)
		Catch ex As Exception
		End Try
		' Every step has its own Try, so a failure in one step skips only that step and the
		' remaining properties are still set.
		Try
			SetDWO(newOpportunity, target)
		Catch ex As Exception
		End Try
		Try
			newOpportunity.Status = OpportunityStatus.Open
		Catch ex As Exception
		End Try
		Try
			newOpportunity.Stage = targetStage
		Catch ex As Exception
		End Try
		Try
			newOpportunity.EndDate = closeDate
		Catch ex As Exception
		End Try
		Try
			newOpportunity.IsPrivate = isPrivate
		Catch ex As Exception
		End Try
		Try
			' Existing products are cleared first so the opportunity holds only the products
			' passed in.
			newOpportunity.ClearProducts()
		Catch ex As Exception
		End Try
		Dim currentProduct As Product
		Try
			If products IsNot Nothing Then
				For productIndex As Integer = 0 To products.Length - 1
					currentProduct = products(productIndex)
					' amounts is read in parallel with products, so amounts(i) is the budget for
					' products(i); if amounts is Nothing or shorter, the exception moves control
					' to the fallback below.
					newOpportunity.AddProduct(currentProduct, amounts(productIndex))
				Next
			End If
		Catch ex As Exception
			' The fallback builds OpportunityProduct items from the custom entity manager, copying
			' Name, Price, ItemNumber and Cost and taking Budget from amounts, then adds them all
			' in one AddProducts call.
			Try
				Dim productList As New List(Of Object)
				Dim productFactory As Object = CurrentFramework.CustomEntities.GetManager(Of OpportunityProduct)("OpportunityProducts")
				Dim productItem As Object
				For productIndex As Integer = 0 To products.Length - 1
					productItem = productFactory.NewItem
					productItem.Name = products(productIndex).Name
					productItem.Price = products(productIndex).Price
					productItem.Budget = amounts(productIndex)
					productItem.ItemNumber = products(productIndex).ItemNumber
					productItem.Cost = products(productIndex).Cost
					productList.Add(productItem)
				Next
				newOpportunity.AddProducts(productList.ToArray(), Nothing)
			Catch ex2 As Exception
			End Try
		End Try
		Try
			' The owner is looked up by ownerName; if the lookup or the assignment fails, the
			' owner is left unchanged.
			Dim owner As User = CType(CurrentFramework.Users.GetUser(ownerName), User)
			Try
				newOpportunity.SetOwnerUser(owner, CurrentFramework.CurrentUser)
			Catch ex As Exception
			End Try
		Catch ex As Exception
		End Try
		Try
			newOpportunity.Probability = probability
		Catch ex As Exception
		End Try
		Try
			' A failed save is swallowed, so the caller can receive an opportunity that was not
			' saved.
			SaveRecord(newOpportunity, GetSaveOptions())
		Catch ex As Exception
		End Try
		Return newOpportunity
	End Function

	''' <summary>
	'''	Utility method to fill the fields of a Company.
	'''	</summary>
	'''	<param name="fields">A CompanyFieldSet object containing the information to copy.</param>
	'''	<returns>The filled Company.</returns>
	Public Function FillCompanyFields(ByVal record As Object, ByVal fields As CompanyFieldSet) As Company
		Dim index As Integer
		If fields.MatchValue = "" Then fields.MatchValue = ""
		' The user is written only when the new name is non-blank and differs from the record's
		' current user.
		If Trim(fields.UserName) <> "" And GetRecordUser(record) <> fields.UserName Then
			UpdateField(record, "User", fields.UserName, False, False, False)
		End If
		' Each field is written only when the new value is non-blank and either the record's value
		' is empty or CDate(MatchValue) equals the comparison value; because And evaluates both
		' sides, CDate runs for every field, and a MatchValue it cannot convert raises an
		' exception.
		If Trim(fields.Espouse) <> "" And (GetFieldValue(record, "Espouse", False, False, True) = "" Or CDate(fields.MatchValue) = GetFieldValue(record, "", False, False, True)) Then
			UpdateField(record, "Espouse", fields.Espouse, False, False, False)
		End If
		If Trim(fields.Category) <> "" And (GetFieldValue(record, "", False, False, True) = "" Or CDate(fields.MatchValue) = GetFieldValue(record, "", False, False, True)) Then
			UpdateField(record, "", fields.Category, False, False, False)
		End If
		If Trim(fields.Origin) <> "" And (GetFieldValue(record, "Origin", False, False, True) = "" Or CDate(fields.MatchValue) = GetFieldValue(record, "", False, False, True)) Then
			UpdateField(record, "Origin", fields.Origin, False, False, False)
		End If
		If Trim(fields.Industry) <> "" And (GetFieldValue(record, "Industry", False, False, True) = "" Or CDate(fields.MatchValue) = GetFieldValue(record, "", False, False, True)) Then
			UpdateField(record, "Industry", fields.Industry, False, False, False)
		End If
		If Trim(fields.WebSite) <> "" And (GetFieldValue(record, "WebSite", False, False, True) = "" Or CDate(fields.MatchValue) = GetFieldValue(record, "", False, False, True)) Then
			UpdateField(record, "WebSite", fields.WebSite, False, False, False)
		End If
		If Trim(fields.Revenue) <> "" And (GetFieldValue(record, "Revenue", False, False, True) = "" Or CDate(fields.MatchValue) = GetFieldValue(record, "", False, False, True)) Then
			UpdateField(record, "Revenue", fields.Revenue, False, False, False)
		End If
		If Trim(fields.Region) <> "" And (GetFieldValue(record, "", False, False, True) = "" Or CDate(fields.MatchValue) = GetFieldValue(record, "", False, False, True)) Then
			UpdateField(record, "", fields.Region, False, False, False)
		End If
		If Trim(fields.Employees) <> "" And (GetFieldValue(record, "Employees", False, False, True) = "" Or CDate(fields.MatchValue) = GetFieldValue(record, "", False, False, True)) Then
			UpdateField(record, "Employees", fields.Employees, False, False, False)
		End If
		If fields.CustomFieldNames IsNot Nothing Then
			' With a non-empty MatchValue, custom fields follow the same rule; with an empty one,
			' they are filled only where the record's value is empty, and CDate is never called.
			For index = 0 To fields.CustomFieldCount() - 1
				If fields.MatchValue <> "" Then
					If fields.CustomFieldValues(index) <> "" And (GetFieldValue(record, fields.CustomFieldNames(index), False, False, True) = "" Or CDate(fields.MatchValue) = GetFieldValue(record, "", False, False, True)) Then
						UpdateField(record, fields.CustomFieldNames(index), fields.CustomFieldValues(index), False, False, False)
					End If
				ElseIf fields.CustomFieldValues(index) <> "" And GetFieldValue(record, fields.CustomFieldNames(index), False, False, True) = "" Then
					UpdateField(record, fields.CustomFieldNames(index), fields.CustomFieldValues(index), False, False, False)
				End If
			Next
		End If
		' All updates are committed together once, after every field has been considered.
		CommitRecord(record)

		' The cast requires record to be a Company.
		Return CType(record, Company)
	End Function

	''' <summary>
	'''	Utility method to find a Company by a field value.
	'''	</summary>
	'''	<returns>The first matching Company, or Nothing.</returns>
	Public Function FindCompany(ByVal source As Object, ByVal value As Object) As Company
		Dim foundCompany As Company
		Dim companies As CompanyList
		Dim column As CriteriaColumn
		Dim conditions() As Criteria
		Dim descriptor As CompanyFieldDescriptor
		descriptor = CType(GetFieldDescriptor(source, "", False, False), CompanyFieldDescriptor)
		If descriptor Is Nothing Then
			' If no descriptor is found with the last flag False, the lookup is retried with it
			' True.
			descriptor = CType(GetFieldDescriptor(source, "", False, True), CompanyFieldDescriptor)
		End If
		column = CType(CurrentFramework.Lookups.GetCriteriaColumn(descriptor), CriteriaColumn)
		' The single criterion, with LogicalOperator.End, matches companies whose column equals
		' value.
		conditions = New Criteria() {New Criteria(LogicalOperator.[End], 0, 0, column, OperatorEnum.EqualTo, value)}
		companies = CType(CurrentFramework.Lookups.LookupCompanies(conditions).GetCompanies(Nothing), CompanyList)
		If companies IsNot Nothing And companies.Count > 0 Then
			' Only the first company in the returned list is used; any other matches are ignored.
			foundCompany = CType(companies(0), Company)
		Else
			foundCompany = Nothing
		End If
		Return foundCompany
	End Function

End Module
End Namespace
