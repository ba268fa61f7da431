' Reads and rewrites the settings stored as attributes on one field of the record type that a
' RecordContext resolves to. Every method first finds the FieldDescriptor by name through
' GetRecordType and CurrentFramework.Fields, then scans its Attributes list for a given attribute
' type. The Get methods only read, and the last matching attribute decides the result. The Apply
' methods swap matching attributes for new ones in place, then call Fields.Update while the
' database is locked, and always release the lock afterwards.
Imports System.Runtime.CompilerServices
Imports Act.Framework.Database
Imports Act.Framework.PickLists

Namespace Act.Framework.FieldUpdates
Partial Module ActivityFactory


    ''' <summary>
    ''' Returns the name of the pick list bound to the field of the context's record type. It
    ''' returns an empty string when the field has none or the lookup fails. If several pick list
    ''' attributes exist, the last one read wins.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function GetPickListValue(ByVal fieldName As Object, ByVal context As RecordContext) As String

        Dim rt As RecordType = Nothing

        Dim field As FieldDescriptor = Nothing

        Dim pickListName As String = Nothing

        Dim i As Integer

        i = 0

        rt = GetRecordType(context)

        ' The field lookup sits outside the Try, so any exception it throws reaches the caller; if
        ' it yields Nothing, the loop below fails inside the Try and the result becomes an empty
        ' string.
        field = CType(CurrentFramework.Fields.GetFields(rt)(fieldName), FieldDescriptor)

        pickListName = ""

        Try

            Dim pla As PickListAttribute

            For i = 0 To field.Attributes.Count - 1

                ' Comparing the full type name matches only that exact class, so a subclass of
                ' PickListAttribute is skipped.
                If field.Attributes(i).GetType().ToString = "Act.Framework.Database.PickListAttribute" Then

                    Try

                        pla = CType(field.Attributes(i), PickListAttribute)

                        ' Each match overwrites the earlier name, and a failed lookup on a later
                        ' match resets it to empty even if an earlier one succeeded.
                        pickListName = CurrentFramework.PickLists.GetPickList(pla.PickListID).Name

                    Catch ex As Exception

                        pickListName = ""

                    End Try

                End If

            Next

        Catch ex As Exception

            pickListName = ""

        End Try

        Return pickListName

    End Function

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function GetPickListItems(ByVal fieldName As Object, ByVal context As RecordContext) As String()

        Dim i As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim names As String()

        Dim items As PickListItemCollection

        i = 0

        rt = GetRecordType(context)

        field = CType(CurrentFramework.Fields.GetFields(rt)(fieldName), FieldDescriptor)

        ' names is still Nothing at the early return, so a field without a readable pick list
        ' gives Nothing rather than an empty array.
        names = Nothing

        items = Nothing

        Try

            Dim pla As PickListAttribute

            For i = 0 To field.Attributes.Count - 1

                If field.Attributes(i).GetType().ToString = "Act.Framework.Database.PickListAttribute" Then

                    Try

                        pla = CType(field.Attributes(i), PickListAttribute)

                        ' As in GetPickListValue, only the collection from the last matching
                        ' attribute survives.
                        items = CurrentFramework.PickLists.GetPickList(pla.PickListID).GetList()

                    Catch ex As Exception

                        items = Nothing

                    End Try

                End If

            Next

        Catch ex As Exception

            items = Nothing

        End Try

        ' Callers must test for Nothing separately from a list that is present but empty.
        If items Is Nothing Then

            Return names

        End If

        ' The upper bound is Count minus one; 3 items give indexes 0 to 2, and 0 items give a
        ' zero-length array.
        names = New String(items.Count - 1) {}

        For i = 0 To items.Count - 1

            names(i) = CStr(items.Item(i).Name)

        Next

        Return names

    End Function

    ''' <summary>
    ''' Replaces any existing length attribute with one of the given length and saves the field.
    ''' No attribute is added when the field has none, but the field is still saved and the length
    ''' is returned.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function ApplyLengthAttribute(ByVal fieldName As Object, ByVal context As RecordContext, ByVal length As Integer) As Integer

        Dim i As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim la As LengthAttribute

        i = 0

        rt = GetRecordType(context)

        field = CType(CurrentFramework.Fields.GetFields(rt)(fieldName), FieldDescriptor)

        la = New LengthAttribute(length)

        For i = 0 To field.Attributes.Count - 1

            ' Unlike the name comparisons in the other methods, TypeOf also matches subclasses of
            ' LengthAttribute, and every match gets the same new instance.
            If TypeOf field.Attributes(i) Is LengthAttribute Then

                field.Attributes(i) = la

            End If

        Next

        ' The lock is taken before the Try, so a failed lock skips both the update and the unlock;
        ' once it is held, Finally releases it even when Update throws.
        CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))

        Try
            CurrentFramework.Fields.Update(field)
        Finally
            CurrentFramework.Database.UnlockDatabase()
        End Try

        ' This returns the length held by the new attribute, which matches the argument whether or
        ' not any attribute was replaced.
        Return la.Length

    End Function

    ''' <summary>
    ''' mask must be a String or Nothing, or DirectCast throws, at the latest on return. Only an
    ''' existing mask attribute is replaced.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function ApplyMaskAttribute(ByVal fieldName As Object, ByVal context As RecordContext, ByVal mask As Object) As String

        Dim i As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim maski As MaskAttribute

        i = 0

        rt = GetRecordType(context)

        field = CType(CurrentFramework.Fields.GetFields(rt)(fieldName), FieldDescriptor)

        For i = 0 To field.Attributes.Count - 1

            If field.Attributes(i).GetType().ToString = "Act.Framework.Database.MaskAttribute" Then

                ' The cast runs only when a mask attribute is found, so a non-string mask fails
                ' here, or only at the return if the field has none.
                maski = New MaskAttribute(DirectCast(mask, String))

                ' A new MaskAttribute is built for each match, so matches never share one
                ' instance.
                field.Attributes(i) = maski

            End If

        Next

        CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))

        Try
            CurrentFramework.Fields.Update(field)
        Finally
            CurrentFramework.Database.UnlockDatabase()
        End Try

        ' The argument is returned as given, not read back from the saved field.
        Return DirectCast(mask, String)

    End Function

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function GetMaskValue(ByVal fieldName As Object, ByVal context As RecordContext) As String

        Dim i As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim mask As String

        i = 0

        rt = GetRecordType(context)

        field = CType(CurrentFramework.Fields.GetFields(rt)(fieldName), FieldDescriptor)

        mask = ""

        ' No Try here: an unknown field or a failing attribute read throws to the caller, and a
        ' field without a mask gives an empty string.
        For i = 0 To field.Attributes.Count - 1

            If field.Attributes(i).GetType().ToString = "Act.Framework.Database.MaskAttribute" Then

                mask = DirectCast(field.Attributes(i), MaskAttribute).Mask

            End If

        Next

        Return mask

    End Function

    ''' <summary>
    ''' Sets precision and scale on an existing decimal precision attribute, for example 10 and 2
    ''' for values like 12345678.90, and returns the precision.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function ApplyDecimalPrecision(ByVal fieldName As Object, ByVal context As RecordContext, ByVal precision As Integer, ByVal scale As Integer) As Integer

        Dim i As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim ldp As DecimalPrecisionAttribute

        Dim trans As Boolean

        i = 0

        rt = GetRecordType(context)

        field = CType(CurrentFramework.Fields.GetFields(rt)(fieldName), FieldDescriptor)

        ' A new attribute is set on each matching entry, and nothing is added when the field has
        ' none, as with the other Apply methods.
        For i = 0 To field.Attributes.Count - 1

            If field.Attributes(i).GetType().ToString = "Act.Framework.Database.DecimalPrecisionAttribute" Then

                ldp = New DecimalPrecisionAttribute(precision, scale)

                field.Attributes(i) = ldp

            End If

        Next

        ' trans records whether the lock was actually taken, so the Finally below unlocks only a
        ' lock this call holds.
        trans = False

        Try

            ' Any failure to lock is swallowed and leaves trans False, so the update still runs.
            CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))

            trans = True

        Catch ex As Exception

        End Try

        Try

            CurrentFramework.Fields.Update(field)

        Finally

            Try

                ' Errors while unlocking are swallowed too, so they cannot hide an exception from
                ' Update.
                If trans Then

                    CurrentFramework.Database.UnlockDatabase()

                End If

            Catch ex As Exception

            End Try

        End Try

        ' The precision argument is returned even if no attribute matched, so it does not confirm
        ' the stored value.
        Return precision

    End Function

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function GetDecimalPrecision(ByVal fieldName As Object, ByVal context As RecordContext) As Integer

        Dim i As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim precision As Integer

        i = 0

        rt = GetRecordType(context)

        field = CType(CurrentFramework.Fields.GetFields(rt)(fieldName), FieldDescriptor)

        precision = 0

        For i = 0 To field.Attributes.Count - 1

            If field.Attributes(i).GetType().ToString = "Act.Framework.Database.DecimalPrecisionAttribute" Then

                ' With several matches, the last one's precision wins, and a field without one
                ' returns 0.
                precision = DirectCast(field.Attributes(i), DecimalPrecisionAttribute).Precision

            End If

        Next

        Return precision

    End Function

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function GetDecimalScale(ByVal fieldName As Object, ByVal context As RecordContext) As Integer

        Dim i As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim scale As Integer

        i = 0

        rt = GetRecordType(context)

        field = CType(CurrentFramework.Fields.GetFields(rt)(fieldName), FieldDescriptor)

        scale = 0

        For i = 0 To field.Attributes.Count - 1

            If field.Attributes(i).GetType().ToString = "Act.Framework.Database.DecimalPrecisionAttribute" Then

                ' Reads the same attribute as GetDecimalPrecision, so for a stored 10 and 2 this
                ' returns 2; it returns 0 when none is found.
                scale = DirectCast(field.Attributes(i), DecimalPrecisionAttribute).Scale

            End If

        Next

        Return scale

    End Function

    ''' <summary>
    ''' Same rules as ApplyMaskAttribute: defaultValue must be a String or Nothing, and only an existing
    ''' default value attribute is replaced.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function ApplyDefaultValue(ByVal fieldName As Object, ByVal context As RecordContext, ByVal defaultValue As Object) As String

        Dim i As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim defaulti As DefaultValueAttribute

        i = 0

        rt = GetRecordType(context)

        field = CType(CurrentFramework.Fields.GetFields(rt)(fieldName), FieldDescriptor)

        For i = 0 To field.Attributes.Count - 1

            If field.Attributes(i).GetType().ToString = "Act.Framework.Database.DefaultValueAttribute" Then

                ' The cast happens only on a match, mirroring ApplyMaskAttribute, and Nothing
                ' passes the cast as a null default.
                defaulti = New DefaultValueAttribute(DirectCast(defaultValue, String))

                field.Attributes(i) = defaulti

            End If

        Next

        CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))

        Try
            CurrentFramework.Fields.Update(field)
        Finally
            CurrentFramework.Database.UnlockDatabase()
        End Try

        ' The return casts again, so a non-string argument throws here even when no attribute
        ' matched, but only after the field has been saved.
        Return DirectCast(defaultValue, String)

    End Function

End Module
End Namespace
