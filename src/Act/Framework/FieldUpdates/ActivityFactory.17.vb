' Works out which accessors a record should have from a list of names and writes that list back
' through the framework manager chosen by the record's runtime type name. The names are first
' matched against every accessor known to the contact manager. The record's current accessors are
' then fetched and either reduced by the matches, extended by them, or replaced outright. A write
' and final record call happen only if something changed. All framework members are reached
' late-bound through CallByName, most with a second member name tried when the first call throws.
Imports Act.Framework.Contacts
Imports Act.Framework.MutableEntities

Namespace Act.Framework.FieldUpdates
    Partial Module ActivityFactory

        ''' <summary>
        ''' removeAccess and addAccess choose the mode, and leaving both False means replace. When
        ''' both are True, removal runs first and the add step cannot overwrite its result. skipSave
        ''' suppresses only the closing call on the record.
        ''' </summary>
        Public Sub ApplyRecordAccess(ByVal accessorNames As Object, ByVal record As Object, Optional ByVal skipSave As Boolean = False, Optional ByVal addAccess As Boolean = False, Optional ByVal removeAccess As Boolean = False)
            Dim accessors As List(Of Accessor)
            Dim allAccessors As Accessor()
            Dim changed As Boolean
            Dim existing As List(Of Accessor)
            Dim merged As List(Of Accessor)
            Dim found As Boolean
            Dim matched As List(Of Accessor)

            Try
                ' A property on the record is read and, when True, the same method that closes the
                ' routine is invoked first; any failure here is ignored.
                If CBool(CallByName(record, DecodeString(26296), CallType.Get)) Then
                    CallByName(record, DecodeString(7674), CallType.Method)
                End If
            Catch ex As Exception
            End Try
            accessors = New List(Of Accessor)
            allAccessors = CType(GetAllAccessors(GetContactManager(GetFramework())), Accessor())

            ' Both sides pass through ToText, FoldText and NormalizeText before comparing with
            ' AccessorKey; Exit For adds each accessor at most once, in allAccessors order.
            For i As Integer = 0 To allAccessors.Length - 1
                For j As Integer = 0 To CType(accessorNames, Array).Length - 1
                    If NormalizeText(FoldText(ToText(CType(accessorNames, Object())(j)))) = NormalizeText(FoldText(ToText(AccessorKey(allAccessors(i))))) Then
                        accessors.Add(allAccessors(i))
                        Exit For
                    End If
                Next
            Next

            changed = False
            If removeAccess Then
                existing = New List(Of Accessor)
                Try
                    ' If both member names fail, existing stays empty, so nothing is removed and
                    ' the result is an empty list.
                    existing.AddRange(CType(CallByName(GetContactManager(GetFramework()), DecodeString(26310), CallType.Method, record), IEnumerable(Of Accessor)))
                Catch ex As Exception
                    Try
                        existing.AddRange(CType(CallByName(GetContactManager(GetFramework()), DecodeString(26338), CallType.Method, record), IEnumerable(Of Accessor)))
                    Catch ex2 As Exception
                    End Try
                End Try
                ' Walking from last to first keeps the indices still to be visited valid after an
                ' entry is removed. Example: current [A,B,C] with names matching B leaves [A,C]
                ' and sets changed.
                For i As Integer = AccessorCount(existing) - 1 To 0 Step -1
                    For j As Integer = 0 To AccessorCount(accessors) - 1
                        If AccessorKey(existing(i)) = AccessorKey(accessors(j)) And AccessorKind(existing(i)) = AccessorKind(accessors(j)) Then
                            RemoveAccessorAt(existing, i)
                            changed = True
                            Exit For
                        End If
                    Next
                Next
                ' In remove mode the value written is the current list minus the matches, not the
                ' matches themselves.
                accessors = existing
            End If

            If addAccess Then
                merged = New List(Of Accessor)
                Try
                    merged.AddRange(CType(CallByName(GetContactManager(GetFramework()), DecodeString(26310), CallType.Method, record), IEnumerable(Of Accessor)))
                Catch ex As Exception
                    Try
                        merged.AddRange(CType(CallByName(GetContactManager(GetFramework()), DecodeString(26338), CallType.Method, record), IEnumerable(Of Accessor)))
                    Catch ex2 As Exception
                        ' Without the current list nothing is stored, so no access is lost.
                        Return
                    End Try
                End Try
                ' Matches compare both key and kind. Example: current [A] and matches [A,B]
                ' appends B, giving [A,B] with changed set.
                For i As Integer = 0 To AccessorCount(accessors) - 1
                    found = False
                    For j As Integer = 0 To AccessorCount(merged) - 1
                        If AccessorKey(merged(j)) = AccessorKey(accessors(i)) And AccessorKind(merged(j)) = AccessorKind(accessors(i)) Then
                            found = True
                            Exit For
                        End If
                    Next
                    If Not found Then
                        merged.Add(accessors(i))
                        changed = True
                    End If
                Next
                ' After a removal the current list is not taken back, so the removal stays.
                If changed And Not removeAccess Then
                    accessors = merged
                End If
            End If

            ' Replace mode rebuilds the list from the names alone, in name order, using
            ' NormalizeText only. A name given twice adds its accessor twice. No match at all
            ' leaves changed False.
            If Not removeAccess And Not addAccess Then
                matched = New List(Of Accessor)
                For i As Integer = 0 To CType(accessorNames, Array).Length - 1
                    For j As Integer = 0 To allAccessors.Length - 1
                        If NormalizeText(CType(accessorNames, Object())(i)) = NormalizeText(AccessorKey(allAccessors(j))) Then
                            matched.Add(allAccessors(j))
                            changed = True
                        End If
                    Next
                Next
                If changed Then
                    accessors = matched
                End If
            End If

            ' Returning here skips both the write and the closing call, so an unchanged record is
            ' not touched again.
            If Not changed Then
                Return
            End If

            ' The branch is picked by comparing the type's full name as text. Contacts are written
            ' only when their access type is Limited or they are of type User.
            If TextEquals(record.GetType().ToString(), DecodeString(1612)) Then
                If ContactAccessType(CType(record, Contact)) = AccessType.Limited Or ContactKind(CType(record, Contact)) = ContactType.User Then
                    Try
                        CallByName(GetContactManager(GetFramework()), DecodeString(26380), CallType.Method, record, ToAccessorArray(accessors))
                    Catch ex As Exception
                        Try
                            CallByName(GetContactManager(GetFramework()), DecodeString(26408), CallType.Method, record, ToAccessorArray(accessors))
                        Catch ex2 As Exception
                            ' The message shows the first exception's text and source, not those
                            ' of the fallback call.
                            MsgBox(ErrorMessage(ex) & DecodeString(4608) & ErrorSource(ex))
                        End Try
                    End Try
                End If
            ElseIf TextEquals(record.GetType().ToString(), DecodeString(26450)) Then
                Try
                    ' For the other record types the write error is ignored, and a type matching
                    ' no branch gets no write but still reaches the closing call.
                    CallByName(GetSecondManager(GetFramework()), DecodeString(26380), CallType.Method, record, ToAccessorArray(accessors))
                Catch ex As Exception
                End Try
            ElseIf TextEquals(record.GetType().ToString(), DecodeString(1648)) Then
                Try
                    CallByName(GetThirdManager(GetFramework()), DecodeString(26380), CallType.Method, record, ToAccessorArray(accessors))
                Catch ex As Exception
                End Try
            ElseIf TextEquals(record.GetType().ToString(), DecodeString(20472)) Then
                Try
                    CallByName(GetFourthManager(GetFramework()), DecodeString(26380), CallType.Method, record, ToAccessorArray(accessors))
                Catch ex As Exception
                End Try
            End If

            Try
                If Not skipSave Then
                    ' Errors from this closing call are swallowed.
                    CallByName(record, DecodeString(7674), CallType.Method)
                End If
            Catch ex As Exception
            End Try
        End Sub

    End Module
End Namespace
