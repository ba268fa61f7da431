' Two functions that build an Act activity for a set of contacts, save it, and return True, or
' show the error in a message box and return False (DEBUG builds also rethrow). Both pick the
' organizer by a case-insensitive logon match against all users, falling back to the current user.
' Both create a template scheduled for that user, copy the scheduling fields onto it, and attach
' only non-empty company, group and opportunity lists. The first can also write attachment bytes
' to a temp file. The second substitutes the current user's own contact when none are given and
' takes its colour as a packed ARGB integer.
Imports System.Drawing
Imports System.IO
Imports Act.Framework
Imports Act.Framework.SupplementalFiles
Imports Act.Framework.Users
Imports Act.Framework.Contacts
Imports Act.Framework.Activities
Imports Act.Framework.Opportunities
Imports Act.Framework.Companies
Imports Act.Framework.Groups

Namespace Act.Framework.FieldUpdates
Partial Module ActivityFactory
 ''' <summary>
 ''' contacts is enumerated with For Each and each item is cast to Contact, so a null or non-Contact
 ''' item reaches the outer handler and the function returns False.
 ''' </summary>
 Public Function CreateActivityForContacts(ByVal contacts As Object, ByVal startDateTime As Date, ByVal endDateTime As Date, ByVal activityType As Object, ByVal regarding As Object, _
     Optional ByVal timeless As Boolean = False, Optional ByVal alarm As Boolean = False, Optional ByVal reminderMinutesBefore As Integer = 0, Optional ByVal details As String = "", _
     Optional ByVal privateFlag As Boolean = False, Optional ByVal priority As String = "Low", Optional ByVal location As String = "", Optional ByVal organizer As String = "", _
     Optional ByVal bytes() As Byte = Nothing, Optional ByVal filename As String = "", Optional ByVal bgColor As Color = Nothing, _
     Optional ByVal associatedCompList As CompanyList = Nothing, Optional ByVal associatedGrpList As GroupList = Nothing, Optional ByVal associatedOppList As OpportunityList = Nothing) As Boolean

  Try

   ' Color is a structure, so an omitted bgColor arrives as the empty Color and equals Nothing;
   ' black is used then.
   If bgColor = Nothing Then
    bgColor = Color.Black
   End If


   Dim myUser As User = GetFramework().CurrentUser
   Dim actTemplate As ActivityTemplate

   ' The first matching logon wins; if no user matches, the current user stays the organizer.
   If organizer <> "" Then
    'find the organizer in the users list
    Dim allUsers() As Object = GetFramework().Users.GetAllUsers()
    For i = 0 To allUsers.Length - 1
     If LCase(CType(allUsers(i), User).Logon) = LCase(organizer) Then
      myUser = CType(allUsers(i), User)
      Exit For
     End If
    Next
   End If

   Dim contact As Contact
   ' The template is scheduled for a one-user list holding only the chosen organizer.
   actTemplate = GetFramework().Activities.CreateActivityTemplate(activityType, startDateTime, endDateTime, ToUserList(myUser))
   For Each contact In contacts
    actTemplate.Contacts.Add(contact)
   Next

   actTemplate.Regarding = CStr(regarding)
   actTemplate.StartTime = startDateTime
   actTemplate.EndTime = endDateTime
   actTemplate.ActivityType = activityType
   actTemplate.IsTimeless = timeless
   actTemplate.IsPrivate = privateFlag
   ' The priority text, "Low" unless given, is turned into a priority value by the framework.
   actTemplate.Priority = GetFramework().Activities.GetActivityPriority(priority)
   actTemplate.Location = location

   ' reminderMinutesBefore is ignored unless alarm is True.
   If alarm Then
    actTemplate.IsAlarmed = True
    actTemplate.AlarmLeadTime = reminderMinutesBefore
   End If

   actTemplate.Details = details
   actTemplate.Color = bgColor

   ' The temp path joins the temp folder with only the file-name part of filename, after several
   ' substrings are removed and one is replaced.
   If Not bytes Is Nothing Then
    'Save the attachment...
    Dim sstrFilePath As String = Replace(Path.GetTempPath() & DecodeString(4190) & Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Path.GetFileName(filename), DecodeString(4922), ""), DecodeString(4928), ""), DecodeString(4934), ""), DecodeString(4940), ""), DecodeString(4946), ""), DecodeString(4952), ""), DecodeString(4958), ""), DecodeString(4964), ""), DecodeString(4206), DecodeString(4190))
    ' The path is split into all but its last four characters and those four, so "report.pdf"
    ' gives "report" and ".pdf"; a numbered name is then built between them.
    Dim sstrStoredPath As String = Mid(sstrFilePath, 1, Len(sstrFilePath) - 4)
    Dim sstrTail As String = Mid(sstrFilePath, Len(sstrFilePath) - 3, 4)
    Dim maxFiles As Integer = 0
    ' The counter goes up until a free name is found or 100000 tries are used, giving for example
    ' "report", a separator, "1", then ".pdf".
    While File.Exists(sstrFilePath) And maxFiles < 100000
     maxFiles += 1
     sstrFilePath = sstrStoredPath & DecodeString(4970) & maxFiles.ToString & sstrTail
    End While

    ' WriteAllBytes replaces any file already at the path, which can happen once the counter limit
    ' is reached.
    File.WriteAllBytes(sstrFilePath, bytes)

    ' The temp copy becomes the stored file, and the caller's filename is passed alongside it.
    Dim attachment As Attachment = GetFramework().SupplementalFileManager.CreateAttachment(AttachmentMate.Activity, sstrFilePath, filename, False)

    actTemplate.Attachment = attachment
   End If

   If Not associatedCompList Is Nothing AndAlso associatedCompList.Count > 0 Then actTemplate.AssociatedCompanyList = associatedCompList

   If Not associatedGrpList Is Nothing AndAlso associatedGrpList.Count > 0 Then actTemplate.AssociatedGroupList = associatedGrpList

   ' The opportunity list is attached through a late-bound call. In release builds a failure here
   ' is swallowed, so the activity is still saved without it.
   Try

    If Not associatedOppList Is Nothing AndAlso associatedOppList.Count > 0 Then
     CallByName(actTemplate, DecodeString(4980), CallType.Method, associatedOppList)
    End If

   Catch ex As Exception
