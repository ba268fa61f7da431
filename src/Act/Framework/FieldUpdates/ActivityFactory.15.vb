Imports System.Data.SqlClient

Namespace Act.Framework.FieldUpdates
Partial Module ActivityFactory

	''' <summary>
	''' Turns a field value into text, or into the raw looked-up object when asText is False. Fields
	''' named "Value" return at once, and "list:generics" fields read Item or Value. Any other value
	''' is matched against a lookup table that metadata queries locate, with the lookup source's
	''' GetLookupField as a fallback. Value, Item and SortValue are reached by late binding, so a
	''' value without them throws into the outer Catch.
	''' </summary>
	Public Function FormatFieldValue(ByVal fieldValue As Object, ByVal fieldName As Object, Optional ByVal silent As Boolean = False, Optional ByVal skipNameCheck As Boolean = False, Optional ByVal asText As Boolean = True) As Object

		' Holds the last step reached, so the error message can show where a failure happened.
		Dim stepMarker As String = ""

		Try
			stepMarker = "üÉù"
			SetVariable()
			stepMarker = "üÉû"
			' The lowercased type name is what every Select Case below compares against.
			Dim typeName As String = LCase(DataType2String(fieldValue.GetType()))
			stepMarker = "üÉü"
			Dim entry As EntryCatalog.CatalogEntry = New EntryCatalog.CatalogEntry(CStr(fieldName), fieldValue)
			Dim matchField As String
			Dim matchValue As String

			If skipNameCheck = False Then
				stepMarker = "üÉ†"
				' Because typeName is lowercase, the second test only matches a lowercase prefix
				' such as "system.int32Value". DateTime values return SortValue, not Value.
				If CStr(fieldName) = "Value" Or CStr(fieldName) = typeName & "Value" Then
					Select Case typeName
						Case "system.string"
							Return fieldValue.Value.ToString()
						Case "system.int16"
							Return fieldValue.Value.ToString()
						Case "system.int32"
							Return fieldValue.Value.ToString()
						Case "system.datetime"
							Return fieldValue.SortValue.ToString()
						Case "system.boolean"
							Return fieldValue.Value.ToString()
						Case "system.double"
							Return fieldValue.Value.ToString()
						Case "system.int64"
							Return fieldValue.Value.ToString()
						Case "system.decimal", "system.single"
							Return fieldValue.Value.ToString()
						Case Else
							Return fieldValue.Value.ToString()
					End Select
				End If
			End If

			' Most types read Item here. For other types, Item is tried and then Value, with each
			' failure ignored; if both fail, execution falls through to the lookup path.
			If CStr(fieldName) = "list:generics" Then
				Select Case typeName
					Case "system.string"
						Return fieldValue.Item.ToString()
					Case "system.int16"
						Return fieldValue.Item.ToString()
					Case "system.int32"
						Return fieldValue.Item.ToString()
					Case "system.datetime"
						Return fieldValue.SortValue.ToString()
					Case "system.boolean"
						Return fieldValue.Value.ToString()
					Case "system.double"
						Return fieldValue.Value.ToString()
					Case "system.int64"
						Return fieldValue.Item.ToString()
					Case "system.decimal", "system.single"
						Return fieldValue.Item.ToString()
					Case Else
						Try
							Return fieldValue.Item.ToString()
						Catch ex As Exception
						End Try
						Try
							Return fieldValue.Value.ToString()
						Catch ex As Exception
						End Try
				End Select
			End If

			matchField = ""
			matchValue = ""

			' matchField names the column that the final query compares with matchValue. Built-in
			' types use "value", and any other type uses its name plus "Value", e.g. "my.type"
			' gives "my.typeValue".
			Select Case typeName
				Case "system.string"
					matchField = "value"
					matchValue = fieldValue.Value.ToString()
				Case "system.int16"
					matchField = "value"
					matchValue = fieldValue.Value.ToString()
				Case "system.int32"
					matchField = "value"
					matchValue = fieldValue.Value.ToString()
				Case "system.datetime"
					matchField = "value"
					matchValue = fieldValue.SortValue.ToString()
				Case "system.boolean"
					matchField = "value"
					matchValue = fieldValue.Value.ToString()
				Case "system.double"
					matchField = "value"
					matchValue = fieldValue.Value.ToString()
				Case "system.int64"
					matchField = "value"
					matchValue = fieldValue.Value.ToString()
				Case "system.decimal", "system.single"
					matchField = "value"
					matchValue = fieldValue.Value.ToString()
				Case Else
					matchField = typeName & "Value"
					matchValue = fieldValue.Value.ToString()
			End Select
			stepMarker = "üÉ¡"
			' Without a lookup the function returns Nothing.
			If HasLookup(entry) Then
				stepMarker = "üÉ¢"
				entry = ClonedDetails(entry)
				stepMarker = "üÉ£"
				Dim lookupValue As Object
				Dim lookupSource As Object = GetLookupSource(entry.IPv4Address, entry.BNDeploymentName, False, False)
				Dim codeTable As String = ""
				Dim nameField As String = ""
				Dim codeSpace As String = ""
				Dim linkedTable As String = ""
				Dim linkedColumn As String = ""
				Dim typeValue As String = ""
				Dim typeColumn As String = ""
				Dim connection As SqlConnection = New SqlConnection(GetConnectionString())
				Dim found As Object = Nothing
				Dim keyColumn As String = ""
				Try
					connection.Open()
					' Both rows are found by a LIKE pattern on the type name, e.g.
					' "%system.string%" and "%system.string%Translations".
					codeTable = GetString(ExecuteLookupScalar(connection, "select lCodeName from BNTable where Deployment=@p0 and lBNTableName like @p1", entry.IPv4Address, "%" & typeName & "%"))
					nameField = GetString(ExecuteLookupScalar(connection, "select lName from BNTable where Deployment=@p0 and lBNTableName like @p1", entry.IPv4Address, "%" & typeName & "%Translations"))
					' The entry's FromTable and ToTable are used only when both metadata queries
					' come back blank. Quotes and brackets are stripped from the table, and
					' brackets from the column.
					If Len(Trim(GetString(codeTable))) = 0 And Len(Trim(GetString(nameField))) = 0 And Len(Trim(GetString(entry.FromTable))) > 0 And Len(Trim(GetString(entry.ToTable))) > 0 Then
						codeTable = entry.FromTable.Replace("'", "").Replace("[", "").Replace("]", "")
						nameField = entry.ToTable.Replace("[", "").Replace("]", "")
					End If
					codeSpace = GetString(ExecuteLookupScalar(connection, "select lCodeSpace from BNTable where lCodeName=@p0", codeTable))
					linkedTable = GetString(ExecuteLookupScalar(connection, "select lName from BNItem where iCodeSpace=@p0 and iTableName=@p1", codeSpace, nameField))
					linkedTable = linkedTable.Replace("dbo.", "")
					' Splits "Table.Column" at the first dot: "dbo.Codes.Name" becomes
					' "Codes.Name", giving linkedColumn "Name" and linkedTable "Codes". With no
					' dot, InStr gives 0, so the column is the whole string and the table is
					' empty.
					linkedColumn = Mid(linkedTable, InStr(linkedTable, ".") + 1, Len(linkedTable))
					linkedTable = Mid(linkedTable, 1, InStr(linkedTable, ".")).Replace(".", "")
					typeValue = GetString(ExecuteLookupScalar(connection, "select lType from BNItem where iCodeSpace=@p0 and iTableName=@p1", codeSpace, nameField))
					typeColumn = GetString(ExecuteLookupScalar(connection, "select iCodeName from BNItem where iCodeSpace=@p0 and iTableName=@p1", codeSpace, nameField))
					typeColumn = typeColumn.Replace("dbo." & linkedTable & ".", "")
					keyColumn = GetString(ExecuteLookupScalar(connection, "select lCodeName from BNItem where iCodeSpace=@p0 and iTableName=@p1", codeSpace, nameField))
					keyColumn = keyColumn.Replace("dbo." & linkedTable & ".", "")
					' A blank key column falls back to the same column as matchField.
					If Len(Trim(keyColumn)) = 0 Then
						keyColumn = matchField
					End If
					Dim query As SqlCommand
					' A type value adds a filter on typeColumn. Otherwise a linked table other
					' than codeTable is searched by keyColumn, and failing that nameField is read
					' from codeTable itself.
					If Len(typeValue) > 0 Then
						query = New SqlCommand("select " & linkedColumn & " from " & linkedTable & " where " & matchField & "=@value and " & typeColumn & "=@type", connection)
						query.Parameters.AddWithValue("@type", typeValue)
					ElseIf linkedTable <> codeTable And Len(linkedTable) > 0 Then
						query = New SqlCommand("select " & linkedColumn & " from " & linkedTable & " where " & keyColumn & "=@value", connection)
					Else
						query = New SqlCommand("select " & nameField & " from " & codeTable & " where " & matchField & "=@value", connection)
					End If
					query.Parameters.AddWithValue("@value", matchValue)
					found = query.ExecuteScalar()

					connection.Close()

					connection.Dispose()

					' DBNull becomes Nothing so that the fallback below still runs.
					If found Is DBNull.Value Then found = Nothing
				Catch ex As Exception
					' Any database failure disposes the connection and asks the lookup source
					' instead.
					connection.Dispose()
					found = Nothing
					Try
						found = lookupSource.GetLookupField(fieldValue)
					Catch ex2 As Exception
					End Try
				End Try

				' Also asks the lookup source when the query ran but found nothing.
				If found Is Nothing And lookupSource IsNot Nothing Then
					Try
						found = lookupSource.GetLookupField(fieldValue)
					Catch ex2 As Exception
					End Try
				End If
				lookupValue = found
				stepMarker = "33"
				' For "List(Of " fields, a non-null value with empty text becomes the date
				' 1/1/1800. For data types 10 to 13, the text branch below turns that date back
				' into "".
				If lookupValue IsNot Nothing AndAlso (InStr(CStr(fieldName), "List(Of ") > 0 And GetString(lookupValue) = "") Then
					lookupValue = CDate("1/1/1800")
				End If
				stepMarker = "44"
				If asText Then
					If lookupValue IsNot Nothing Then
						Select Case CType(entry.Field.FieldDataType, Act.Framework.Database.FieldDataType)
							Case 10 To 13
								' Matches either the date's text form or an equal Date value.
								If lookupValue.ToString = "1/1/1800" Or lookupValue.Equals(CDate("1/1/1800")) Then
									Return ""
								Else
									Return lookupValue.ToString
								End If
							Case Else
								Return lookupValue.ToString
						End Select
					Else
						Return ""
					End If
				Else
					' With asText False, the looked-up object is returned as is, which may be
					' Nothing.
					Return lookupValue
				End If
			Else
				Return Nothing
			End If
		Catch ex As Exception
			' When not silent, the message box shows the error, field name, value type and step
			' marker, and the function then reaches the final Return Nothing.
			If silent = False Then
				MsgBox("System Error/Advanced Grid/GetLookupField " & Err.Description & "Field name: " & CStr(fieldName) & " Value:" & fieldValue.GetType().ToString() & Chr(13) & stepMarker, MsgBoxStyle.OkOnly)
			Else
				Return Nothing
			End If
		End Try
		Return Nothing

	End Function

	Private Function ExecuteLookupScalar(ByVal connection As SqlConnection, ByVal sql As String, ByVal ParamArray values() As String) As Object
		Using command As New SqlCommand(sql, connection)
			For i As Integer = 0 To values.Length - 1
				command.Parameters.AddWithValue("@p" & i, values(i))
			Next
			Return command.ExecuteScalar()
		End Using
	End Function

End Module
End Namespace
