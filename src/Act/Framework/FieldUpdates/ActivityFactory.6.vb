' Turns parallel arrays of search terms into ACT! query criteria. Each index of the keys, values,
' logical-operator, operator and bracket arrays describes one criterion, so every array must be at
' least as long as keys. BuildGroupList resolves each key to a table and field column, runs a
' group lookup over the criteria and returns the matching groups. BuildCriteria resolves a key
' either through a contact field descriptor, through table and field names, or by matching the
' display names returned by GetCriteriaColumns, and converts each value to suit the field's data
' type.
Imports System.Collections.Generic
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Database
Imports Act.Framework.Groups
Imports Act.Framework.Lookups
Imports Act.Framework.MetaData
Imports Act.Shared.Collections


Namespace Act.Framework.FieldUpdates
Partial Module ActivityFactory


	''' <summary>
	''' Builds one Criteria per key and returns the groups matched by the whole set, sorted when
	''' sortOrder is given; keys and values must be Object arrays and the operator and bracket
	''' arrays Byte arrays.
	''' </summary>
	Public Function BuildGroupList(ByVal keys As Object, ByVal values As Object, ByVal logicalOperators As Object, ByVal operators As Object, ByVal openBrackets As Object, ByVal closeBrackets As Object, Optional ByVal sortOrder() As SortCriteria = Nothing) As GroupList

		Dim groups As GroupList
		Dim lookup As GroupLookup
		Dim column As CriteriaColumn
		Dim results As Criteria()
		Dim message As String
		Dim fieldName As String
		Dim tableName As String
		Dim index As Integer
		Dim maxLength As Integer


		results = New Criteria(DirectCast(keys, Array).Length - 1) {}

		For index = 0 To DirectCast(keys, Array).Length - 1

			message = String.Format(DecodeString(9870), DirectCast(keys, Object())(index))

			' Both the field name and the table name come from the same key, split by the same
			' delimiter and flags.
			fieldName = RetrieveFieldName(DirectCast(keys, Object())(index), DecodeString(1648), False, False, False)
			tableName = RetrieveTableName(DirectCast(keys, Object())(index), DecodeString(1648), False, False, False)

			message = DecodeString(9984) & tableName & "." & fieldName
			column = DirectCast(ActFramework.Lookups.GetCriteriaColumn(tableName, fieldName, True), CriteriaColumn)

			message = DecodeString(10036) & CStr(index) & DecodeString(6194)

			' A non-empty value becomes the criterion value, truncated to the field length when
			' that length is known.
			If CStr(DirectCast(values, Object())(index)) <> "" Then
				maxLength = -1

				' If reading the descriptor length throws, maxLength stays -1 and the value is
				' passed in full.
				Try
					If column.FieldDescriptor.Length > 0 Then
						maxLength = column.FieldDescriptor.Length
					End If
				Catch ex As Exception
				End Try

				' For a field of length 5, the value "ABCDEFGH" becomes "ABCDE".
				If maxLength > -1 Then
					results(index) = New Criteria(CType(DirectCast(logicalOperators, Byte())(index), LogicalOperator), DirectCast(openBrackets, Byte())(index), DirectCast(closeBrackets, Byte())(index), column, CType(DirectCast(operators, Byte())(index), OperatorEnum), Mid(CStr(DirectCast(values, Object())(index)), 1, maxLength))
				Else
					results(index) = New Criteria(CType(DirectCast(logicalOperators, Byte())(index), LogicalOperator), DirectCast(openBrackets, Byte())(index), DirectCast(closeBrackets, Byte())(index), column, CType(DirectCast(operators, Byte())(index), OperatorEnum), DirectCast(values, Object())(index))
				End If
			ElseIf DirectCast(operators, Byte())(index) = 100 Then
				results(index) = New Criteria(CType(DirectCast(logicalOperators, Byte())(index), LogicalOperator), DirectCast(openBrackets, Byte())(index), DirectCast(closeBrackets, Byte())(index), column, CType(100, OperatorEnum), CType(100, ValueEnum))
			Else
				results(index) = New Criteria(CType(DirectCast(logicalOperators, Byte())(index), LogicalOperator), DirectCast(openBrackets, Byte())(index), DirectCast(closeBrackets, Byte())(index), column, CType(101, OperatorEnum), CType(100, ValueEnum))
			End If
		Next

		' The lookup runs over every criterion in results at once, so bracket and logical-operator
		' bytes combine across indexes.
		lookup = DirectCast(ActFramework.Lookups.LookupGroupsReplace(results), GroupLookup)

		If sortOrder Is Nothing Then
			groups = DirectCast(lookup.GetGroups(Nothing), GroupList)
		Else
			groups = DirectCast(lookup.GetGroups(sortOrder), GroupList)
		End If

		Return groups

	End Function

	''' <summary>
	''' Returns the Contact entity's criteria columns whose display name contains either of the two
	''' fixed substrings, in their original order.
	''' </summary>
	Public Function GetCriteriaColumns() As CriteriaColumn()

		Dim result As List(Of CriteriaColumn)
		Dim index As Integer
		Dim columns As CriteriaColumn()
		Dim contactEntity As Entity

		contactEntity = DirectCast(ActFramework.MetaData.Entities("Contact"), Entity)

		columns = DirectCast(ActFramework.Lookups.GetCriteriaColumns(contactEntity), CriteriaColumn())

		result = New List(Of CriteriaColumn)()

		For index = 0 To columns.Length - 1

			If columns(index).DisplayName.Contains("DatabaseCustomisation") Or columns(index).DisplayName.Contains("BinderKey") Then

				result.Add(columns(index))
			End If
		Next

		Return result.ToArray()

	End Function

	''' <summary>
	''' Copies the elements of an Object array into a new ArrayList in the same order, returned
	''' typed as Object.
	''' </summary>
	Friend Function ToArrayList(ByVal items As Object, ByVal option1 As Boolean, ByVal option2 As Boolean, ByVal option3 As Boolean) As Object

		Dim result As System.Collections.ArrayList
		Dim index As Integer

		result = New System.Collections.ArrayList()

		For index = 0 To DirectCast(items, Array).Length - 1

			result.Add(DirectCast(items, Object())(index))

		Next

		Return result

	End Function

	''' <summary>
	''' Returns a Criteria array indexed like keys, or Nothing when any key is blank. It may rewrite
	''' entries of the caller's operators and values arrays.
	''' </summary>
	Public Function BuildCriteria(ByVal keys As Object, ByVal values As Object, ByVal logicalOperators As Object, ByVal operators As Object, ByVal openBrackets As Object, ByVal closeBrackets As Object, Optional ByVal sortOrder() As SortCriteria = Nothing) As Criteria()

		Dim message As String
		Dim column As CriteriaColumn
		Dim results As Criteria()
		Dim details As String
		Dim fieldName As String
		Dim tableName As String
		Dim index As Integer
		Dim value As Object

		message = DecodeString(11300)

		column = Nothing

		results = New Criteria(DirectCast(keys, Array).Length - 1) {}

		details = ""

		Try
			message = "BD with following unique keys could not be populated. "
			For index = 0 To DirectCast(keys, Array).Length - 1
				message = String.Format(DecodeString(9870), Convert.ToString(DirectCast(keys, Object())(index)))

				' A single blank key aborts the whole build; no partial array is returned.
				If Convert.ToString(DirectCast(keys, Object())(index)).Trim() = "" Then
					Return Nothing
				End If

				' Keys that contain the decoded token or start with "Van_" skip the descriptor
				' lookup and are matched by display name further down.
				If Not Convert.ToString(DirectCast(keys, Object())(index)).Contains(DecodeString(11802)) And Mid(Convert.ToString(DirectCast(keys, Object())(index)), 1, 4) <> "Van_" Then
					Dim descriptor As ContactFieldDescriptor
					' The descriptor lookup is tried first; table and field names are used only
					' when it yields no column.
					descriptor = DirectCast(GetFieldDescriptor(Convert.ToString(DirectCast(keys, Object())(index)), "$#@!", False, True), ContactFieldDescriptor)

					column = Nothing
					If Not descriptor Is Nothing Then
						column = DirectCast(ActFramework.Lookups.GetCriteriaColumn(descriptor), CriteriaColumn)
					End If

					If column Is Nothing Then
						fieldName = Convert.ToString(RetrieveFieldName(DirectCast(keys, Object())(index), "$#@!", True, False, False))
						tableName = Convert.ToString(RetrieveTableName(DirectCast(keys, Object())(index), "$#@!", True, False, False))

						message = DecodeString(9984) & tableName & "." & fieldName
						column = DirectCast(ActFramework.Lookups.GetCriteriaColumn(tableName, fieldName, True), CriteriaColumn)
					End If

					message = DecodeString(10036) & CStr(index) & DecodeString(6194)
					' Operators 100 and 101 always take ValueEnum 100, whatever value was
					' supplied.
					If DirectCast(operators, Byte())(index) = 100 Or DirectCast(operators, Byte())(index) = 101 Then
						value = CType(100, ValueEnum)
					ElseIf Len(Trim(Convert.ToString(DirectCast(values, Object())(index)))) = 0 Then
						value = CType(100, ValueEnum)
						If DirectCast(operators, Byte())(index) <> 100 Then
							DirectCast(operators, Byte())(index) = 101
						End If
					Else

						If Not descriptor Is Nothing Then
							Select Case descriptor.DataType

								' Data type 0 is read as a Boolean: a value of True gives
								' ValueEnum 1 and False gives ValueEnum 2, and the result is
								' written back into values.
								Case CType(0, FieldDataType)
									If Convert.ToBoolean(DirectCast(values, Object())(index)) Then
										value = CType(1, ValueEnum)
									Else
										value = CType(2, ValueEnum)
									End If

									Try
										DirectCast(values, Object())(index) = value
									Catch exValue As Exception
									End Try

								Case Else
									' Dates are turned into text by ToString, so their format
									' follows the current culture.
									If TypeOf DirectCast(values, Object())(index) Is DateTime Or TypeOf DirectCast(values, Object())(index) Is Date Then
										value = CDate(DirectCast(values, Object())(index)).ToString()

									ElseIf TypeOf DirectCast(values, Object())(index) Is String Then
										' For a field of length 3, the string "Sydney" becomes
										' "Syd".
										If column.FieldDescriptor.Length > 0 Then
											value = Mid(CStr(DirectCast(values, Object())(index)), 1, column.FieldDescriptor.Length)
										Else
											value = CStr(DirectCast(values, Object())(index))

										End If
									ElseIf column.FieldDescriptor.Length > 0 Then
										value = Mid(CStr(DirectCast(values, Object())(index)), 1, column.FieldDescriptor.Length)
									Else
										value = Convert.ToString(DirectCast(values, Object())(index))

									End If

							End Select
						Else
							' Nothing marks a key with no descriptor. Its slot in results stays
							' Nothing.
							value = Nothing
						End If
					End If

				Else
					column = Nothing
					For Each candidate As CriteriaColumn In DirectCast(GetCriteriaColumns(), CriteriaColumn())
						' Both sides go through RemoveTokens, and the first match wins. If nothing
						' matches, column stays Nothing, yet a criterion is still built with the
						' value as a string.
						If RemoveTokens(candidate.DisplayName.Trim()) = RemoveTokens(DirectCast(keys, Object())(index)) Or RemoveTokens(candidate.FieldDescriptor.Name) = RemoveTokens(DirectCast(keys, Object())(index)) Then
							column = candidate
							Exit For
						End If
					Next
					value = Convert.ToString(DirectCast(values, Object())(index))
				End If

				' Slots whose value is Nothing stay Nothing in results.
				If value IsNot Nothing Then
					results(index) = New Criteria(CType(DirectCast(logicalOperators, Byte())(index), LogicalOperator), DirectCast(openBrackets, Byte())(index), DirectCast(closeBrackets, Byte())(index), column, CType(DirectCast(operators, Byte())(index), OperatorEnum), value)
				End If
			Next

			Try
				' The last criterion's logical operator is set to 0. If the array is empty or the
				' last slot is Nothing, the exception is caught and results is returned unchanged.
				results(results.Length - 1).LogicalOperator = CType(0, LogicalOperator)
			Catch exLast As Exception
			End Try

			Return results
		Catch ex As Exception
			' On failure, one line of details is built per index from the input arrays for the
			' error message.
			For index = 0 To results.Length - 1

				details = details & DecodeString(10180) & CStr(index) & DecodeString(10202) & DirectCast(logicalOperators, LogicalOperator())(index).ToString() & DecodeString(10240) & CStr(DirectCast(openBrackets, Byte())(index)) & DecodeString(10250) & CStr(DirectCast(closeBrackets, Byte())(index)) & DecodeString(10262) & DirectCast(DirectCast(keys, Object())(index), String) & DecodeString(5512) & DirectCast(operators, OperatorEnum())(index).ToString() & DecodeString(5512) & DirectCast(values, Object())(index) & DecodeString(6194) & DecodeString(4608)
			Next

			Try
				' The message shows the exception text, the last step recorded in message, the
				' per-index details, the criteria count and the stack trace.
				MsgBox(DecodeString(11742) & ex.Message & DecodeString(1428) & message & DecodeString(4608) & details & DecodeString(10272) & CStr(results.Length) & DecodeString(11858) & ex.StackTrace, MsgBoxStyle.OkOnly, Nothing)
			Catch exMessage As Exception
				' If the message box itself fails, the original exception is thrown instead.
				Throw ex
			End Try
		End Try
		' Reached only after the error message has been shown.
		Return Nothing
	End Function

End Module
End Namespace
