' Holds one recurring schedule (a kind, a time of day, chosen weekdays, chosen week-of-month
' ordinals, and an every-x-days interval counted from an anchor date) and decides whether it is
' due at the current moment. IsDueToday chains three tests: isEveryXDayValid checks the interval,
' the time must match to the second, and getExecWeekday finds the ordinal of today's weekday,
' which is then checked against both lists. ToXml and LoadXml turn the same fields into DataSet
' XML and back, optionally Base64 encoded. The Parse helpers turn stored names back into enum
' values so that list lookups match. Every decision reads the clock through Now.
Imports System.IO
Imports System.Xml

Namespace Scheduling
    ''' <summary>
    ''' As a Structure, assignment copies the fields, but the two ArrayLists stay shared by
    ''' reference between copies. The implicit parameterless constructor leaves both lists Nothing
    ''' and IsInitialized False.
    ''' </summary>
    Friend Structure RecurrenceSchedule

        ' the type specifies the overall type of daily (weekdays, every time or every x days)
        Private m_Type As RecurrenceType
        ''' <summary>
        ''' Only the hour, minute and second of this value are used, through the HH:mm:ss comparison
        ''' in IsDueToday.
        ''' </summary>
        Private m_Time As Date
        ' selected weekdays to execute the schedule (e.g. monday, wednesday)
        Private m_WeekdaysEntry As ArrayList
        ' contains specific subtype information
        Private m_SubType As ArrayList
        ' considers only xday combined with the type "everytime"
        Private m_EveryXDays As Integer
        ' fixed date to start calculations from
        Private m_AnchorDate As Date
        ''' <summary>
        ''' Set True by all three constructors, and written and restored by ToXml and LoadXml;
        ''' IsDueToday does not consult it.
        ''' </summary>
        Private m_IsInitialized As Boolean
        ''' <summary>
        ''' IsDueToday neither reads nor sets this flag, so a due schedule reports True again on
        ''' every call within the same matching second.
        ''' </summary>
        Private m_IsExecuted As Boolean
        ''' <summary>
        ''' These three tables are rebuilt by each ToXml call and replaced by each LoadXml call;
        ''' they only carry data between the fields and a DataSet.
        ''' </summary>
        Private m_DailyWeekdayTable As DataTable
        Private m_DailySubTypeTable As DataTable
        Private m_DailyTimeTable As DataTable

#Region "Constructor"

        ''' <summary>
        ''' Selects every weekday and every ordinal that getExecWeekday can return, so for
        ''' EverytimeTypes only the interval, the anchor date and the time decide whether the
        ''' schedule is due.
        ''' </summary>
        Public Sub New(ByVal Type As RecurrenceType, ByVal Time As Date, ByVal EveryXDays As Integer, ByVal AnchorDate As Date)
            Me.m_Type = Type
            Me.m_Time = Time
            Me.m_EveryXDays = EveryXDays
            ' date that is used as entry for all subsequent calculations
            Me.m_AnchorDate = AnchorDate

            ' WeekOrdinal.Fifth is left out, but getExecWeekday never returns it because it turns
            ' a fifth occurrence into FifthLast.
            Me.m_SubType = New ArrayList
            Me.m_SubType.Add(WeekOrdinal.First)
            Me.m_SubType.Add(WeekOrdinal.Second)
            Me.m_SubType.Add(WeekOrdinal.Third)
            Me.m_SubType.Add(WeekOrdinal.Fourth)
            Me.m_SubType.Add(WeekOrdinal.FourthLast)
            Me.m_SubType.Add(WeekOrdinal.FifthLast)
            Me.m_SubType.Add(WeekOrdinal.Last)

            Me.m_WeekdaysEntry = New ArrayList
            Me.m_WeekdaysEntry.Add(DayOfWeek.Sunday)
            Me.m_WeekdaysEntry.Add(DayOfWeek.Monday)
            Me.m_WeekdaysEntry.Add(DayOfWeek.Tuesday)
            Me.m_WeekdaysEntry.Add(DayOfWeek.Wednesday)
            Me.m_WeekdaysEntry.Add(DayOfWeek.Thursday)
            Me.m_WeekdaysEntry.Add(DayOfWeek.Friday)
            Me.m_WeekdaysEntry.Add(DayOfWeek.Saturday)

            Me.m_IsInitialized = True
            Me.m_IsExecuted = False
        End Sub

        ''' <summary>
        ''' The caller's weekday list is stored as given, not copied, and all ordinals are allowed,
        ''' so any occurrence of a chosen weekday qualifies. EveryXDays stays 0 and AnchorDate keeps
        ''' Date's default, which matters only if Type is EverytimeTypes.
        ''' </summary>
        Public Sub New(ByVal Type As RecurrenceType, ByVal Time As Date, ByVal ArrayListWeekdaysEntry As ArrayList)
            Me.m_Type = Type
            Me.m_Time = Time

            ' array contains the selected weekdays (if checkbox selected)
            Me.m_WeekdaysEntry = ArrayListWeekdaysEntry

            Me.m_SubType = New ArrayList
            Me.m_SubType.Add(WeekOrdinal.First)
            Me.m_SubType.Add(WeekOrdinal.Second)
            Me.m_SubType.Add(WeekOrdinal.Third)
            Me.m_SubType.Add(WeekOrdinal.Fourth)
            Me.m_SubType.Add(WeekOrdinal.FourthLast)
            Me.m_SubType.Add(WeekOrdinal.FifthLast)
            Me.m_SubType.Add(WeekOrdinal.Last)

            Me.m_IsInitialized = True
            Me.m_IsExecuted = False
        End Sub

        ''' <summary>
        ''' Both lists are stored by reference. IsDueToday calls IndexOf on both, so neither may be
        ''' Nothing by the time it runs.
        ''' </summary>
        Public Sub New(ByVal Type As RecurrenceType, ByVal Time As Date, ByVal ArrayListWeekdaysEntry As ArrayList, ByVal ArrayListSubType As ArrayList)
            Me.m_Type = Type
            Me.m_Time = Time

            Me.m_WeekdaysEntry = ArrayListWeekdaysEntry
            Me.m_SubType = ArrayListSubType

            Me.m_IsInitialized = True
            Me.m_IsExecuted = False
        End Sub

#End Region

        Public Property IsInitialized() As Boolean
            Get
                Return Me.m_IsInitialized
            End Get
            Set(ByVal value As Boolean)
                Me.m_IsInitialized = value
            End Set
        End Property

        Public Property Type() As RecurrenceType
            Get
                Return Me.m_Type
            End Get
            Set(ByVal value As RecurrenceType)
                Me.m_Type = value
            End Set
        End Property

        Public Property Time() As Date
            Get
                Return Me.m_Time
            End Get
            Set(ByVal value As Date)
                Me.m_Time = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the stored list itself, so changes made through it alter this schedule.
        ''' </summary>
        Public Function GetDaysOfWeek() As ArrayList
            Return Me.m_WeekdaysEntry
        End Function

        Public Sub SetDaysOfWeek(ByVal value As ArrayList)
            Me.m_WeekdaysEntry = value
        End Sub

        Public Function GetWeekOrdinals() As ArrayList
            Return Me.m_SubType
        End Function

        Public Sub SetWeekOrdinals(ByVal value As ArrayList)
            Me.m_SubType = value
        End Sub

        Public Property EveryXDays() As Integer
            Get
                Return Me.m_EveryXDays
            End Get
            Set(ByVal value As Integer)
                Me.m_EveryXDays = value
            End Set
        End Property

        Public Property AnchorDate() As Date
            Get
                Return Me.m_AnchorDate
            End Get
            Set(ByVal value As Date)
                Me.m_AnchorDate = value
            End Set
        End Property

        ''' <summary>
        ''' Steps forward from the anchor date by EveryXDays until reaching today or later, and is
        ''' true only if a step lands exactly on today. Example: anchor 1 March, every 3 days, today
        ''' 7 March: 1, 4, 7, so true. On 8 March the steps go 1, 4, 7, 10, and 10 is not 8, so
        ''' false.
        ''' </summary>
        Private Function isEveryXDayValid() As Boolean
            Dim bRet As Boolean
            Dim dateNext, dateAnchor As Date

            If Me.m_Type = RecurrenceType.EverytimeTypes Then

                ' repeat for every x days (like every 3 days after anchordate)
                dateAnchor = Me.AnchorDate
                dateNext = dateAnchor.Date

                ' A zero or negative interval skips the loop, and an anchor after today also skips
                ' it. In both cases the result is true only when the anchor date is today.
                Do While dateNext.Ticks < Now.Date.Ticks AndAlso Me.m_EveryXDays > 0
                    dateNext = dateNext.AddDays(Me.m_EveryXDays)
                Loop

                ' only the current day is valid
                If dateNext.Date = Now.Date Then
                    bRet = True
                Else
                    bRet = False
                End If
            Else
                ' The other types are not limited by the interval.
                bRet = True
            End If

            Return bRet
        End Function

        ''' <summary>
        ''' Due means three things hold at once: the interval allows today, the clock matches Time
        ''' to the second, and today's week-of-month ordinal and weekday are both selected. Any
        ''' failed test yields False.
        ''' </summary>
        Public Function IsDueToday() As Boolean
            Dim bRet As Boolean

            If isEveryXDayValid() Then

                ' Formatted times are compared to the second, so the schedule is due only during
                ' the one second that matches. A caller polling less often than once a second can
                ' miss it. Example: Time 08:30:00 matches from 08:30:00.000 to 08:30:00.999.
                If Me.m_Time.ToString("HH:mm:ss") = Now.ToString("HH:mm:ss") Then

                    Select Case getExecWeekday()
                        ' A fourth occurrence that is also the month's last, and any fifth
                        ' occurrence, count only when Last is selected. So with Fourth selected
                        ' alone, the fourth Tuesday of a month with four Tuesdays does not fire.
                        Case WeekOrdinal.FourthLast
                            If Me.m_SubType.IndexOf(WeekOrdinal.Last) > -1 Then
                                ' IndexOf compares boxed DayOfWeek values by equality, which is
                                ' why LoadXml parses stored names back into DayOfWeek rather than
                                ' keeping strings.
                                If Me.m_WeekdaysEntry.IndexOf(Now.DayOfWeek) > -1 Then
                                    bRet = True
                                Else
                                    bRet = False
                                End If
                            Else
                                bRet = False
                            End If

                        Case WeekOrdinal.FifthLast
                            If Me.m_SubType.IndexOf(WeekOrdinal.Last) > -1 Then
                                If Me.m_WeekdaysEntry.IndexOf(Now.DayOfWeek) > -1 Then
                                    bRet = True
                                Else
                                    bRet = False
                                End If
                            Else
                                bRet = False
                            End If

                        Case Else
                            ' only favored weekdays are valid
                            If Me.m_SubType.IndexOf(getExecWeekday()) > -1 Then
                                If Me.m_WeekdaysEntry.IndexOf(Now.DayOfWeek) > -1 Then
                                    bRet = True
                                Else
                                    bRet = False
                                End If
                            Else
                                bRet = False
                            End If
                    End Select
                Else
                    bRet = False
                End If
            Else
                bRet = False
            End If

            Return bRet
        End Function

        ''' <summary>
        ''' Counts how often today's weekday has occurred in the current month up to today, then
        ''' looks ahead to see whether it occurs again, and maps the result to an ordinal. A fourth
        ''' occurrence with no later one becomes FourthLast, and a fifth becomes FifthLast.
        ''' </summary>
        Private Function getExecWeekday() As WeekOrdinal
            Dim dayToday As DayOfWeek
            Dim i As Integer
            Dim intCount As Integer
            Dim bFound As Boolean
            Dim dt As Date

            dt = Now
            dayToday = dt.DayOfWeek
            ' Starting at -1 makes the count zero-based, so the first occurrence yields 0. The
            ' count is compared with WeekOrdinal.Fourth and Fifth and finally cast straight to
            ' WeekOrdinal, so it relies on the enum's numeric values lining up with it.
            intCount = -1
            bFound = False

            dt = Now
            For i = 1 To dt.Day
                ' Each day from the 1st through today is rebuilt from the current year, month and
                ' i so its weekday can be tested.
                dt = CDate(Now.Year & "." & Now.Month & "." & i)

                If dt.DayOfWeek = dayToday Then
                    intCount += 1
                End If
            Next

            ' A fifth occurrence is turned into FifthLast before the cast.
            If intCount = WeekOrdinal.Fifth Then
                ' A month has at most 31 days, so a fifth occurrence is always the last one and
                ' needs no look-ahead.
                intCount = WeekOrdinal.FifthLast
            End If

            dt = Now
            ' Scans the remaining days of the month; if today's weekday does not turn up again,
            ' today is its last occurrence.
            For i = dt.Day + 1 To Date.DaysInMonth(Now.Year, Now.Month)
                dt = CDate(Now.Year & "." & Now.Month & "." & i)

                If dt.DayOfWeek = dayToday Then
                    bFound = True
                End If
            Next

            ' Example: Tuesday the 24th in a 30-day month with Tuesdays on 3, 10, 17 and 24 gives
            ' a count of 3 and no later Tuesday, so the result becomes FourthLast. In a 31-day
            ' month the 31st is also a Tuesday, so the result stays Fourth.
            If Not bFound And intCount = WeekOrdinal.Fourth Then
                intCount = WeekOrdinal.FourthLast
            End If

            Return CType(intCount, WeekOrdinal)
        End Function

