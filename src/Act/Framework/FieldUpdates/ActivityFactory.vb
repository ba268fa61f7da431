' Wraps framework calls that record a history entry with a file attachment and schedule calendar
' activities for contacts. RecordHistoryWithAttachment builds a progress text as it goes. It
' returns the new history ID on success, or that text plus the exception chain on failure.
' TryCreateActivity and ScheduleActivityGuid resolve the target user from a user list cached in
' _cachedGrantors on first use, then fill and save an activity template. The first reports success
' as a Boolean and shows a message box on failure. The second returns the saved template's ID, or
' Guid.Empty on failure.
Imports Act.Framework
Imports Act.Framework.Activities
Imports Act.Framework.CalendarDelegates
Imports Act.Framework.Histories
Imports Act.Framework.SupplementalFiles
Imports Act.Framework.Users

Namespace Act.Framework.FieldUpdates
Partial Friend Module ActivityFactory

	''' <summary>
	''' Filled only while it is still Nothing, so the first call of either scheduling function loads
	''' the user list and later calls reuse it for the module's lifetime. It is held as Object and
	''' cast to User() on each use.
	''' </summary>
	Private _cachedGrantors As Object

	''' <summary>
	''' Success and failure both come back as strings, so callers must tell a history ID from the
	''' progress-and-error text by its content.
	''' </summary>
	Public Function RecordHistoryWithAttachment(ByVal contactList As Object, ByVal oFilePath As Object, ByVal dDate As Date, ByVal sDescription As Object, ByVal sResults As Object, _
	 ByVal eHistoryType As Object, ByVal colCompanies As Object, ByVal colGroups As Object, ByVal colOpportunities As Object, ByVal nDurationSeconds As Integer) As String

		Dim sFileName As String
		Dim attachment As Attachment = Nothing
		Dim hNew As History
		' Only the failure path returns this accumulated text; on success it is discarded.
		Dim sReturnValue As String = "Outlook " & oFilePath & ""

		Try
			' eType may be Nothing here; that case only changes the progress text, and
			' CreateHistory still receives it as is.
			Dim eType As HistoryType = CType(ActFwk.Histories.GetHistoryType(eHistoryType), HistoryType)

			If eType Is Nothing Then
				sReturnValue = sReturnValue & ""
			Else
				sReturnValue = sReturnValue & "" & eType.Name & ""
			End If

			sFileName = System.IO.Path.GetFileName(CStr(oFilePath))
			sReturnValue = sReturnValue & "" & sFileName & ""

			' The attachment has to exist before CreateHistory, because it is passed into that
			' call.
			attachment = CType(ActFwk.SupplementalFiles.CreateAttachment(AttachmentMate.History, oFilePath, sFileName, False), Attachment)
			' FileInfo.Length throws if the path does not name an existing file, which sends
			' control to the Catch with the text built so far.
			sReturnValue = sReturnValue & CStr("" & attachment.ID.ToString() & "" & CStr(New System.IO.FileInfo(CStr(oFilePath)).Length)) & ""

			' A missing or empty contact list falls back to the current user's own contact, so the
			' history always has at least one contact.
			If contactList Is Nothing Then
				contactList = ActFwk.Contacts.GetContactsByID(Nothing, New Guid() {ActFwk.CurrentUser.ContactID})
			ElseIf contactList.Count = 0 Then
				contactList = ActFwk.Contacts.GetContactsByID(Nothing, New Guid() {ActFwk.CurrentUser.ContactID})
			End If
			sReturnValue = sReturnValue & "" & CStr(contactList.Count) & ""

			If sDescription Is Nothing Then sDescription = ""
			If sResults Is Nothing Then sResults = ""

			sReturnValue = sReturnValue & "" & dDate.ToString() & ""

			' The end time is dDate plus the duration, so a start of 10:00:00 with 900 seconds
			' ends at 10:15:00.
			hNew = CType(ActFwk.Histories.CreateHistory(contactList, Nothing, eType, False, dDate, dDate.AddSeconds(nDurationSeconds), sDescription, sResults, attachment), History)

			' Companies, groups and opportunities are linked only when non-empty, and the Count
			' checks are late-bound because the parameters are Object.
			If colCompanies IsNot Nothing AndAlso colCompanies.Count > 0 Then
				hNew.SetCompanies(colCompanies)
			End If
			If colGroups IsNot Nothing AndAlso colGroups.Count > 0 Then
				hNew.SetGroups(colGroups)
			End If
			If colOpportunities IsNot Nothing AndAlso colOpportunities.Count > 0 Then
				hNew.SetOpportunities(colOpportunities)
			End If

			' The links set above are saved by this Update, before the ID is read.
			hNew.Update()

			Return hNew.ID.ToString()

		Catch ex As Exception
			sReturnValue = sReturnValue & ex.Message & "" & ex.StackTrace
			Dim exInner As Exception = ex
			' Each inner exception's message and stack trace is appended in turn, with a 50 ms
			' pause per level, so three nested levels add 150 ms.
			While exInner.InnerException IsNot Nothing
				sReturnValue = sReturnValue & exInner.InnerException.Message & "" & exInner.InnerException.StackTrace & ""
				exInner = exInner.InnerException
				System.Threading.Thread.Sleep(50)
			End While
			Return sReturnValue
		End Try

	End Function

	''' <summary>
	''' On success returns True; on any exception it shows a modal message box and returns False.
	''' FromArgb reads the default nColor of -16777216 as 0xFF000000, opaque black.
	''' </summary>
	Public Function TryCreateActivity(ByVal contactList As Object, ByVal dStart As Date, ByVal dStop As Date, ByVal eActivityType As Object, ByVal sRegarding As Object, _
					Optional ByVal bMarkAsTimeless As Boolean = False, Optional ByVal bSetAlarm As Boolean = False, Optional ByVal nAlarmLead As Integer = 0, Optional ByVal sLocation As String = "", _
					Optional ByVal sUserName As String = "", Optional ByVal sPriority As String = "Medium", Optional ByVal nColor As Integer = -16777216) As Boolean

		Dim userGrantor As CalendarDelegateGrantor
		Dim asEach() As User
		Dim nCntr As Integer
		Dim sPriorityKey As String

		Try
			Dim eTemplate As ActivityTemplate = Nothing
			Dim u As User = Nothing

			userGrantor = Nothing
			If _cachedGrantors Is Nothing Then
				_cachedGrantors = ActFwk.Users.GetUsers()
			End If
			asEach = CType(_cachedGrantors, User())

			' ----------------------------------------------
			' If we have a situation where the user we want
			' is not current user it can happen even with in the same
			' org, then we'll presume we're using another user and then
			' we'll use that user's calendar grantor information
			nCntr = 0
			' The match ignores case and checks both display name and login name; the first
			' matching user ends the scan. If no user matches, userGrantor stays Nothing.
			Do While nCntr < asEach.Length
				u = asEach(nCntr)
				If UCase(u.Name) = UCase(sUserName) Or UCase(u.LoginName) = UCase(sUserName) Then
					userGrantor = CType(ActFwk.CalendarDelegates.GetCalendarDelegateGrantor(u.ContactID), CalendarDelegateGrantor)
					Exit Do
				End If
				nCntr += 1
			Loop

			' A template built for the matched user's ID is used only when a grantor was found;
			' otherwise the parameterless template is used.
			If userGrantor Is Nothing Then
				eTemplate = CType(ActFwk.Activities.CreateActivityTemplate(), ActivityTemplate)
			Else
				eTemplate = CType(ActFwk.Activities.CreateActivityTemplate(eActivityType, dStart, dStop, u.ID), ActivityTemplate)
			End If

			' These assignments overwrite the values passed to the template constructor, so both
			' branches end with the same type and times.
			eTemplate.Contacts.Add(contactList)
			eTemplate.Regarding = CStr(sRegarding)
			eTemplate.StartTime = dStart
			eTemplate.EndTime = dStop
			eTemplate.ActivityType = eActivityType
			eTemplate.IsTimeless = bMarkAsTimeless

			' AlarmLead is applied only together with the alarm; otherwise both keep the
			' template's defaults.
			If bSetAlarm Then
				eTemplate.Alarm = True
				eTemplate.AlarmLead = nAlarmLead
			End If

			eTemplate.Location = sLocation

			sPriorityKey = UCase(sPriority)
			If sPriorityKey = "" Then
				eTemplate.Priority = ActFwk.Activities.GetActivityPriority(StandardActivityPriority.Low)
			ElseIf sPriorityKey = "" Then
				eTemplate.Priority = ActFwk.Activities.GetActivityPriority(StandardActivityPriority.Medium)
			ElseIf sPriorityKey = "" Then
				eTemplate.Priority = ActFwk.Activities.GetActivityPriority(StandardActivityPriority.High)
			End If

			eTemplate.Color = System.Drawing.Color.FromArgb(nColor)
			eTemplate.Update()

			Return True

		Catch ex As Exception
			MsgBox(ex.Message & "" & ex.StackTrace, MsgBoxStyle.OkOnly)
		End Try

		Return False

	End Function

	''' <summary>
	''' Uses the same user lookup as TryCreateActivity and also sets Details and an optional
	''' recurrence. Any exception is swallowed, and Guid.Empty is returned.
	''' </summary>
	Public Function ScheduleActivityGuid(ByVal contactList As Object, ByVal dStart As Date, ByVal dStop As Date, ByVal eActivityType As Object, _
		 ByVal sRegarding As Object, ByVal sDetails As Object, Optional ByVal bMarkAsTimeless As Boolean = False, Optional ByVal bSetAlarm As Boolean = False, Optional ByVal nAlarmLead As Integer = 0, Optional ByVal sLocation As String = "", _
		 Optional ByVal sUserName As String = "", Optional ByVal eRecur As ActivityRecurSpec = Nothing) As Guid

		Dim userGrantor As CalendarDelegateGrantor
		Dim asEach() As User
		Dim nCntr As Integer

		Try
			Dim eTemplate As ActivityTemplate = Nothing
			Dim u As User = Nothing

			userGrantor = Nothing
			If _cachedGrantors Is Nothing Then
				_cachedGrantors = ActFwk.Users.GetUsers()
			End If
			asEach = CType(_cachedGrantors, User())

			' ----------------------------------------------
			' If we have a situation where the user we want
			' is not current user it can happen even with in the same
			' org, then we'll presume we're using another user and then
			' we'll use that user's calendar grantor information
			nCntr = 0
			Do While nCntr < asEach.Length
				u = asEach(nCntr)
				If UCase(u.Name) = UCase(sUserName) Or UCase(u.LoginName) = UCase(sUserName) Then
					userGrantor = CType(ActFwk.CalendarDelegates.GetCalendarDelegateGrantor(u.ContactID), CalendarDelegateGrantor)
					Exit Do
				End If
				nCntr += 1
			Loop

			If userGrantor Is Nothing Then
				eTemplate = CType(ActFwk.Activities.CreateActivityTemplate(), ActivityTemplate)
			Else
				eTemplate = CType(ActFwk.Activities.CreateActivityTemplate(eActivityType, dStart, dStop, u.ID), ActivityTemplate)
			End If

			eTemplate.Contacts.Add(contactList)
			eTemplate.Regarding = CStr(sRegarding)
			eTemplate.StartTime = dStart
			eTemplate.EndTime = dStop
			eTemplate.ActivityType = eActivityType
			eTemplate.IsTimeless = bMarkAsTimeless
			eTemplate.Details = CStr(sDetails)

			If bSetAlarm Then
				eTemplate.Alarm = True
				eTemplate.AlarmLead = nAlarmLead
			End If

			' A location of only spaces trims to length 0, so it leaves the template's location
			' untouched.
			If Len(Trim(sLocation)) > 0 Then
				eTemplate.Location = sLocation
			End If

			If eRecur IsNot Nothing Then
				eTemplate.RecurSpec = eRecur
			End If

			eTemplate.Update()

			' The ID is read after Update so that it refers to the saved activity.
			Return eTemplate.ID

		Catch ex As Exception
			Return Guid.Empty
		End Try

	End Function

End Module
End Namespace
