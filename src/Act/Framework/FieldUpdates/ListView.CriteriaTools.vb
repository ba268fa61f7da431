' Turns parallel arrays that describe a search into Criteria objects and runs them through the
' framework's company or contact lookups. The arrays are field names, operand values, logical
' operators, comparison operators and open and close parenthesis counts, all read by the same
' index. Each field is resolved to a CriteriaColumn, by table and field name or through its field
' descriptor, or for some contact fields by scanning GetCriteriaColumns. Operands are normalized
' before a criterion is built: empty ones become the ValueEnum 100 marker, booleans become
' ValueEnum values, and text may be cut to the column length, with some changes written back into
' the caller's arrays. On failure FindCompanies and FindContacts show a message box naming the
' last stage reached and the criteria, then return Nothing, while FindContact just returns
' Nothing.
Imports System.ComponentModel
Imports Act.Framework.Companies
Imports Act.Framework.Database
Imports Act.Framework.Contacts
Imports Act.Framework.Lookups
Imports Act.Shared.Collections

Namespace Act.Framework.FieldUpdates
Partial Module ActivityFactory

#Region "Create Company Criteria"
   Public Function FindCompanies(ByVal fields As Object, ByVal operands As Object, ByVal logicalOperators As Object, ByVal operators As Object, ByVal openParens As Object, ByVal closeParens As Object, Optional ByVal sorts As SortCriteria() = Nothing) As CompanyList
      ' tmpError is overwritten at each stage so that the error message names the step that was
      ' running when an exception occurred.
      Dim tmpError As String = PARAM_CreateCompanySearchCriteria
      Dim criteriaArray(CType(fields, Array).Length - 1) As Criteria
      Dim strSearch As String = ""

      Try
         tmpError = PARAM_ValidateFields
         For Searchf As Integer = 0 To CType(fields, Array).Length - 1
            tmpError = PARAM_For & CType(fields, Object())(Searchf)

            ' Check for an empty field
            If NullToEmpty(CType(fields, Object())(Searchf)) = "" Then
               ' One empty field name abandons the whole search rather than skipping that
               ' criterion.
               Return Nothing
            End If

            Dim criteriaColumn As CriteriaColumn = Nothing
            Dim tmpField As String
            Dim tmpTable As String

            ' Any exception from the name-based lookup is discarded and leaves criteriaColumn as
            ' Nothing, which sends control to the descriptor fallback below.
            Try
               tmpField = RetrieveFieldName(CType(fields, Object())(Searchf), PARAM_CompanyTable, False, False, False)

               tmpTable = RetrieveTableName(CType(fields, Object())(Searchf), PARAM_CompanyTable, False, False, False)

               tmpError = PARAM_UnableToFindFieldAddToLookup & tmpTable & PARAM_Dot & tmpField & PARAM_ForField &
                          CStr(CType(fields, Object())(Searchf)) & PARAM_Rpar
               criteriaColumn = ActFramework.Lookups.GetCriteriaColumn(tmpTable, tmpField, True)
            Catch eX1 As Exception

            End Try

            ' The descriptor fallback only runs when the lookup by table and field name gave no
            ' column.
            If criteriaColumn Is Nothing Then
               criteriaColumn = ActFramework.Lookups.GetCriteriaColumn(CType(GetFieldDescriptor(CType(fields, Object())(Searchf) _
                                                                , PARAM_CompanyTable _
                                                                , False _
                                                                , True _
                                                               ), CompanyFieldDescriptor))

            End If

            tmpError = PARAM_AndOperandsItem & Searchf & PARAM_Rpar
            Dim operandValue As Object
            ' Operator codes 100 and 101, or an empty operand, take the ValueEnum 100 marker
            ' instead of a value. VB's Or evaluates every test, so CStr runs on the operand even
            ' when the operator alone decides.
            If CType(operators, Byte())(Searchf) = 100 Or CType(operators, Byte())(Searchf) = 101 Or CStr(CType(operands, Object())(Searchf)) = "" Then
               operandValue = CType(100, ValueEnum)
               ' When the marker came from an empty operand, the operator is rewritten to 101
               ' inside the caller's own operators array. For example operator 3 with operand ""
               ' leaves the caller holding operator 101, and the criterion carries the marker.
               If Not CType(operators, Byte())(Searchf) = 100 And Not CType(operators, Byte())(Searchf) = 101 Then CType(operators, Byte())(Searchf) = 101
            Else
               operandValue = CType(operands, Object())(Searchf)
            End If

            ' tmpLen stays -1, meaning no truncation, when the descriptor length is not positive
            ' or reading it throws, for instance while criteriaColumn is still Nothing.
            Dim tmpLen As Integer = -1
            Try
               If criteriaColumn.FieldDescriptor.Length > 0 Then tmpLen = criteriaColumn.FieldDescriptor.Length
            Catch eX2 As Exception

            End Try

            If tmpLen > -1 And Not TypeOf operandValue Is ValueEnum Then
               ' Mid keeps only the first tmpLen characters, for example a length of 10 turns
               ' "ABCDEFGHIJKL" into "ABCDEFGHIJ". The empty marker is passed as it is.
               criteriaArray(Searchf) = New Criteria(CType(CType(logicalOperators, Byte())(Searchf), LogicalOperator), CType(openParens, Byte())(Searchf), CType(closeParens, Byte())(Searchf), criteriaColumn, CType(CType(operators, Byte())(Searchf), OperatorEnum), Mid(ConvertStringToGuid(operandValue), 1, tmpLen))
            Else
               criteriaArray(Searchf) = New Criteria(CType(CType(logicalOperators, Byte())(Searchf), LogicalOperator), CType(openParens, Byte())(Searchf), CType(closeParens, Byte())(Searchf), criteriaColumn, CType(CType(operators, Byte())(Searchf), OperatorEnum), operandValue)

            End If

         Next

         tmpError = PARAM_CreateLookup

         ' All criteria go to the lookup in one call, where their logical operators and
         ' parenthesis counts decide how they combine.
         Dim companyLookup As CompanyLookup = CType(ActFramework.Lookups.LookupCompaniesReplace(criteriaArray),
                                                      CompanyLookup)

         Dim companyList As CompanyList

         tmpError = PARAM_CreateList

         ' Caller sorts are used as given; otherwise one ascending sort on the descriptor that
         ' GetFieldDescriptor returns for PARAM_CompanyTable is built.
         If sorts IsNot Nothing Then
            companyList = companyLookup.GetCompanies(sorts)

         Else
            Dim sorters As SortCriteria() = {New SortCriteria(CType(GetFieldDescriptor(PARAM_CompanyTable,
                                                                                  PARAM_CompanyTable, False, False), PropertyDescriptor),
                                                                ListSortDirection.Ascending)}

            companyList = companyLookup.GetCompanies(sorters)

         End If

         Return companyList

      Catch eX As Exception
         ' Rebuilds a readable line for every criterion for the error message, showing an empty
         ' operand as PARAM_EmptyString.
         For p As Integer = 0 To criteriaArray.Length - 1
            Dim tFO As String
            If CStr(CType(operands, Object())(p)) = "" Then
               tFO = PARAM_EmptyString
            Else
               tFO = CStr(CType(operands, Object())(p))
            End If
            strSearch = strSearch & PARAM_Index & p & PARAM_Colon & CType(logicalOperators, LogicalOperator())(p).ToString() &
                        PARAM_OpenParens & CType(openParens, Byte())(p) & PARAM_CloseParens & CType(closeParens, Byte())(p) &
                        PARAM_FieldIs & CStr(CType(fields, Object())(p)) & PARAM_Space & CType(operators, OperatorEnum())(p).ToString() &
                        PARAM_Space & tFO & PARAM_Rpar
         Next
         ' Err.Description holds the caught exception's text. After the message box, control falls
         ' through to return Nothing.
         MsgBox(PARAM_CompanySearchError & Err.Description & PARAM_Separator & tmpError & PARAM_Headline &
                strSearch & PARAM_Criteria & criteriaArray.Length & PARAM_EndOfMessage,
                MsgBoxStyle.OkOnly)

      End Try

      Return Nothing

   End Function