#Region "XmlOutput"

        ''' <summary>
        ''' Writes the weekday list, the ordinal list and the scalar settings into three tables of
        ''' one DataSet and returns its XML, Base64 encoded when pBEncode is set. LoadXml reads back
        ''' the same table and column names.
        ''' </summary>
        Public Function ToXml(ByVal pBEncode As Boolean) As String
            Dim strRet As String
            Dim dsDailyTasks As DataSet
            Dim colDailyTasks As DataColumn
            Dim dtrowDailyTasks As DataRow
            Dim i As Integer
            Dim strXml As String

            dsDailyTasks = New DataSet

            Me.m_DailyWeekdayTable = New DataTable
            Me.m_DailyWeekdayTable.TableName = "tb_DailyWeekday"

            Me.m_DailySubTypeTable = New DataTable
            Me.m_DailySubTypeTable.TableName = "tb_DailySubType"

            Me.m_DailyTimeTable = New DataTable
            Me.m_DailyTimeTable.TableName = "dailytable"

            ' No column is given a DataType, so every value is stored as text; enum values go in
            ' as their names, which LoadXml's Parse helpers read back.
            colDailyTasks = New DataColumn
            colDailyTasks.Caption = "weekdayentry"
            colDailyTasks.ColumnName = "weekdayentry"
            Me.m_DailyWeekdayTable.Columns.Add(colDailyTasks)

            colDailyTasks = New DataColumn
            colDailyTasks.Caption = "subtypeentry"
            colDailyTasks.ColumnName = "subtypeentry"
            Me.m_DailySubTypeTable.Columns.Add(colDailyTasks)

            colDailyTasks = New DataColumn
            colDailyTasks.Caption = "VALUENAME"
            colDailyTasks.ColumnName = "VALUENAME"
            Me.m_DailyTimeTable.Columns.Add(colDailyTasks)

            colDailyTasks = New DataColumn
            colDailyTasks.Caption = "VALUE"
            colDailyTasks.ColumnName = "VALUE"
            Me.m_DailyTimeTable.Columns.Add(colDailyTasks)

            ' A Nothing list adds no rows. With no rows a table writes no elements, so LoadXml
            ' then finds no such table and keeps the list it already has.
            If Not Me.m_WeekdaysEntry Is Nothing Then
                For i = 0 To Me.m_WeekdaysEntry.Count - 1
                    dtrowDailyTasks = Me.m_DailyWeekdayTable.NewRow()
                    dtrowDailyTasks(0) = Me.m_WeekdaysEntry(i)
                    Me.m_DailyWeekdayTable.Rows.Add(dtrowDailyTasks)
                Next
            End If

            If Not Me.m_SubType Is Nothing Then
                For i = 0 To Me.m_SubType.Count - 1
                    dtrowDailyTasks = Me.m_DailySubTypeTable.NewRow()
                    dtrowDailyTasks(0) = Me.m_SubType(i)
                    Me.m_DailySubTypeTable.Rows.Add(dtrowDailyTasks)
                Next
            End If

            ' Scalar settings go into one name/value table. LoadXml dispatches on VALUENAME, so
            ' these six names must match its Select Case.
            dtrowDailyTasks = Me.m_DailyTimeTable.NewRow()
            dtrowDailyTasks("VALUENAME") = "Type"
            dtrowDailyTasks("VALUE") = Me.m_Type
            Me.m_DailyTimeTable.Rows.Add(dtrowDailyTasks)

            dtrowDailyTasks = Me.m_DailyTimeTable.NewRow()
            dtrowDailyTasks("VALUENAME") = "Time"
            dtrowDailyTasks("VALUE") = Me.m_Time
            Me.m_DailyTimeTable.Rows.Add(dtrowDailyTasks)

            dtrowDailyTasks = Me.m_DailyTimeTable.NewRow()
            dtrowDailyTasks("VALUENAME") = "EveryXDays"
            dtrowDailyTasks("VALUE") = Me.m_EveryXDays
            Me.m_DailyTimeTable.Rows.Add(dtrowDailyTasks)

            dtrowDailyTasks = Me.m_DailyTimeTable.NewRow()
            dtrowDailyTasks("VALUENAME") = "AnchorDate"
            dtrowDailyTasks("VALUE") = Me.m_AnchorDate
            Me.m_DailyTimeTable.Rows.Add(dtrowDailyTasks)

            dtrowDailyTasks = Me.m_DailyTimeTable.NewRow()
            dtrowDailyTasks("VALUENAME") = "IsInitialized"
            dtrowDailyTasks("VALUE") = Me.m_IsInitialized
            Me.m_DailyTimeTable.Rows.Add(dtrowDailyTasks)

            dtrowDailyTasks = Me.m_DailyTimeTable.NewRow()
            dtrowDailyTasks("VALUENAME") = "IsExecuted"
            dtrowDailyTasks("VALUE") = Me.m_IsExecuted
            Me.m_DailyTimeTable.Rows.Add(dtrowDailyTasks)

            ' The tables are attached only long enough to produce the XML. They are then removed
            ' because a DataTable can belong to only one DataSet at a time.
            dsDailyTasks.Tables.Add(Me.m_DailyWeekdayTable)
            dsDailyTasks.Tables.Add(Me.m_DailySubTypeTable)
            dsDailyTasks.Tables.Add(Me.m_DailyTimeTable)

            strXml = dsDailyTasks.GetXml()

            dsDailyTasks.Tables.Remove(Me.m_DailyWeekdayTable)
            dsDailyTasks.Tables.Remove(Me.m_DailySubTypeTable)
            dsDailyTasks.Tables.Remove(Me.m_DailyTimeTable)

            ' With pBEncode, the XML text passes through ListView4Act.General.SerializeObject and
            ' the returned bytes become Base64 text. LoadXml must then be called with pBEncoded
            ' True.
            If pBEncode Then
                strRet = Convert.ToBase64String(ListView4Act.General.SerializeObject(strXml))
            Else
                strRet = strXml
            End If

            Return strRet
        End Function

#End Region

#Region "XmlInput"

        ''' <summary>
        ''' Rebuilds the fields from text produced by ToXml. Tables or names that are absent leave
        ''' the matching fields as they were, so loading partial XML merges into the current state.
        ''' </summary>
        Public Sub LoadXml(ByVal pStringInput As String, ByVal pBEncoded As Boolean)
            Dim dsDailyData As DataSet
            Dim i As Integer
            Dim srInput As StringReader
            Dim xmlSettings As XmlReaderSettings
            Dim strValueName As String

            dsDailyData = New DataSet

            If pBEncoded Then
                ' Reverses ToXml's encoding: Base64 decoding first, then
                ' ListView4Act.General.DeserializeObject back to the XML text.
                pStringInput = ListView4Act.General.DeserializeObject(Convert.FromBase64String(pStringInput))
            End If

            srInput = New StringReader(pStringInput)
            xmlSettings = New XmlReaderSettings
            ' With these settings a document containing a DTD makes ReadXml throw, and no external
            ' resources are resolved.
            xmlSettings.DtdProcessing = DtdProcessing.Prohibit
            xmlSettings.XmlResolver = Nothing
            ' Without a schema, ReadXml infers the tables from the element names that ToXml wrote.
            dsDailyData.ReadXml(XmlReader.Create(srInput, xmlSettings))

            Me.m_DailyWeekdayTable = dsDailyData.Tables("tb_DailyWeekday")
            Me.m_DailySubTypeTable = dsDailyData.Tables("tb_DailySubType")
            Me.m_DailyTimeTable = dsDailyData.Tables("dailytable")

            ' A present table replaces the list with a new one, so a list obtained earlier from
            ' GetDaysOfWeek no longer tracks this schedule.
            If Not Me.m_DailyWeekdayTable Is Nothing Then
                Me.m_WeekdaysEntry = New ArrayList
                For i = 0 To Me.m_DailyWeekdayTable.Rows.Count - 1
                    Me.m_WeekdaysEntry.Add(ParseDayOfWeek(CStr(Me.m_DailyWeekdayTable.Rows(i)(0))))
                Next
            End If

            If Not Me.m_DailySubTypeTable Is Nothing Then
                Me.m_SubType = New ArrayList
                For i = 0 To Me.m_DailySubTypeTable.Rows.Count - 1
                    Me.m_SubType.Add(ParseWeekOrdinal(CStr(Me.m_DailySubTypeTable.Rows(i)(0))))
                Next
            End If

            ' each scheduler entry in table contains all information that the user chose and stored
            If Not Me.m_DailyTimeTable Is Nothing Then
                ' Rows are applied in order, so a repeated name ends with its last value. CDate,
                ' CInt and CBool throw on text they cannot convert.
                For i = 0 To Me.m_DailyTimeTable.Rows.Count - 1
                    strValueName = ListView4Act.General.ToSafeString(Me.m_DailyTimeTable.Rows(i)("VALUENAME"))

                    Select Case strValueName
                        Case "Type"
                            Me.m_Type = ParseRecurrenceType(CStr(Me.m_DailyTimeTable.Rows(i)("VALUE")))
                        Case "Time"
                            Me.m_Time = CDate(Me.m_DailyTimeTable.Rows(i)("VALUE"))
                        Case "EveryXDays"
                            Me.m_EveryXDays = CInt(Me.m_DailyTimeTable.Rows(i)("VALUE"))
                        Case "AnchorDate"
                            Me.m_AnchorDate = CDate(Me.m_DailyTimeTable.Rows(i)("VALUE"))
                        Case "IsInitialized"
                            Me.m_IsInitialized = CBool(Me.m_DailyTimeTable.Rows(i)("VALUE"))
                        Case "IsExecuted"
                            Me.m_IsExecuted = CBool(Me.m_DailyTimeTable.Rows(i)("VALUE"))
                    End Select
                Next
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Matches the exact, case-sensitive enum names that ToXml writes; any other text falls
        ''' back to EverytimeTypes.
        ''' </summary>
        Private Function ParseRecurrenceType(ByVal pValue As String) As RecurrenceType
            Dim ret As RecurrenceType

            Select Case pValue
                Case "EverytimeTypes"
                    ret = RecurrenceType.EverytimeTypes
                Case "RegularTypes"
                    ret = RecurrenceType.RegularTypes
                Case "WeekdayTypes"
                    ret = RecurrenceType.WeekdayTypes
                Case Else
                    ret = RecurrenceType.EverytimeTypes
            End Select

            Return ret
        End Function

        ''' <summary>
        ''' Upper-casing both sides makes the match case-insensitive; unrecognised text falls back
        ''' to Monday.
        ''' </summary>
        Private Function ParseDayOfWeek(ByVal pValue As String) As DayOfWeek
            Dim ret As DayOfWeek
            Dim strValue As String

            strValue = pValue.ToUpper()

            Select Case strValue
                Case DayOfWeek.Sunday.ToString().ToUpper()
                    ret = DayOfWeek.Sunday
                Case DayOfWeek.Monday.ToString().ToUpper()
                    ret = DayOfWeek.Monday
                Case DayOfWeek.Tuesday.ToString().ToUpper()
                    ret = DayOfWeek.Tuesday
                Case DayOfWeek.Wednesday.ToString().ToUpper()
                    ret = DayOfWeek.Wednesday
                Case DayOfWeek.Thursday.ToString().ToUpper()
                    ret = DayOfWeek.Thursday
                Case DayOfWeek.Friday.ToString().ToUpper()
                    ret = DayOfWeek.Friday
                Case DayOfWeek.Saturday.ToString().ToUpper()
                    ret = DayOfWeek.Saturday
                Case Else
                    ret = DayOfWeek.Monday
            End Select

            Return ret
        End Function

        ''' <summary>
        ''' Same pattern as ParseDayOfWeek, and Fifth is accepted here too; unrecognised text falls
        ''' back to First.
        ''' </summary>
        Private Function ParseWeekOrdinal(ByVal pValue As String) As WeekOrdinal
            Dim ret As WeekOrdinal
            Dim strValue As String

            strValue = pValue.ToUpper()

            Select Case strValue
                Case WeekOrdinal.First.ToString().ToUpper()
                    ret = WeekOrdinal.First
                Case WeekOrdinal.Second.ToString().ToUpper()
                    ret = WeekOrdinal.Second
                Case WeekOrdinal.Third.ToString().ToUpper()
                    ret = WeekOrdinal.Third
                Case WeekOrdinal.Fourth.ToString().ToUpper()
                    ret = WeekOrdinal.Fourth
                Case WeekOrdinal.Fifth.ToString().ToUpper()
                    ret = WeekOrdinal.Fifth
                Case WeekOrdinal.FourthLast.ToString().ToUpper()
                    ret = WeekOrdinal.FourthLast
                Case WeekOrdinal.FifthLast.ToString().ToUpper()
                    ret = WeekOrdinal.FifthLast
                Case WeekOrdinal.Last.ToString().ToUpper()
                    ret = WeekOrdinal.Last
                Case Else
                    ret = WeekOrdinal.First
            End Select

            Return ret
        End Function

    End Structure
End Namespace
