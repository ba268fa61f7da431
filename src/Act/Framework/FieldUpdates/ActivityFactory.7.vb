' Queries the current framework's activity and opportunity stores. GetActivitiesInRange builds
' in-filter criteria from optional fields and their value arrays, always adds a filter on
' IsCleared, and fetches activities sorted by start time over a window widened by two days on each
' side. It then keeps only activities whose rebuilt start and end times overlap the requested
' range. FindMatchingOpportunities loads every opportunity and keeps those whose field values
' equal the given values position by position.
Imports System.ComponentModel
Imports Act.Framework
Imports Act.Framework.Activities
Imports Act.Framework.Opportunities

Namespace Act.Framework.FieldUpdates
    Partial Module ActivityFactory
        ''' <summary>
        ''' Each entry of activityTypes is read as the value array for the field at the same
        ''' position in fields. Any exception during the query makes the function return Nothing.
        ''' </summary>
        Public Function GetActivitiesInRange(ByVal dateSelectedBegin As Date, ByVal dateSelectedEnd As Date, Optional fields As ActivityField() = Nothing, Optional activityTypes As Object() = Nothing) As ActivityList
            Dim list As ActivityList
            Dim i As Integer
            Dim field As ActivityField
            Dim act As Activity
            Dim sortField As ActivityFieldDescriptor
            Dim sortCriteria As ActivitySortCriteria
            Dim found As Activity()
            Dim foundCount As Integer
            Dim acts As Activity()
            Dim timeBegin As String
            Dim timeEnd As String
            Dim dtBegin As Date
            Dim dtEnd As Date
            Try
                Dim filter As ActivityFieldDescriptor() = Nothing
                Dim filters As ActivityInFilterCriteria() = Nothing

                If fields IsNot Nothing Then
                    ReDim filter(fields.Length - 1)
                    For Each field In fields
                        filter(i) = New ActivityFieldDescriptor(field)
                        i += 1
                    Next
                    ' The criteria array gets one more slot than there are fields, so the
                    ' IsCleared filter can go last. For example, with two fields, filters has
                    ' three slots: slots 0 and 1 take activityTypes(0) and activityTypes(1), and
                    ' after the loop i is 2.
                    ReDim filters(filter.Length)
                    For i = 0 To filters.Length - 2
                        filters(i) = New ActivityInFilterCriteria(filter(i), CType(activityTypes(i), Array))
                    Next
                    Dim clearedField As New ActivityFieldDescriptor(ActivityField.IsCleared)
                    ' Accepting both 0 and 1 for IsCleared admits cleared and uncleared activities
                    ' alike.
                    filters(i) = New ActivityInFilterCriteria(clearedField, New Byte() {0, 1})
                Else
                    ReDim filters(0)
                    Dim clearedField As New ActivityFieldDescriptor(ActivityField.IsCleared)
                    filters(0) = New ActivityInFilterCriteria(clearedField, New Byte() {0, 1})
                End If

                sortField = New ActivityFieldDescriptor(ActivityField.StartTime)
                sortCriteria = New ActivitySortCriteria(sortField, ListSortDirection.Ascending)
                ' The two-day margin lets the store return candidates by date alone. The exact
                ' time overlap is then checked below.
                list = CurrentFramework.Activities.GetActivities(sortCriteria, filters, dateSelectedBegin.AddDays(-2), dateSelectedEnd.AddDays(2))

                ReDim found(list.Count - 1)
                For i = 0 To list.Count - 1
                    If Trim(list(i).StartTimeText) <> "" Then
                        timeBegin = list(i).StartTimeText
                        timeEnd = list(i).EndTimeText
                    Else
                        timeBegin = ""
                        timeEnd = ""
                    End If
                    ' A full date-time is rebuilt from the activity's date plus its time text. The
                    ' time text is used only when the start-time text is not blank.
                    dtBegin = CDate(Format(list(i).StartTime, "") & "" & timeBegin)
                    dtEnd = CDate(Format(list(i).EndTime, "") & "" & timeEnd)
                    ' An activity is kept when it overlaps the range. For a range of 9:00–10:00,
                    ' an activity from 8:30 to 9:15 passes both tests, while one from 10:30 to
                    ' 11:00 fails the start test.
                    If dtEnd.Ticks >= dateSelectedBegin.Ticks Then
                        If dtBegin.Ticks <= dateSelectedEnd.Ticks Then
                            found(foundCount) = list(i)
                            foundCount += 1
                        End If
                    End If
                Next

                ' The matches are packed into an array that begins with a single empty slot. The
                ' first match fills that slot, and each later match grows the array by one. If
                ' nothing matches, the array stays one Nothing element.
                ReDim acts(0)
                acts(0) = Nothing
                If found IsNot Nothing Then
                    For Each act In found
                        If act IsNot Nothing Then
                            If acts.Length = 1 And acts(0) Is Nothing Then
                                acts(0) = act
                            Else
                                Dim previous As Activity() = acts
                                ReDim acts(previous.Length)
                                For i = 0 To previous.Length - 1
                                    acts(i) = previous(i)
                                Next
                                ' After the copy loop, i equals previous.Length, which is the new
                                ' last slot.
                                acts(i) = act
                            End If
                        End If
                    Next
                    Return New ActivityList(acts, sortField, ListSortDirection.Ascending)
                End If
            Catch ex As Exception
                Return Nothing
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' fields and values must be Object arrays, and values must be at least as long as fields.
        ''' If either one is Nothing, every opportunity matches.
        ''' </summary>
        Public Function FindMatchingOpportunities(fields As Object, values As Object) As Opportunity()
            Dim arr As New ArrayList
            Dim ops As OpportunityList = CurrentFramework.Opportunities.GetOpportunities(Nothing)
            Dim match As Boolean = True
            Dim x As Integer
            For Each opp As Opportunity In ops
                match = True
                If fields IsNot Nothing And values IsNot Nothing Then
                    For x = 0 To DirectCast(fields, Array).Length - 1
                        ' Values are compared with late-bound equality. A mismatch at any position
                        ' rejects the opportunity, though the loop still checks the remaining
                        ' fields.
                        If Not (GetFieldValue(opp, DirectCast(fields, Object())(x), False, False, True) = DirectCast(values, Object())(x)) Then
                            match = False
                        End If
                    Next
                End If
                If match Then
                    arr.Add(opp)
                End If
            Next
            ' When nothing matches, this sizes the array to zero length, so the caller gets an
            ' empty array rather than Nothing.
            Dim ret(arr.Count - 1) As Opportunity
            For x = 0 To arr.Count - 1
                ret(x) = CType(arr(x), Opportunity)
            Next
            Return ret
        End Function

    End Module
End Namespace
