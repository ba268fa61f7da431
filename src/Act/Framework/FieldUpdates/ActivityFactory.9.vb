Imports System.Data.SqlClient
Imports Act.Framework
Imports Act.Framework.Database

Namespace Act.Framework.FieldUpdates

    Partial Friend Module ActivityFactory

        ''' <summary>
        ''' Finds the descriptor for fieldName among the fields of the record type mapped from
        ''' context. It then scans that descriptor's attributes for one whose runtime type name
        ''' equals a decoded string, casts it to DefaultValueAttribute and formats its value. The
        ''' loop does not stop at a match, so the last matching attribute wins. If nothing matches,
        ''' the result stays an empty string.
        ''' </summary>
        Public Function GetDefaultValue(ByVal fieldName As Object, ByVal context As ActivityFactory.RecordContext) As String
            Dim i As Integer = 0
            Dim rt As RecordType = ToRecordType(context)
            Dim fields As Object = GetFieldDescriptors(GetFieldManager(GetFramework()), rt)
            Dim f As FieldDescriptor = Nothing
            f = FindField(fields, fieldName)
            Dim result As String = ""
            For i = 0 To GetAttributeCount(GetAttributes(f)) - 1
                If GetAttributeAt(GetAttributes(f), i).GetType().ToString() = DecodeString(13106) Then
                    result = FormatValue(GetDefaultValueOf(CType(GetAttributeAt(GetAttributes(f), i), DefaultValueAttribute)))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Adds a field, or a phone or address template, to the record type mapped from context,
        ''' then applies the optional settings. It returns True on every normal exit, so failures
        ''' reach the caller only as exceptions.
        ''' </summary>
        Public Function CreateFieldDefinition(ByVal fieldName As Object, ByVal context As ActivityFactory.RecordContext, ByVal position As ActivityFactory.ColumnPosition, ByVal isRequired As Boolean, ByVal isPrimary As Boolean, ByVal generateHistory As Boolean, ByVal hasList As Boolean, ByVal listValues As Object, ByVal length As Integer, ByVal defaultValue As Object, ByVal format As Object, ByVal precision As Integer, ByVal decimals As Integer) As Boolean
            Dim opResult As Boolean
            Dim rt As RecordType = ToRecordType(context)

            ' Phone positions go straight to AddPhoneField and return. None of the locking,
            ' renaming or attribute steps below run for them.
            If position = ActivityFactory.ColumnPosition.Phone Then
                AddPhoneField(fieldName, context)
                opResult = True
                Return opResult
            End If

            ' The data type starts at 0, so any position not listed in the Select is stored with
            ' the same type as Character.
            Dim dt As FieldDataType = CType(0, FieldDataType)
            Dim doAdd As Boolean = True

            ' Each position maps to a fixed numeric data type. For example, Currency gives 8 and
            ' AnnualEvent gives 16; 15 is never produced by this mapping.
            Select Case position
                Case ActivityFactory.ColumnPosition.Character
                    dt = CType(0, FieldDataType)
                Case ActivityFactory.ColumnPosition.Date
                    dt = CType(1, FieldDataType)
                Case ActivityFactory.ColumnPosition.DateTime
                    dt = CType(2, FieldDataType)
                Case ActivityFactory.ColumnPosition.Time
                    dt = CType(3, FieldDataType)
                Case ActivityFactory.ColumnPosition.Email
                    dt = CType(4, FieldDataType)
                Case ActivityFactory.ColumnPosition.Url
                    dt = CType(5, FieldDataType)
                Case ActivityFactory.ColumnPosition.InitialCaps
                    dt = CType(6, FieldDataType)
                Case ActivityFactory.ColumnPosition.Lowercase
                    dt = CType(7, FieldDataType)
                Case ActivityFactory.ColumnPosition.Currency
                    dt = CType(8, FieldDataType)
                Case ActivityFactory.ColumnPosition.Decimal
                    dt = CType(9, FieldDataType)
                Case ActivityFactory.ColumnPosition.Number
                    dt = CType(10, FieldDataType)
                Case ActivityFactory.ColumnPosition.Memo
                    dt = CType(11, FieldDataType)
                Case ActivityFactory.ColumnPosition.Picture
                    dt = CType(12, FieldDataType)
                Case ActivityFactory.ColumnPosition.Uppercase
                    dt = CType(13, FieldDataType)
                Case ActivityFactory.ColumnPosition.YesNo
                    dt = CType(14, FieldDataType)
                Case ActivityFactory.ColumnPosition.AnnualEvent
                    dt = CType(16, FieldDataType)
                ' These positions clear doAdd, which sends control to the template branch instead
                ' of creating a field descriptor.
                Case ActivityFactory.ColumnPosition.Phone, ActivityFactory.ColumnPosition.Address
                    doAdd = False
            End Select

            If doAdd Then
                Dim cleanName As String = CStr(fieldName)
                ' Strips eight decoded substrings from the name by replacing each with an empty
                ' string. The stripped name builds the descriptor, while the original fieldName is
                ' kept for the rename command and the later setters.
                cleanName = ReplaceText(ReplaceText(ReplaceText(ReplaceText(ReplaceText(ReplaceText(ReplaceText(ReplaceText(fieldName, DecodeString(4964), ""), DecodeString(4190), ""), DecodeString(122), ""), DecodeString(13198), ""), DecodeString(13204), ""), DecodeString(6194), ""), DecodeString(13210), ""), DecodeString(13216), "")
                Dim f As New FieldDescriptor(cleanName, rt, dt)
                ' Lock reason 4 is held across the save and the optional SQL command. Every
                ' failing path below releases it before throwing.
                LockDatabase(GetDatabase(GetFramework()), CType(4, DatabaseLockReason))
                Try
                    ' Swaps each LengthAttribute on the new descriptor for one holding the
                    ' requested length before the first save. Errors here are discarded, so the
                    ' save is still attempted.
                    Try
                        Dim lengthAttr As New LengthAttribute(length)
                        For i As Integer = 0 To GetAttributeCount(GetAttributes(f)) - 1
                            If TypeOf GetAttributeAt(GetAttributes(f), i) Is LengthAttribute Then
                                SetAttributeAt(GetAttributes(f), i, lengthAttr)
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                    SaveField(GetFieldManager(GetFramework()), f)
                Catch ex As Exception
                    ' When the error message contains a particular decoded text, the field list is
                    ' refreshed and an exception with a fixed decoded message replaces the
                    ' original. Any other error is rethrown with the original as InnerException.
                    If TextContains(GetExceptionMessage(ex), DecodeString(13222)) Then
                        UnlockDatabase(GetDatabase(GetFramework()))
                        RefreshFields(context)
                        Throw New Exception(DecodeString(13292))
                    End If
                    UnlockDatabase(GetDatabase(GetFramework()))
                    Throw New Exception(GetExceptionMessage(ex), ex)
                End Try

                ' If stripping changed the name, one SQL command is built from both names (each
                ' with one substring replaced) and the context's enum name. It runs on its own
                ' SqlConnection while the lock is still held.
                If cleanName <> CStr(fieldName) Then
                    Dim cn As New SqlConnection(GetConnectionString())
                    Try
                        OpenConnection(cn)
                        ChangeDatabase(cn, GetDatabaseName(GetFramework()))
                        ExecuteCommand(New SqlCommand(DecodeString(13320) & ReplaceText(fieldName, DecodeString(5520), DecodeString(13404)) & DecodeString(13412) & ReplaceText(cleanName, DecodeString(5520), DecodeString(13404)) & DecodeString(13462) & GetEnumName(GetType(ActivityFactory.RecordContext), context) & DecodeString(13724), cn))
                    Catch ex As Exception
                        ' On failure the connection is closed and the lock released, and the bare
                        ' Throw keeps the original exception and stack.
                        CloseConnection(cn)
                        UnlockDatabase(GetDatabase(GetFramework()))
                        Throw
                    End Try
                    CloseConnection(cn)
                End If

                ' The lock is released before the setters below, which address the field by the
                ' original fieldName.
                UnlockDatabase(GetDatabase(GetFramework()))

                ' Each setter sits in its own Try, so a failing setting neither stops the ones
                ' after it nor fails the call.
                Try
                    SetRequired(fieldName, context, isRequired)
                Catch ex As Exception
                End Try
                Try
                    SetPrimary(fieldName, context, isPrimary)
                Catch ex As Exception
                End Try
                Try
                    SetGenerateHistory(fieldName, context, generateHistory)
                Catch ex As Exception
                End Try
                Try
                    If hasList Then
                        SetDropDownList(fieldName, context, listValues)
                    End If
                Catch ex As Exception
                End Try
                Try
                    ' A default is applied only when defaultValue converts to non-empty text.
                    If CStr(defaultValue) <> "" Then
                        ApplyDefaultValue(fieldName, context, CStr(defaultValue))
                    End If
                Catch ex As Exception
                End Try
                Try
                    If CStr(length) <> "" Then
                        ' A zero length is raised to 1 before being applied; for example, 0
                        ' becomes 1 and 50 stays 50.
                        If length = 0 Then
                            length = 1
                        End If
                        ApplyLengthAttribute(fieldName, context, length)
                    End If
                Catch ex As Exception
                End Try
                Try
                    If CStr(format) <> "" Then
                        ApplyMaskAttribute(fieldName, context, format)
                    End If
                Catch ex As Exception
                End Try
                Try
                    ' Precision and decimal places are applied only for Currency or Decimal
                    ' positions.
                    If position = ActivityFactory.ColumnPosition.Currency Or position = ActivityFactory.ColumnPosition.Decimal Then
                        If Not (CStr(precision) = "") And Not (CStr(decimals) = "") Then
                            ApplyDecimalPrecision(fieldName, context, precision, decimals)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Else
                ' Template branch: the Finally releases the lock whether or not the save succeeds.
                LockDatabase(GetDatabase(GetFramework()), CType(4, DatabaseLockReason))
                Try
                    Select Case position
                        Case ActivityFactory.ColumnPosition.Phone
                            Dim phone As New PhoneTemplate(CStr(fieldName), rt)
                            SaveTemplate(GetTemplateManager(GetFramework()), phone)
                        Case ActivityFactory.ColumnPosition.Address
                            Dim mp As New AddressTemplate(CStr(fieldName), rt)
                            SaveTemplate(GetTemplateManager(GetFramework()), mp)
                    End Select
                Finally
                    UnlockDatabase(GetDatabase(GetFramework()))
                End Try
            End If

            opResult = True
            Return opResult
        End Function

        ''' <summary>
        ''' Stores value on the field named fieldName for the record type mapped from context. It
        ''' returns the value as text on success, an empty string when no field is found, or the
        ''' exception message on failure. Callers therefore get back a string in every case rather
        ''' than an exception.
        ''' </summary>
        Public Function SetFieldValue(ByVal fieldName As Object, ByVal value As Object, ByVal context As ActivityFactory.RecordContext) As String

            Dim result As String = ""
            Try

                Dim rt As RecordType = ToRecordType(context)
                Dim f As FieldDescriptor = Nothing

                ' Errors from the direct lookup are discarded, leaving f as Nothing so the
                ' fallback scan below runs.
                Try
                    f = FindField(GetFieldDescriptors(GetFieldManager(GetFramework()), rt), fieldName)
                Catch ex As Exception
                End Try

                Try
                    ' Fallback: walks every descriptor and takes the first whose name or display
                    ' name equals fieldName as text.
                    If (f Is Nothing) Then
                        Dim rfd As FieldDescriptorCollection = GetFieldDescriptors(GetFieldManager(GetFramework()), rt)
                        For j As Integer = 0 To GetFieldCount(rfd) - 1
                            If AsText(GetFieldName(GetFieldAt(rfd, j))) = CStr(fieldName) Or AsText(GetFieldDisplayName(GetFieldAt(rfd, j))) = CStr(fieldName) Then
                                f = GetFieldAt(rfd, j)
                                Exit For
                            End If
                        Next
                    End If
                Catch ex As Exception
                End Try

                ' With no field found, nothing is changed or saved and the result stays an empty
                ' string.
                If Not (f Is Nothing) Then
                    ' Lock reason 6 is held while the value is applied and the descriptor saved.
                    LockDatabase(GetDatabase(GetFramework()), CType(6, DatabaseLockReason))
                    ApplyFieldValue(f, value)
                    SaveField(GetFieldManager(GetFramework()), f)
                    result = CStr(value)
                End If

            Catch ex As Exception
                ' The message takes the place of the value, so callers cannot tell it apart from a
                ' stored value by type.
                result = GetExceptionMessage(ex)
            End Try

            ' Unlock is attempted on every path, including when no lock was taken, and its errors
            ' are ignored.
            Try
                UnlockDatabase(GetDatabase(GetFramework()))
            Catch ex As Exception
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Saves a new address template for the record type mapped from context, under lock reason
        ''' 6. The Finally releases the lock even if the save throws, and on success the name is
        ''' returned as given.
        ''' </summary>
        Public Function SaveAddressTemplate(ByVal templateName As Object, ByVal context As ActivityFactory.RecordContext) As String

            Dim rt As RecordType = ToRecordType(context)
            Dim mp As AddressTemplate = Nothing
            mp = New AddressTemplate(CStr(templateName), rt)
            LockDatabase(GetDatabase(GetFramework()), CType(6, DatabaseLockReason))
            Try
                SaveTemplate(GetTemplateManager(GetFramework()), mp)
            Finally
                UnlockDatabase(GetDatabase(GetFramework()))
            End Try
            Return CStr(templateName)
        End Function

    End Module

End Namespace