#End Region

#Region "Create Contact Criteria"
   ''' <summary>
   ''' Searches contacts with a single criterion joined by And and with no parentheses. Any
   ''' exception is swallowed and Nothing is returned without a message.
   ''' </summary>
   Public Function FindContact(ByVal field As Object, ByVal operand As Object, Optional ByVal _operator As OperatorEnum = OperatorEnum.EqualTo) As ContactList
      Dim criteriaNew As Criteria()
      Dim tempOperand As Object
      Dim tempDateTime As Date

      Try

         ' The raw field name is tried against PARAM_ContactTableName first, and the descriptor
         ' lookup is used only when that returns Nothing.
         Dim criteria2 As CriteriaColumn = ActFramework.Lookups.GetCriteriaColumn(PARAM_ContactTableName, field, False)

         If criteria2 Is Nothing Then
            criteria2 = ActFramework.Lookups.GetCriteriaColumn(GetFieldDescriptor(field, PARAM_ContactTable, False, False))
         End If

         ' The operand is chosen in order: the ValueEnum 100 marker for operators 100 and 101,
         ' then a boolean mapping, then date text, then the value as a string.
         If _operator = CType(100, OperatorEnum) Or _operator = CType(101, OperatorEnum) Then
            tempOperand = CType(100, ValueEnum)
         ElseIf CType(GetFieldDescriptor(field, PARAM_ContactTable, False, False), ContactFieldDescriptor).DataType = CType(0, FieldDataType) Then
            If CBool(operand) Then
               tempOperand = CType(1, ValueEnum)
            Else
               tempOperand = CType(2, ValueEnum)
            End If
            operand = tempOperand
         ElseIf TypeOf operand Is DateTime Then
            ' DateTime operands are sent as text in the PARAM_DateFormat pattern.
            tempDateTime = CDate(operand)
            tempOperand = tempDateTime.ToString(PARAM_DateFormat)
         ElseIf TypeOf operand Is Date Then
            tempDateTime = CDate(operand)
            tempOperand = tempDateTime.ToString(PARAM_DateTimeFormat)
         ElseIf TypeOf operand Is String Then
            tempOperand = operand
         Else
            ' Any other type goes as its ToString text. A Nothing operand throws here, so the
            ' method returns Nothing.
            tempOperand = operand.ToString()
         End If

         criteriaNew = {New Criteria(LogicalOperator.And, 0, 0, criteria2, _operator, tempOperand)}
         ' The found contacts are listed without sort criteria.
         Return ActFramework.Lookups.LookupContactsReplace(criteriaNew, True, True).GetContacts(Nothing)

      Catch ex As Exception
      End Try

      Return Nothing

   End Function

   ''' <summary>
   ''' Uses the same parallel arrays as FindCompanies. A single field naming the current company
   ''' instead reads the first operand as a contact ID.
   ''' </summary>
   Public Function FindContacts(ByVal fields As Object, ByVal operands As Object, ByVal logicalOperators As Object, ByVal operators As Object, ByVal openParens As Object, ByVal closeParens As Object, Optional ByVal sorts As SortCriteria() = Nothing) As ContactList
      Dim tmpError As String = PARAM_CreateContactSearchCriteria
      Dim contactList As ContactList = Nothing
      Dim criteriaColumn As CriteriaColumn = Nothing
      Dim criteriaArray(CType(fields, Array).Length - 1) As Criteria
      Dim strSearch As String = ""

      Try
         Dim contactLookup As ContactLookup
         Dim FieldTitle As String
         Dim tableName As String
         Dim operandValue As Object

         ' The field matches when, after RemoveTokens and removal of PARAM_ReplaceToken, it equals
         ' PARAM_CurrentCompany. Criteria building is then skipped entirely.
         If CType(fields, Array).Length = 1 AndAlso RemoveTokens(CType(fields, Object())(0)).Replace(PARAM_ReplaceToken, "") = PARAM_CurrentCompany Then
            Dim id As New Guid
            Dim success As Boolean = False

            ' A failed Guid parse leaves success False and contactList Nothing, so the method
            ' returns Nothing.
            Try
               id = New Guid(CStr(ConvertStringToGuid(CType(operands, Object())(0))))
               success = True
            Catch eX As Exception

            End Try

            If success Then
               contactList = ActFramework.Contacts.GetContactsByID(Nothing, New Guid() {id})
            End If
         Else
            tmpError = PARAM_ValidateFields

            For Counter As Integer = 0 To CType(fields, Array).Length - 1

               tmpError = PARAM_For & ConvertStringToGuid(CType(fields, Object())(Counter))
               criteriaColumn = Nothing

               ' One empty field aborts the whole search and returns Nothing.
               If NullToEmpty(ConvertStringToGuid(CType(fields, Object())(Counter))) = "" Then
                  Return Nothing
               End If

               ' Guid operands are replaced in the caller's operands array by their converted text
               ' before any branch reads them. A Nothing operand makes GetType throw, which ends
               ' in the error message.
               If CType(operands, Object())(Counter).GetType() Is GetType(System.Guid) Then
                  CType(operands, Object())(Counter) = ConvertStringToGuid(CType(operands, Object())(Counter))
               End If

               ' Fields containing PARAM_ExcludedField, or whose first four characters equal
               ' PARAM_ExcludedPrefix, skip the descriptor path. They are matched by name against
               ' GetCriteriaColumns instead.
               If Not ConvertStringToGuid(CType(fields, Object())(Counter)).Contains(PARAM_ExcludedField) _
                 And Mid(ConvertStringToGuid(CType(fields, Object())(Counter)), 1, 4) <> PARAM_ExcludedPrefix Then
                  ' Create new criteria column object from the contact field
                  Dim cFld As ContactFieldDescriptor = CType(GetFieldDescriptor(ConvertStringToGuid(CType(fields, Object())(Counter)) _
                                                                  , PARAM_ContactTable _
                                                                  , False _
                                                                  , True _
                                                                 ), ContactFieldDescriptor)
                  If cFld IsNot Nothing Then criteriaColumn = ActFramework.Lookups.GetCriteriaColumn(cFld)
                  ' With no descriptor, or no column from it, the column is looked up by table and
                  ' field title taken from the field text.
                  If criteriaColumn Is Nothing Then
                     FieldTitle = ConvertStringToGuid(RetrieveFieldName(CType(fields, Object())(Counter) _
                                                  , PARAM_ContactTable _
                                                  , True _
                                                  , False, False))
                     tableName = ConvertStringToGuid(RetrieveTableName(CType(fields, Object())(Counter) _
                                                  , PARAM_ContactTable _
                                                  , True _
                                                  , False, False))
                     tmpError = PARAM_UnableToFindFieldAddToLookup & tableName & PARAM_Dot & FieldTitle
                     criteriaColumn = ActFramework.Lookups.GetCriteriaColumn(tableName, FieldTitle, True)
                  End If

                  tmpError = PARAM_AndOperandsItem & Counter & PARAM_Rpar

                  ' The first test already covers 100 and 101, so the ElseIf sees only other
                  ' operators and always rewrites them to 101 in the caller's array. For example
                  ' operator 4 with operand "  " trims to length 0, giving operator 101 with the
                  ' ValueEnum 100 marker.
                  If CType(operators, Byte())(Counter) = 100 Or CType(operators, Byte())(Counter) = 101 Then
                     operandValue = CType(100, ValueEnum)
                  ElseIf Len(Trim(ConvertStringToGuid(CType(operands, Object())(Counter)))) = 0 Then
                     operandValue = CType(100, ValueEnum)
                     If CType(operators, Byte())(Counter) <> 100 Then
                        CType(operators, Byte())(Counter) = 101
                     End If
                  Else
                     If cFld IsNot Nothing Then
                        ' DataType 0 maps the operand to ValueEnum 1 or 2 as in FindContact. The
                        ' mapped value is also stored back into the caller's operands, and a
                        ' failure to store it is ignored.
                        If cFld.DataType = CType(0, FieldDataType) Then
                           If CBool(CType(operands, Object())(Counter)) Then
                              operandValue = CType(1, ValueEnum)
                           Else
                              operandValue = CType(2, ValueEnum)
                           End If

                           Try
                              CType(operands, Object())(Counter) = operandValue
                           Catch ex2 As Exception
                           End Try
                        ElseIf cFld.DataType = CType(10, FieldDataType) Or cFld.DataType = CType(12, FieldDataType) Then
                           If TypeOf CType(operands, Object())(Counter) Is System.DateTime Or TypeOf CType(operands, Object())(Counter) Is Date Then
                              operandValue = CDate(CType(operands, Object())(Counter)).ToString()
                           ElseIf TypeOf CType(operands, Object())(Counter) Is String Then
                              If criteriaColumn.FieldDescriptor.Length > 0 Then
                                 operandValue = Mid(CType(operands, Object())(Counter).ToString(), 1, criteriaColumn.FieldDescriptor.Length)
                              Else
                                 operandValue = CType(operands, Object())(Counter).ToString()
                              End If
                           ElseIf criteriaColumn.FieldDescriptor.Length > 0 Then
                              operandValue = Mid(CType(operands, Object())(Counter).ToString(), 1, criteriaColumn.FieldDescriptor.Length)
                           Else
                              operandValue = ConvertStringToGuid(CType(operands, Object())(Counter))
                           End If
                        Else
                           ' Other data types send the ConvertStringToGuid result of the operand
                           ' unchanged in length.
                           operandValue = ConvertStringToGuid(CType(operands, Object())(Counter))
                        End If
                     Else
                        ' Nothing makes the check below drop the criterion, because the field
                        ' has no descriptor.
                        operandValue = Nothing
                     End If
                  End If

               Else
                  ' Loop thru criteria columns looking for a match with the field that is currently being processed
                  Dim criteriaColumns As CriteriaColumn() = GetCriteriaColumns()
                  ' The first column whose trimmed display name or descriptor name equals the
                  ' field after RemoveTokens wins. If none matches, criteriaColumn stays Nothing
                  ' and this criterion is dropped.
                  For cCol As Integer = 0 To criteriaColumns.Length - 1
                     If RemoveTokens(criteriaColumns(cCol).DisplayName.Trim()) = RemoveTokens(CType(fields, Object())(Counter)) _
                        Or RemoveTokens(criteriaColumns(cCol).FieldDescriptor.Name) = RemoveTokens(CType(fields, Object())(Counter)) Then
                        criteriaColumn = criteriaColumns(cCol)

                        Exit For
                     End If
                  Next

                  operandValue = ConvertStringToGuid(CType(operands, Object())(Counter))
               End If

               ' A dropped criterion leaves a Nothing slot in criteriaArray, and the array is
               ' still passed whole to the lookup.
               If criteriaColumn IsNot Nothing AndAlso operandValue IsNot Nothing Then
                  criteriaArray(Counter) = New Criteria(CType(CType(logicalOperators, Byte())(Counter), LogicalOperator),
                                                        CType(openParens, Byte())(Counter),
                                                        CType(closeParens, Byte())(Counter), criteriaColumn,
                                                        CType(CType(operators, Byte())(Counter), OperatorEnum),
                                                        operandValue)
               End If
            Next


            Try
               ' The last criterion is forced to And. If its slot is Nothing or the array is
               ' empty, the resulting exception is ignored.
               criteriaArray(criteriaArray.Length - 1).LogicalOperator = LogicalOperator.And
            Catch ex4 As Exception

            End Try

            tmpError = PARAM_CreateLookup

            contactLookup = CType(ActFramework.Lookups.LookupContactsReplace(criteriaArray, True, True), ContactLookup)

            tmpError = PARAM_CreateList

            If sorts IsNot Nothing Then
               contactList = contactLookup.GetContacts(sorts)
            Else
               contactList = contactLookup.GetContacts(Nothing)
            End If

            For Counter As Integer = 0 To criteriaArray.Length - 1
               strSearch = (strSearch & PARAM_Index & Counter & PARAM_Colon & CType(logicalOperators, LogicalOperator())(Counter).ToString() &
                            PARAM_OpenParens & CType(openParens, Byte())(Counter) & PARAM_CloseParens & CType(closeParens, Byte())(Counter) &
                            PARAM_FieldIs & CStr(CType(fields, Object())(Counter)) & PARAM_Space & CType(operators, OperatorEnum())(Counter).ToString() &
                            PARAM_Space & CType(operands, Object())(Counter) & PARAM_Rpar & PARAM_Headline).ToString()
            Next
         End If

         Return contactList
      Catch ex As Exception
         For Counter As Integer = 0 To criteriaArray.Length - 1
            strSearch = (strSearch & PARAM_Index & Counter & PARAM_Colon & CType(logicalOperators, LogicalOperator())(Counter).ToString() &
                         PARAM_OpenParens & CType(openParens, Byte())(Counter) & PARAM_CloseParens & CType(closeParens, Byte())(Counter) &
                         PARAM_FieldIs & CStr(CType(fields, Object())(Counter)) & PARAM_Space & CType(operators, OperatorEnum())(Counter).ToString() &
                         PARAM_Space & CType(operands, Object())(Counter) & PARAM_Rpar & PARAM_Headline).ToString()
         Next
         ' If the message box itself fails, the original exception is rethrown to the caller
         ' instead of returning Nothing.
         Try
            MsgBox(PARAM_ContactSearchError & ex.Message & PARAM_Separator & tmpError & PARAM_Headline & strSearch &
                   PARAM_Criteria & criteriaArray.Length & PARAM_StackTrace & ex.StackTrace,
                   MsgBoxStyle.OkOnly)
         Catch ex2 As Exception
            Throw ex
         End Try

      End Try

      Return Nothing

   End Function
#End Region

End Module
End Namespace