#If DEBUG Then
    Throw
#End If

   End Try

   ' Save runs only after every earlier step has succeeded; the outer handler catches any failure.
   actTemplate.Save()

   CreateActivityForContacts = True

  Catch ex As Exception
   ' The message and stack trace are shown to the user, and False is returned.
   MsgBox(ex.Message & DecodeString(4910) & ex.StackTrace)
   CreateActivityForContacts = False
#If DEBUG Then
   Throw
#End If
  End Try

 End Function


 ''' <summary>
 ''' The association lists are typed Object and are cast to their list types only to check their
 ''' counts. bgColor defaults to &amp;HFF000000, which is alpha 255 with zero red, green and blue,
 ''' so opaque black.
 ''' </summary>
 Public Function CreateActivityForRelatedContacts(ByVal contacts As Object, ByVal associatedCompList As Object, ByVal associatedGrpList As Object, ByVal associatedOppList As Object, _
     ByVal startDateTime As Date, ByVal endDateTime As Date, ByVal activityType As Object, ByVal regarding As Object, _
     Optional ByVal timeless As Boolean = False, Optional ByVal alarm As Boolean = False, Optional ByVal reminderMinutesBefore As Integer = 0, Optional ByVal details As String = "", _
     Optional ByVal privateFlag As Boolean = False, Optional ByVal priority As String = "Low", Optional ByVal location As String = "", Optional ByVal organizer As String = "", _
     Optional ByVal bgColor As Integer = &HFF000000) As Boolean

  Try


   Dim myUser As User = GetFramework().CurrentUser

   If organizer <> "" Then
    'find the organizer in the users list
    Dim allUsers() As Object = GetFramework().Users.GetAllUsers()
    For i = 0 To allUsers.Length - 1
     If LCase(CType(allUsers(i), User).Logon) = LCase(organizer) Then
      myUser = CType(allUsers(i), User)
      Exit For
     End If
    Next
   End If

   Dim actTemplate As ActivityTemplate = GetFramework().Activities.CreateActivityTemplate(activityType, startDateTime, endDateTime, ToUserList(myUser))

   ' Unlike the first function, this one accepts a null contacts argument.
   If contacts IsNot Nothing Then
    Dim contact As Contact
    For Each contact In contacts
     actTemplate.Contacts.Add(contact)
    Next
   End If

   ' When there are no contacts, the current user's own contact is used. In release builds a
   ' failed lookup is ignored.
   If actTemplate.Contacts.Count = 0 Then
    Try
     ' The lookup passes a one-element ID array and takes element 0, so an empty result throws
     ' here.
     actTemplate.Contacts.Add(GetFramework().Contacts.GetContactsByID(Nothing, New Guid() {GetFramework().CurrentUser.ContactID})(0))
    Catch ex As Exception
#If DEBUG Then
     Throw
#End If
    End Try
   End If

   actTemplate.Regarding = CStr(regarding)
   actTemplate.StartTime = startDateTime
   actTemplate.EndTime = endDateTime
   actTemplate.ActivityType = activityType
   actTemplate.IsTimeless = timeless
   actTemplate.IsPrivate = privateFlag
   actTemplate.Priority = GetFramework().Activities.GetActivityPriority(priority)
   actTemplate.Location = location
   If alarm Then
    actTemplate.IsAlarmed = True
    actTemplate.AlarmLeadTime = reminderMinutesBefore
   End If

   actTemplate.Details = details

   ' An argument of the wrong type fails the cast, reaches the outer handler, and the function
   ' returns False.
   If associatedCompList IsNot Nothing AndAlso CType(associatedCompList, CompanyList).Count > 0 Then actTemplate.AssociatedCompanyList = associatedCompList
   If associatedGrpList IsNot Nothing AndAlso CType(associatedGrpList, GroupList).Count > 0 Then actTemplate.AssociatedGroupList = associatedGrpList

   Try
    If associatedOppList IsNot Nothing AndAlso CType(associatedOppList, OpportunityList).Count > 0 Then
     CallByName(actTemplate, DecodeString(4980), CallType.Method, associatedOppList)
    End If
   Catch ex As Exception
#If DEBUG Then
    Throw
#End If

   End Try

   Try
    ' If the conversion fails, release builds leave the template's colour unchanged and still
    ' save.
    actTemplate.Color = Color.FromArgb(bgColor)
   Catch ex As Exception
#If DEBUG Then
    Throw
#End If

   End Try

   ' Save persists the template with all the fields and associations set above.
   actTemplate.Save()

   CreateActivityForRelatedContacts = True

  Catch ex As Exception
   MsgBox(ex.Message & DecodeString(4910) & ex.StackTrace)

   CreateActivityForRelatedContacts = False
#If DEBUG Then
   Throw
#End If

  End Try

 End Function

End Module
End Namespace
