Imports System.Runtime.CompilerServices
Imports Act.Framework.Database
Imports Act.Framework.PickLists

Namespace Act.Framework.FieldUpdates
Partial Module ActivityFactory


    ''' <summary>
    ''' Returns the name of the pick list bound to field e of the record type for o. It returns an
    ''' empty string when the field has none or the lookup fails. If several pick list attributes
    ''' exist, the last one read wins.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function GetPickListValue(ByVal e As Object, ByVal o As RecordContext) As String

        Dim rt As RecordType = Nothing

        Dim field As FieldDescriptor = Nothing

        Dim k As String = Nothing

        Dim i As Integer

        i = 0

        rt = GetRecordType(o)

        field = CType(CurrentFramework.Fields.GetFields(rt)(e), FieldDescriptor)

        k = ""

        Try

            Dim pla As PickListAttribute

            For i = 0 To field.Attributes.Count - 1

                ' The match is on the exact runtime type name, so a subclass of PickListAttribute
                ' is not recognised here.
                If field.Attributes(i).GetType().ToString = "Act.Framework.Database.PickListAttribute" Then

                    Try

                        pla = CType(field.Attributes(i), PickListAttribute)

                        k = CurrentFramework.PickLists.GetPickList(pla.PickListID).Name

                    Catch z As Exception

                        ' A failed lookup clears only this attribute's result, and the loop goes
                        ' on to later attributes.
                        k = ""

                    End Try

                End If

            Next

        Catch z As Exception

            k = ""

        End Try

        Return k

    End Function

    ''' <summary>
    ''' Returns the item names of the field's pick list. It returns Nothing, not an empty array,
    ''' when there is no pick list or it cannot be read. A list with no items gives a zero-length
    ''' array, since New String(-1) {} has no elements.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function GetPickListItems(ByVal e As Object, ByVal o As RecordContext) As String()

        Dim f As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim z As String()

        Dim l As PickListItemCollection

        f = 0

        rt = GetRecordType(o)

        field = CType(CurrentFramework.Fields.GetFields(rt)(e), FieldDescriptor)

        z = Nothing

        l = Nothing

        Try

            Dim pla As PickListAttribute

            For f = 0 To field.Attributes.Count - 1

                If field.Attributes(f).GetType().ToString = "Act.Framework.Database.PickListAttribute" Then

                    Try

                        pla = CType(field.Attributes(f), PickListAttribute)

                        l = CurrentFramework.PickLists.GetPickList(pla.PickListID).GetList()

                    Catch ex As Exception

                        ' A later failing attribute discards a list already read from an earlier
                        ' one.
                        l = Nothing

                    End Try

                End If

            Next

        Catch ex As Exception

            l = Nothing

        End Try

        If l Is Nothing Then

            Return z

        End If

        z = New String(l.Count - 1) {}

        For f = 0 To l.Count - 1

            z(f) = CStr(l.Item(f).Name)

        Next

        Return z

    End Function

    ''' <summary>
    ''' Replaces any existing length attribute with one of length s and saves the field. No
    ''' attribute is added when the field has none, but the field is still saved and s is returned.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function ApplyLengthAttribute(ByVal e As Object, ByVal o As RecordContext, ByVal s As Integer) As Integer

        Dim i As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim la As LengthAttribute

        i = 0

        rt = GetRecordType(o)

        field = CType(CurrentFramework.Fields.GetFields(rt)(e), FieldDescriptor)

        la = New LengthAttribute(s)

        For i = 0 To field.Attributes.Count - 1

            ' TypeOf also matches subclasses, unlike the type-name checks used in the other
            ' routines.
            If TypeOf field.Attributes(i) Is LengthAttribute Then

                field.Attributes(i) = la

            End If

        Next

        CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))

        Try
            CurrentFramework.Fields.Update(field)
        Finally
            CurrentFramework.Database.UnlockDatabase()
        End Try

        Return la.Length

    End Function

    ''' <summary>
    ''' s must be a String or Nothing, or DirectCast throws, at the latest on return. Only an
    ''' existing mask attribute is replaced.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function ApplyMaskAttribute(ByVal e As Object, ByVal o As RecordContext, ByVal s As Object) As String

        Dim i As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim maski As MaskAttribute

        i = 0

        rt = GetRecordType(o)

        field = CType(CurrentFramework.Fields.GetFields(rt)(e), FieldDescriptor)

        For i = 0 To field.Attributes.Count - 1

            If field.Attributes(i).GetType().ToString = "Act.Framework.Database.MaskAttribute" Then

                maski = New MaskAttribute(DirectCast(s, String))

                field.Attributes(i) = maski

            End If

        Next

        CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))

        Try
            CurrentFramework.Fields.Update(field)
        Finally
            CurrentFramework.Database.UnlockDatabase()
        End Try

        Return DirectCast(s, String)

    End Function

    ''' <summary>
    ''' Returns the last mask found, or an empty string when the field has none.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function GetMaskValue(ByVal e As Object, ByVal o As RecordContext) As String

        Dim s As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim ustr As String

        s = 0

        rt = GetRecordType(o)

        field = CType(CurrentFramework.Fields.GetFields(rt)(e), FieldDescriptor)

        ustr = ""

        For s = 0 To field.Attributes.Count - 1

            If field.Attributes(s).GetType().ToString = "Act.Framework.Database.MaskAttribute" Then

                ustr = DirectCast(field.Attributes(s), MaskAttribute).Mask

            End If

        Next

        Return ustr

    End Function

    ''' <summary>
    ''' Sets precision s and scale on an existing decimal precision attribute, for example 10 and 2
    ''' for values like 12345678.90, and returns s.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function ApplyDecimalPrecision(ByVal e As Object, ByVal o As RecordContext, ByVal s As Integer, ByVal scale As Integer) As Integer

        Dim i As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim ldp As DecimalPrecisionAttribute

        Dim trans As Boolean

        i = 0

        rt = GetRecordType(o)

        field = CType(CurrentFramework.Fields.GetFields(rt)(e), FieldDescriptor)

        For i = 0 To field.Attributes.Count - 1

            If field.Attributes(i).GetType().ToString = "Act.Framework.Database.DecimalPrecisionAttribute" Then

                ldp = New DecimalPrecisionAttribute(s, scale)

                field.Attributes(i) = ldp

            End If

        Next

        trans = False

        ' A failed lock is ignored and the update still runs. trans records whether the lock was
        ' taken, so only a taken lock is released.
        Try

            CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))

            trans = True

        Catch z As Exception

        End Try

        Try

            CurrentFramework.Fields.Update(field)

        Finally

            Try

                If trans Then

                    CurrentFramework.Database.UnlockDatabase()

                End If

            Catch z As Exception

            End Try

        End Try

        Return s

    End Function

    ''' <summary>
    ''' Returns 0 when the field has no decimal precision attribute.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function GetDecimalPrecision(ByVal e As Object, ByVal o As RecordContext) As Integer

        Dim s As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim mi As Integer

        s = 0

        rt = GetRecordType(o)

        field = CType(CurrentFramework.Fields.GetFields(rt)(e), FieldDescriptor)

        mi = 0

        For s = 0 To field.Attributes.Count - 1

            If field.Attributes(s).GetType().ToString = "Act.Framework.Database.DecimalPrecisionAttribute" Then

                mi = DirectCast(field.Attributes(s), DecimalPrecisionAttribute).Precision

            End If

        Next

        Return mi

    End Function

    ''' <summary>
    ''' Returns 0 when the field has no decimal precision attribute.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function GetDecimalScale(ByVal e As Object, ByVal o As RecordContext) As Integer

        Dim s As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim mi As Integer

        s = 0

        rt = GetRecordType(o)

        field = CType(CurrentFramework.Fields.GetFields(rt)(e), FieldDescriptor)

        mi = 0

        For s = 0 To field.Attributes.Count - 1

            If field.Attributes(s).GetType().ToString = "Act.Framework.Database.DecimalPrecisionAttribute" Then

                mi = DirectCast(field.Attributes(s), DecimalPrecisionAttribute).Scale

            End If

        Next

        Return mi

    End Function

    ''' <summary>
    ''' Same rules as ApplyMaskAttribute: s must be a String or Nothing, and only an existing
    ''' default value attribute is replaced.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Function ApplyDefaultValue(ByVal e As Object, ByVal o As RecordContext, ByVal s As Object) As String

        Dim i As Integer

        Dim rt As RecordType

        Dim field As FieldDescriptor

        Dim defaulti As DefaultValueAttribute

        i = 0

        rt = GetRecordType(o)

        field = CType(CurrentFramework.Fields.GetFields(rt)(e), FieldDescriptor)

        For i = 0 To field.Attributes.Count - 1

            If field.Attributes(i).GetType().ToString = "Act.Framework.Database.DefaultValueAttribute" Then

                defaulti = New DefaultValueAttribute(DirectCast(s, String))

                field.Attributes(i) = defaulti

            End If

        Next

        CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))

        Try
            CurrentFramework.Fields.Update(field)
        Finally
            CurrentFramework.Database.UnlockDatabase()
        End Try

        Return DirectCast(s, String)

    End Function

End Module
End Namespace
