' Looks up size and type facts about record fields. GetFieldLength maps a record context to a
' record type and searches the framework's field descriptors by name. It takes half the
' descriptor's absolute length, falling back to a database query when that gives zero. When the
' field list cannot be read, Contact fields are resolved from contact descriptors and their length
' attributes. GetClrType turns a field's data-type value into a CLR type, and FindEntry matches
' catalog entries by key.
Imports System.Data.SqlClient
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Database
Imports Act.Framework.MutableEntities

Namespace Act.Framework.FieldUpdates
Partial Module ActivityFactory

    ''' <summary>
    ''' FindEntry reads this as an EntryCatalog.CatalogEntry array. If it is Nothing or cannot be
    ''' cast to one, FindEntry ends in its catch and returns Nothing.
    ''' </summary>
    Public EntryList As Object

    ''' <summary>
    ''' Returns the first entry whose Key equals target.Key. Any exception, including a Nothing
    ''' target, is swallowed and gives Nothing.
    ''' </summary>
    Private Function FindEntry(ByVal target As EntryCatalog.CatalogEntry) As EntryCatalog.CatalogEntry

        Try

            For Each entry As EntryCatalog.CatalogEntry In CType(EntryList, EntryCatalog.CatalogEntry())

                If entry.Key = target.Key Then

                    Return entry
                End If
            Next

        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Every failure path returns 0 instead of throwing, so callers must treat 0 as "length
    ''' unknown".
    ''' </summary>
    Public Function GetFieldLength(ByVal fieldName As Object, ByVal context As RecordContext) As Integer

        Dim result As Integer

        Dim field As FieldDescriptor

        Dim fieldRecordType As RecordType
        Dim fields As FieldDescriptorCollection
        Dim currentContext As RecordContext
        Dim index, lastIndex, length As Integer
        Dim contextName As String

        Dim contactContext As RecordContext
        Dim contactField As ContactFieldDescriptor
        Dim contactFields As ContactFieldDescriptor()
        Dim lastTitleIndex, titleIndex, lastNameIndex, nameIndex, size As Integer
        Dim lengthAttr As LengthAttribute
        Dim sizeAttr As StringSizeAttribute
        Dim connection As SqlConnection = Nothing

        ' PrepareContext runs before the context is read, so the context must be ready before the
        ' Select below uses it.
        PrepareContext(context)

        field = Nothing

        fieldRecordType = CType(0, RecordType)

        currentContext = context

        ' Any context not listed keeps record type 0, the same as Contact.
        Select Case currentContext

            Case RecordContext.Contact

                fieldRecordType = CType(0, RecordType)
            Case RecordContext.Company

                fieldRecordType = CType(2, RecordType)
            Case RecordContext.Opportunity

                fieldRecordType = CType(3, RecordType)
            Case RecordContext.Group

                fieldRecordType = CType(1, RecordType)
            Case RecordContext.Activity

                fieldRecordType = CType(4, RecordType)
        End Select

        fields = Nothing

        Try

            ' If this call throws, fields stays Nothing and the contact-descriptor path below is
            ' the only remaining source.
            fields = GetFramework().Fields.GetFields(fieldRecordType, CType(1, FieldDescriptorAccess))
        Catch ex As Exception

        End Try

        ' Whenever the field list was obtained, the method returns inside this block, so the
        ' contact path is never reached.
        If fields IsNot Nothing Then

            lastIndex = fields.Count - 1

            For index = 0 To lastIndex

                ' Names are compared as strings, and the first match wins.
                If CStr(fields(index).Name) = CStr(fieldName) Then

                    field = CType(fields(index), FieldDescriptor)
                    Exit For
                End If
            Next

            If field Is Nothing Then

                result = 0
                Return result
            End If

            length = 0

            Try

                ' The stored length is halved. CInt rounds halves to even, so 101 gives 50 and 103
                ' gives 52.
                length = CInt(field.AbsoluteLength / 2)
            Catch ex As Exception

            End Try

            ' A zero here means halving failed or the descriptor reports no length, so the value
            ' is read from the database instead.
            If length = 0 Then

                Try

                    connection = New SqlConnection(GetConnectionString())

                    connection.Open()

                    contextName = [Enum].GetName(GetType(RecordContext), context)

                    ' The query text is built from fixed pieces plus the context name and field
                    ' name, each with one substring replaced. A Nothing or non-numeric scalar
                    ' throws, the exception is caught, and length stays 0.
                    length = CInt(New SqlCommand(String.Concat(New String() {DecryptString(25740), contextName.Replace(DecryptString(5520), DecryptString(13404)), DecryptString(26244), CStr(fieldName).Replace(DecryptString(5520), DecryptString(13404)), DecryptString(5520)}), connection).ExecuteScalar())

                    connection.Close()

                Catch ex As Exception

                Finally

                    ' The connection is closed here even when opening or querying failed.
                    If connection IsNot Nothing Then
                        connection.Close()
                    End If
                End Try
            End If

            result = length
            Return result
        End If

        contactContext = context

        ' Only Contact has a fallback, so any other context returns 0 here.
        If contactContext <> RecordContext.Contact Then

            result = 0
            Return result
        End If

        contactField = Nothing

        contactFields = GetFramework().Contacts.GetContactFieldDescriptors()

        lastTitleIndex = contactFields.Length - 1

        ' No Exit For is used, so if several descriptors share the title code, the last one wins.
        For titleIndex = 0 To lastTitleIndex

            If CStr(contactFields(titleIndex).TitleCode) = CStr(fieldName) Then

                contactField = contactFields(titleIndex)
            End If
        Next

        ' Matching by Name is tried only when no title code matched. Here too the last match wins.
        If contactField Is Nothing Then

            lastNameIndex = contactFields.Length - 1

            For nameIndex = 0 To lastNameIndex

                If CStr(contactFields(nameIndex).Name) = CStr(fieldName) Then

                    contactField = contactFields(nameIndex)
                End If
            Next
        End If

        If contactField Is Nothing Then

            result = 0
            Return result
        End If

        size = 0

        Try

            ' If the property has no LengthAttribute, reading Length on Nothing throws and is
            ' caught, so size stays 0.
            lengthAttr = CType(Attribute.GetCustomAttribute(contactField.PropertyInfo, GetType(LengthAttribute)), LengthAttribute)

            If lengthAttr.Length > 0 Then

                size = lengthAttr.Length
            End If
        Catch ex As Exception

        End Try

        ' StringSizeAttribute is consulted only when no positive LengthAttribute value was found.
        If size = 0 Then

            Try

                sizeAttr = CType(Attribute.GetCustomAttribute(contactField.PropertyInfo, GetType(StringSizeAttribute)), StringSizeAttribute)

                If sizeAttr.Size > 0 Then

                    size = sizeAttr.Size
                End If
            Catch ex As Exception

            End Try
        End If

        result = size
        Return result
    End Function

    ''' <summary>
    ''' The data-type value is read from the field as a late-bound property, so any object exposing
    ''' that property works.
    ''' </summary>
    Public Function GetClrType(ByVal field As Object) As Type

        Dim clrType As Type
        Dim dataType As Object

        dataType = CallByName(field, DecryptString(12670), CallType.Get)

        ' Values 10 to 13 map to DateTime, 8 and 9 to Decimal, 7 to Integer and 0 to Boolean. The
        ' rest, including unknown values, map to String.
        Select Case dataType

            Case CType(13, FieldDataType)
                clrType = GetType(DateTime)

            Case CType(1, FieldDataType)
                clrType = GetType(String)

            Case CType(8, FieldDataType)
                clrType = GetType(Decimal)

            Case CType(10, FieldDataType)
                clrType = GetType(DateTime)

            Case CType(12, FieldDataType)
                clrType = GetType(DateTime)

            Case CType(9, FieldDataType)
                clrType = GetType(Decimal)

            Case CType(16, FieldDataType)
                clrType = GetType(String)

            Case CType(2, FieldDataType)
                clrType = GetType(String)

            Case CType(3, FieldDataType)
                clrType = GetType(String)

            Case CType(5, FieldDataType)
                clrType = GetType(String)

            Case CType(7, FieldDataType)
                clrType = GetType(Integer)

            Case CType(17, FieldDataType)
                clrType = GetType(String)

            Case CType(11, FieldDataType)
                clrType = GetType(DateTime)

            Case CType(4, FieldDataType)
                clrType = GetType(String)

            Case CType(6, FieldDataType)
                clrType = GetType(String)

            Case CType(0, FieldDataType)
                clrType = GetType(Boolean)

            Case Else
                clrType = GetType(String)
        End Select

        Return clrType
    End Function
End Module
End Namespace
