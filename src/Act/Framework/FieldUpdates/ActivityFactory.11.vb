' Applies one named value to a framework record, either as a special command or as an ordinary
' field write. UpdateField first resolves a field descriptor for the name against the record's
' runtime type name. It then checks the name against a fixed set of command names that log history
' rows over a direct SQL connection, build a log text from the contact's name and company, change
' the Company text, or add an opportunity stage. Names that match no command fall through to a
' per-entity cast of the descriptor and a call to UpdateFieldValue. A progress marker held in
' pvsLog goes into any exception raised, unless the caller asks for it to be suppressed.
Imports Act.Framework
Imports DataAccess

Namespace Act.Framework.FieldUpdates

Partial Module ActivityFactory

  ''' <summary>
  ''' The parameters are late-bound Objects, so record members such as UId, FirstName, Company and
  ''' AddStage are resolved at run time, and a missing member raises an exception here. pvwNoExecute
  ''' is only passed through to UpdateFieldValue.
  ''' </summary>
  Public Sub UpdateField(ByVal record As Object, ByVal fieldName As Object, ByVal value As Object, Optional ByVal pvwIgnoreNull As Boolean = False, Optional ByVal pvwSuppressException As Boolean = False, Optional ByVal pvwNoExecute As Boolean = False)
	
		' pvsLog is overwritten at each stage with a short marker, and the final Catch puts its
		' last value into the message, so a failure can be placed by stage.
		Dim pvsLog As String = ""
		Try
			pvsLog = "Start : "
			
			Dim vslP As String = CStr(fieldName)
			' The full runtime type name, such as Act.Framework.Contacts.Contact, drives both the
			' descriptor lookup and the Select Case below. A subclass has its own name and so
			' matches no case.
			Dim vslEnt As String = record.GetType.ToString
			' The lookup runs in up to three passes. First it tries the name as given. Then it
			' retries Notes, Note or History under a fixed name with other flags. Last it tries a
			' final flag pair. vslP may differ from fieldName after this.
			Dim vrFD As Object = FieldDescriptorStatic(vslP, vslEnt, False, False)
			If vrFD Is Nothing Then
				If vslP.ToUpper = "NOTES" Then
					vslP = "Note"
					vrFD = FieldDescriptorStatic(vslP, vslEnt, True, False)
				ElseIf vslP.ToUpper = "NOTE" Then
					vslP = "Note"
					vrFD = FieldDescriptorStatic(vslP, vslEnt, True, False)
				ElseIf vslP.ToUpper = "HISTORY" Then
					vslP = "History"
					vrFD = FieldDescriptorStatic(vslP, vslEnt, True, False)
				End If
			End If
			If vrFD Is Nothing Then
				vrFD = FieldDescriptorStatic(vslP, vslEnt, False, True)
			End If
			
			' A blank or all-space name stops here without error, even though the lookups above
			' have already run for it.
			If Trim(CStr(fieldName)) = "" Then Exit Sub
			pvsLog = "o : " & fieldName
			
			' Command names are matched exactly and with case against the original fieldName, not
			' against the alias in vslP.
			If CStr(fieldName) = "ActionDesc" Then
				AssignOwner(record, value)
				Exit Sub
			ElseIf CStr(fieldName) = "LogActivity" Then
				' Each logging command opens its own connection and sets the user context on it
				' before any insert. The Finally closes the connection even when the insert fails,
				' and the error still reaches the outer handler.
				Dim vrCN As New System.Data.SqlClient.SqlConnection(ConfigurationString)
				Try
					vrCN.Open()
					EstablishContext(vrCN, ServicesUtil.CurrentUserToken)
					Dim vsEntity As String = record.GetType.ToString
					If vsEntity = GetType(Act.Framework.Contacts.Contact).ToString Then
						' value must be a DateTime. It is written as ISO 8601 text to the minute, which
						' the server reads the same in any language, so seconds are dropped. Entity
						' types other than these four insert nothing.
						Dim vrCM As New System.Data.SqlClient.SqlCommand("insert into _History (_HstUID, _Date, _ContactUID) select newid(), '" & CType(value, System.DateTime).ToString("yyyy-MM-ddTHH:mm:00", Globalization.CultureInfo.InvariantCulture) & "', '" & record.UId.ToString & "'", vrCN)
						vrCM.ExecuteNonQuery()
						vrCM.Dispose()
					ElseIf vsEntity = GetType(Act.Framework.Groups.Group).ToString Then
						Dim vrCM As New System.Data.SqlClient.SqlCommand("insert into _History (_HstUID, _Date, _GroupUID) select newid(), '" & CType(value, System.DateTime).ToString("yyyy-MM-ddTHH:mm:00", Globalization.CultureInfo.InvariantCulture) & "', '" & record.UId.ToString & "'", vrCN)
						vrCM.ExecuteNonQuery()
						vrCM.Dispose()
					ElseIf vsEntity = GetType(Act.Framework.Companies.Company).ToString Then
						Dim vrCM As New System.Data.SqlClient.SqlCommand("insert into _History (_HstUID, _Date, _CompanyUID) select newid(), '" & CType(value, System.DateTime).ToString("yyyy-MM-ddTHH:mm:00", Globalization.CultureInfo.InvariantCulture) & "', '" & record.UId.ToString & "'", vrCN)
						vrCM.ExecuteNonQuery()
						vrCM.Dispose()
					ElseIf vsEntity = GetType(Act.Framework.Opportunities.Opportunity).ToString Then
						Dim vrCM As New System.Data.SqlClient.SqlCommand("insert into _History (_HstUID, _Date, _OpportunityUID) select newid(), '" & CType(value, System.DateTime).ToString("yyyy-MM-ddTHH:mm:00", Globalization.CultureInfo.InvariantCulture) & "', '" & record.UId.ToString & "'", vrCN)
						vrCM.ExecuteNonQuery()
						vrCM.Dispose()
					End If
				Finally
					vrCN.Close()
				End Try
				Exit Sub
			ElseIf CStr(fieldName) = "LogActivityWithResult" Then
				Dim vrCN As New System.Data.SqlClient.SqlConnection(ConfigurationString)
				Try
					vrCN.Open()
					EstablishContext(vrCN, ServicesUtil.CurrentUserToken)
					' The description is matched as text with single quotes doubled, so a value
					' such as Client's call is sent as 'Client''s call'. If several history types
					' share the description, only the first row returned is used. If none do,
					' nothing is inserted and no error is raised.
					Dim vrDT As System.Data.DataTable = ReportHelpers.FillDataTableWithRetry(vrCN, "select _HstTypUId from HistoryTypes where _Description = '" & CStr(value).Replace("'", "''") & "'")
					If vrDT.Rows.Count > 0 Then
						Dim vsEntity As String = record.GetType.ToString
						If vsEntity = GetType(Act.Framework.Contacts.Contact).ToString Then
							' This history row gets only a new id, the looked-up type id in upper
							' case and the record's UId; unlike LogActivity, no date is written.
							Dim vrCM As New System.Data.SqlClient.SqlCommand("insert into _History (_HstUID, _HstTypUId, _ContactUID) select newid(), '" & vrDT.Rows(0).Item("_HstTypUId").ToString.ToUpper & "', '" & record.UId.ToString & "'", vrCN)
							vrCM.ExecuteNonQuery()
							vrCM.Dispose()
						ElseIf vsEntity = GetType(Act.Framework.Groups.Group).ToString Then
							Dim vrCM As New System.Data.SqlClient.SqlCommand("insert into _History (_HstUID, _HstTypUId, _GroupUID) select newid(), '" & vrDT.Rows(0).Item("_HstTypUId").ToString.ToUpper & "', '" & record.UId.ToString & "'", vrCN)
							vrCM.ExecuteNonQuery()
							vrCM.Dispose()
						ElseIf vsEntity = GetType(Act.Framework.Companies.Company).ToString Then
							Dim vrCM As New System.Data.SqlClient.SqlCommand("insert into _History (_HstUID, _HstTypUId, _CompanyUID) select newid(), '" & vrDT.Rows(0).Item("_HstTypUId").ToString.ToUpper & "', '" & record.UId.ToString & "'", vrCN)
							vrCM.ExecuteNonQuery()
							vrCM.Dispose()
						ElseIf vsEntity = GetType(Act.Framework.Opportunities.Opportunity).ToString Then
							Dim vrCM As New System.Data.SqlClient.SqlCommand("insert into _History (_HstUID, _HstTypUId, _OpportunityUID) select newid(), '" & vrDT.Rows(0).Item("_HstTypUId").ToString.ToUpper & "', '" & record.UId.ToString & "'", vrCN)
							vrCM.ExecuteNonQuery()
							vrCM.Dispose()
						End If
					End If
				Finally
					vrCN.Close()
				End Try
				Exit Sub
			ElseIf CStr(fieldName) = "LogActivityWithContact" Then
				' The contact-based commands require a Contact. Any other record fails this cast,
				' and the outer handler reports it.
				Dim vrC As Act.Framework.Contacts.Contact = CType(record, Act.Framework.Contacts.Contact)
				Dim vsFN As String = CStr(record.FirstName)
				Dim vsLN As String = CStr(record.LastName)
				Dim vsI As String = ""
				Dim vsC As String = CStr(record.Company)
				Dim vsICN As String = ""
				Dim vsR As String = ""
				' The company text is split around the contact's names into prefix, middle and
				' suffix. For FirstName John, LastName Smith and Company Dr John Smith Jr, John is
				' found at 4, so vnIdx is 8, the prefix vsICN is Dr and vsC becomes Smith Jr.
				' Smith is then found at 1, the suffix vsR becomes Jr and vsC becomes empty, so
				' the middle vsI is empty.
				If vsFN.Length > 0 Then
					Try
						Dim vnIdx As Int32 = InStr(vsC, vsFN, CompareMethod.Text) + Len(vsFN)
						Try
							vsICN = Trim(Trim(Mid(vsC, 1, vnIdx)).Replace(vsFN, ""))
						Catch ex As System.Exception
						End Try
						vsC = Mid(vsC, vnIdx + 1, Len(vsC))
					Catch ex As System.Exception
					End Try
					vsC = vsC.Replace(vsFN, "")
				End If
				If vsLN.Length > 0 Then
					Try
						' The suffix starts one character past the last name, which skips the
						' separator, and is at most as long as the last name.
						vsR = Trim(Mid(vsC, InStr(vsC, vsLN, CompareMethod.Text) + Len(vsLN) + 1, Len(vsLN)))
						vsC = Mid(vsC, 1, InStr(vsC, vsLN, CompareMethod.Text) - 1)
					Catch ex As System.Exception
					End Try
					vsC = vsC.Replace(vsLN, "")
				End If
				vsI = Trim(vsC)
				Try
					' A middle part that still starts with the first name, in any case, loses it.
					' With an empty first name, Mid returns an empty string, the test passes and
					' vsI is unchanged.
					If Mid(vsI, 1, Len(vsFN)).ToUpper = vsFN.ToUpper Then vsI = Mid(vsI, Len(vsFN) + 1, Len(vsI))
				Catch ex As System.Exception
				End Try
				vsI = Trim(vsI)
				Try
					' When vsI is no longer than the last name, the start position falls to zero
					' or below and Mid throws. The empty Catch then leaves vsI as it is.
					If Mid(Trim(vsI), Len(Trim(vsI)) - Len(Trim(vsLN)), Len(Trim(vsLN))).ToUpper = Trim(vsLN).ToUpper Then vsI = Mid(Trim(vsI), 1, Len(Trim(vsI)) - Len(Trim(vsLN)))
				Catch ex As System.Exception
				End Try
				vsI = Trim(vsI)
				Try
					' Result is prefix, value, middle, last name, suffix. With value "A", the
					' example above yields "Dr A Smith Jr". Each Replace pass roughly halves a run
					' of spaces, and four passes are enough for the runs that empty parts leave.
					Dim vsT As String = Trim(Trim(vsICN) & " " & Trim(CStr(value)) & " " & Trim(vsI) & " " & Trim(vsLN) & " " & Trim(vsR)).Replace("  ", " ").Replace("  ", " ").Replace("  ", " ").Replace("  ", " ")
					' LogEvent runs first, so if it throws, AcclarateHistories is skipped. Either
					' failure is swallowed, and the command still returns normally.
					vrC.LogEvent(vsT)
					AcclarateHistories(vrC.Histories, vsT, Trim(CStr(value)), Trim(vsI), Trim(vsLN))
				Catch ex As Exception
				End Try
				Exit Sub
			ElseIf CStr(fieldName) = "LogActivityWithContactAll" Or CStr(fieldName) = "LogActivityWithNote" Then
				Dim vrC As Act.Framework.Contacts.Contact = CType(record, Act.Framework.Contacts.Contact)
				Dim vsFN As String = Trim(CStr(record.FirstName))
				Dim vsLN As String = Trim(CStr(record.LastName))
				Dim vsI As String = ""
				Dim vsC As String = Trim(CStr(record.Company))
				Dim vsICN As String = ""
				Dim vsR As String = ""
				If vsFN.Length > 0 Then
					Try
						Dim vnIdx As Int32 = InStr(vsC, vsFN, CompareMethod.Text) + Len(vsFN)
						Try
							vsICN = Trim(Trim(Mid(vsC, 1, vnIdx)).Replace(vsFN, ""))
						Catch ex As System.Exception
						End Try
						vsC = Mid(vsC, vnIdx + 1, Len(vsC))
					Catch ex As System.Exception
					End Try
					vsC = vsC.Replace(vsFN, "")
				End If
				If vsLN.Length > 0 Then
					Try
						vsR = Trim(Mid(vsC, InStr(vsC, vsLN, CompareMethod.Text) + Len(vsLN) + 1, Len(vsLN)))
						vsC = Mid(vsC, 1, InStr(vsC, vsLN, CompareMethod.Text) - 1)
					Catch ex As System.Exception
					End Try
					vsC = vsC.Replace(vsLN, "")
				End If
				vsI = Trim(vsC)
				Try
					If Mid(vsI, 1, Len(vsFN)).ToUpper = vsFN.ToUpper Then vsI = Mid(vsI, Len(vsFN) + 1, Len(vsI))
				Catch ex As System.Exception
				End Try
				vsI = Trim(vsI)
				Try
					If Mid(Trim(vsI), Len(Trim(vsI)) - Len(Trim(vsLN)), Len(Trim(vsLN))).ToUpper = Trim(vsLN).ToUpper Then vsI = Mid(Trim(vsI), 1, Len(Trim(vsI)) - Len(Trim(vsLN)))
				Catch ex As System.Exception
				End Try
				vsI = Trim(vsI)
				Try
					' Same split as LogActivityWithContact, with trimmed names, but value takes
					' the place of the last name.
					Dim vsT As String = Trim(Trim(vsICN) & " " & Trim(vsFN) & " " & Trim(vsI) & " " & Trim(CStr(value)) & " " & Trim(vsR)).Replace("  ", " ").Replace("  ", " ").Replace("  ", " ").Replace("  ", " ")
					' For the Dr John Smith Jr example with value Brown, the text is Dr John Brown
					' Jr.
					vrC.LogEvent(vsT)
					AcclarateHistories(vrC.Histories, vsT, Trim(vsFN), Trim(vsI), Trim(CStr(value)))
				Catch ex As Exception
				End Try
				Exit Sub
			ElseIf CStr(fieldName) = "LogActivityWithMiscValue" Then
				Dim vrC As Act.Framework.Contacts.Contact = CType(record, Act.Framework.Contacts.Contact)
				Dim vsFN As String = Trim(CStr(record.FirstName))
				Dim vsLN As String = Trim(CStr(record.LastName))
				Dim vsI As String = ""
				Dim vsC As String = Trim(CStr(record.Company))
				Dim vsICN As String = ""
				Dim vsR As String = ""
				If vsFN.Length > 0 Then
					Try
						Dim vnIdx As Int32 = InStr(vsC, vsFN, CompareMethod.Text) + Len(vsFN)
						Try
							vsICN = Trim(Trim(Mid(vsC, 1, vnIdx)).Replace(vsFN, ""))
						Catch ex As System.Exception
						End Try
						vsC = Mid(vsC, vnIdx + 1, Len(vsC))
					Catch ex As System.Exception
					End Try
					vsC = vsC.Replace(vsFN, "")
				End If
				If vsLN.Length > 0 Then
					Try
						vsR = Trim(Mid(vsC, InStr(vsC, vsLN, CompareMethod.Text) + Len(vsLN) + 1, Len(vsLN)))
						vsC = Mid(vsC, 1, InStr(vsC, vsLN, CompareMethod.Text) - 1)
					Catch ex As System.Exception
					End Try
					vsC = vsC.Replace(vsLN, "")
				End If
				' value must expose MiscValue and also convert with CStr, because both go into the
				' text.
				vsI = CStr(value.MiscValue)
				Try
					' With prefix Dr, first name John, MiscValue M, value X and suffix Jr, the
					' text is Dr John M X Jr. The middle part split from the company is not used
					' here, since vsI now holds MiscValue.
					Dim vsT As String = Trim(Trim(vsICN) & " " & Trim(vsFN) & " " & Trim(vsI) & " " & Trim(CStr(value)) & " " & Trim(vsR)).Replace("  ", " ").Replace("  ", " ").Replace("  ", " ").Replace("  ", " ")
					vrC.LogEvent(vsT)
					AcclarateHistories(vrC.Histories, vsT, Trim(vsFN), Trim(vsI), Trim(CStr(value)))
				Catch ex As Exception
				End Try
				Exit Sub
			ElseIf CStr(fieldName) = "LogUser" Then
				' These three commands only change the record's Company text in memory; nothing is
				' saved or logged here. With Company Acme and value X, LogUser gives X,
				' LogActivityWithContactA_C gives Acme X and LogActivityWithContactC_A gives X
				' Acme.
				record.Company = CStr(value)
				Exit Sub
			ElseIf CStr(fieldName) = "LogActivityWithContactA_C" Then
				record.Company = CStr(record.Company) & " " & CStr(value)
				Exit Sub
			ElseIf CStr(fieldName) = "LogActivityWithContactC_A" Then
				record.Company = CStr(value) & " " & CStr(record.Company)
				Exit Sub
			ElseIf CStr(fieldName) = "LogStageFromOpportunityProperty" And record.GetType.ToString.Contains("Opportunity") Then
				Dim vrS As Act.Framework.Opportunities.Stage = Nothing
				Dim vrSL As Object = ServicesUtil.SessionList.OpportunityStages
				' OpportunityStages is walked as an array of processes, each with Name and Stages
				' members. A matching process with an empty Stages array makes the index 0 access
				' throw, and that error goes to the outer handler.
				For vnI As Int32 = 0 To CType(vrSL, System.Array).Length - 1
					If CStr(CType(vrSL, Object())(vnI).Name).ToUpper = CStr(value).ToUpper Then
						' The first stage of the process whose name matches value, ignoring case,
						' is used. If nothing matches, vrS stays Nothing and is passed on as is.
						vrS = CType(CType(CType(vrSL, Object())(vnI).Stages, Object())(0), Act.Framework.Opportunities.Stage)
						Exit For
					End If
				Next
				' From major version 12, the stage is assigned through the AddStage property;
				' earlier versions call AddStage as a method with the current user. The version
				' text must parse as a Version, or the outer handler gets the error.
				If New Version(ServicesUtil.CTIVersion.ToString).Major >= 12 Then
					record.AddStage = vrS
					Exit Sub
				End If
				record.AddStage(vrS, ServicesUtil.CurrentUser)
				Exit Sub
			ElseIf CStr(fieldName) = "LogStageFromEventDynamicProperty" And record.GetType.ToString.Contains("Opportunity") Then
				Dim vrS As Act.Framework.Opportunities.Stage = Nothing
				Dim vsLB As String = ""
				Try
					' The process name comes from TextValue, or from the body text of AddStage if
					' that is blank or unreadable. Read errors are ignored and leave the name
					' empty, which then matches only a process with an empty name.
					vsLB = CStr(record.TextValue)
				Catch ex As Exception
				End Try
				If Trim(vsLB).Length = 0 Then
					Try
						vsLB = CStr(record.AddStage.Body.Text)
					Catch ex As Exception
					End Try
				End If
				Dim vrSL As Object = ServicesUtil.SessionList.OpportunityStages
				For vnI As Int32 = 0 To CType(vrSL, System.Array).Length - 1
					If CStr(CType(vrSL, Object())(vnI).Name).ToUpper = CStr(vsLB).ToUpper Then
						For vnJ As Int32 = 0 To CType(CType(vrSL, Object())(vnI).Stages, System.Array).Length - 1
							If CStr(CType(CType(vrSL, Object())(vnI).Stages, Object())(vnJ).Name).ToUpper = CStr(value).ToUpper Then
								vrS = CType(CType(CType(vrSL, Object())(vnI).Stages, Object())(vnJ), Act.Framework.Opportunities.Stage)
								' Exit For leaves only the inner loop, so the outer scan goes on,
								' and a later process with the same name and a matching stage
								' replaces vrS. If nothing matches, Nothing is passed to AddStage.
								Exit For
							End If
						Next
					End If
				Next
				If New Version(ServicesUtil.CTIVersion.ToString).Major >= 12 Then
					record.AddStage = vrS
					Exit Sub
				End If
				record.AddStage(vrS, ServicesUtil.CurrentUser)
				Exit Sub
			End If
			pvsLog = "Pass if"
			
			' With pvwIgnoreNull a null value leaves the field as it is; otherwise DBNull values are
			' written as an empty string.
			If pvwIgnoreNull And (value Is Nothing OrElse TypeOf value Is DBNull) Then Exit Sub
			If TypeOf value Is DBNull Then value = ""
			
			pvsLog = "aP :" & vslP & " :"
			Try
				' When vrFD is Nothing, GetType throws, and the empty Catch lets the update go on
				' without a prompt. A multi-valued contact relation field asks the user with a
				' modal Yes/No box, and No ends the call without writing.
				If vrFD.GetType.ToString = "Act.Framework.Contacts.MultiValuedContactRelationFieldDescriptor" And vslP.ToUpper <> "NOTE" Then
					If MsgBox(vslP & " is a multi-valued field. Do you want to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
						Exit Sub
					End If
				End If
			Catch ex As Exception
			End Try
			
			pvsLog = "End Nothing Capable"
			
			' Entity names outside these cases write nothing and raise no error. Each listed
			' entity casts the descriptor to its own descriptor type. A descriptor of another type
			' throws InvalidCastException to the outer handler, and Nothing triggers one more
			' lookup with both flags set.
			Select Case vslEnt
				
				Case "Act.Framework.Contacts.Contact"
					Dim vrFDD As Act.Framework.Contacts.ContactFieldDescriptor = CType(vrFD, Act.Framework.Contacts.ContactFieldDescriptor)
					If vrFDD Is Nothing Then
						vrFDD = CType(FieldDescriptorStatic(vslP, vslEnt, True, True), Act.Framework.Contacts.ContactFieldDescriptor)
					End If
					UpdateFieldValue(record, vrFDD, value, pvwNoExecute)

				Case "Act.Framework.Companies.Company"
					Dim vrFDD As Act.Framework.Companies.CompanyFieldDescriptor = CType(vrFD, Act.Framework.Companies.CompanyFieldDescriptor)
					If vrFDD Is Nothing Then
						vrFDD = CType(FieldDescriptorStatic(vslP, vslEnt, True, True), Act.Framework.Companies.CompanyFieldDescriptor)
					End If
					UpdateFieldValue(record, vrFDD, value, pvwNoExecute)

				Case "Act.Framework.Groups.Group"
					Dim vrFDD As Act.Framework.Groups.GroupFieldDescriptor = CType(vrFD, Act.Framework.Groups.GroupFieldDescriptor)
					If vrFDD Is Nothing Then
						vrFDD = CType(FieldDescriptorStatic(vslP, vslEnt, True, True), Act.Framework.Groups.GroupFieldDescriptor)
					End If
					UpdateFieldValue(record, vrFDD, value, pvwNoExecute)

				Case "Act.Framework.Notes.Note"
					Dim vrFDD As Act.Framework.Notes.NoteFieldDescriptor = CType(vrFD, Act.Framework.Notes.NoteFieldDescriptor)
					If vrFDD Is Nothing Then
						vrFDD = CType(FieldDescriptorStatic(vslP, vslEnt, True, True), Act.Framework.Notes.NoteFieldDescriptor)
					End If
					UpdateFieldValue(record, vrFDD, value, pvwNoExecute)

				Case "Act.Framework.Histories.History"
					Dim vrFDD As Act.Framework.Histories.HistoryFieldDescriptor = CType(vrFD, Act.Framework.Histories.HistoryFieldDescriptor)
					If vrFDD Is Nothing Then
						vrFDD = CType(FieldDescriptorStatic(vslP, vslEnt, True, True), Act.Framework.Histories.HistoryFieldDescriptor)
					End If
					UpdateFieldValue(record, vrFDD, value, pvwNoExecute)

				Case "Act.Framework.MutableEntities.MutableEntity"
					Dim vrFDD As Act.Framework.MutableEntities.MutableEntityFieldDescriptor = CType(vrFD, Act.Framework.MutableEntities.MutableEntityFieldDescriptor)
					If vrFDD Is Nothing Then
						vrFDD = CType(FieldDescriptorStatic(vslP, vslEnt, True, True), Act.Framework.MutableEntities.MutableEntityFieldDescriptor)
					End If
					UpdateFieldValue(record, vrFDD, value, pvwNoExecute)

				Case "Act.Framework.Opportunities.Opportunity", "Act.Framework.Activities.Activity"
					Dim vrFDD As Object = Nothing
					' The Opportunity and Activity descriptor stays untyped. Each further lookup
					' runs only while the previous one gave Nothing, and its errors are swallowed,
					' so UpdateFieldValue may still receive Nothing.
					Try
						vrFDD = vrFD
					Catch ex As Exception
					End Try
					Try
						If vrFDD Is Nothing Then
							vrFDD = FieldDescriptorStatic(fieldName, vslEnt, True, True)
						End If
					Catch ex As Exception
					End Try
					Try
						If vrFDD Is Nothing Then
							vrFDD = FieldDescriptorStatic(vslP, vslEnt, True, True)
						End If
					Catch ex As Exception
					End Try
					Try
						If vrFDD Is Nothing Then
							vrFDD = FieldDescriptorStatic(fieldName, vslP, True, True)
						End If
					Catch ex As Exception
					End Try
					UpdateFieldValue(record, vrFDD, value, pvwNoExecute)

				Case "Act.Framework.Users.User"
					' User records are handled through the contact field descriptor type.
					Dim vrFDD As Act.Framework.Contacts.ContactFieldDescriptor = CType(vrFD, Act.Framework.Contacts.ContactFieldDescriptor)
					If vrFDD Is Nothing Then
						vrFDD = CType(FieldDescriptorStatic(fieldName, vslP, True, True), Act.Framework.Contacts.ContactFieldDescriptor)
					End If
					UpdateFieldValue(record, vrFDD, value, pvwNoExecute)

			End Select
			
		Catch ex As Exception
			If Not pvwSuppressException Then
				' The message joins the last pvsLog marker, the inner exception text and its stack
				' trace. With pvwSuppressException, every failure inside the outer Try, including
				' SQL and cast errors, is dropped silently.
				Throw New System.Exception("UpdateField : SetFieldAction " & pvsLog & " : " & ex.ToString & " : " & ex.StackTrace)
			End If
		End Try
		
	End Sub
	
End Module


End Namespace
