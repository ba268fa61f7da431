''' <summary>
''' Checks that ScheduleActivityGuid saves an activity with the given details for a contact, and
''' supplies StartSession, which CriteriaTests reuses to get a session with a logged-on user and a
''' transfer helper with no host root set.
''' </summary>
Public Class ActivityTests

    ' The host's part: a session with a user logged on, handed to the plug-in's start.
    Friend Shared Function StartSession() As ActFramework
        Dim framework As New ActFramework()
        framework.LogOn("Ann Lee", "ann")
        PlugIn.Start(framework, New Act.Framework.FileTransfers.TransferHelper())
        Return framework
    End Function

    ''' <summary>
    ''' Searches a two-day window around start in ascending start order and returns the activity
    ''' with that ID, or Nothing if none was saved.
    ''' </summary>
    Private Shared Function FindActivity(ByVal framework As ActFramework, ByVal id As Guid, ByVal start As Date) As Activity
        Dim sort As New ActivitySortCriteria(New ActivityFieldDescriptor(ActivityField.StartTime), System.ComponentModel.ListSortDirection.Ascending)
        Return framework.Activities.GetActivities(sort, Nothing, start.AddDays(-1), start.AddDays(1)).FirstOrDefault(Function(a) a.ID = id)
    End Function

    <Fact>
    Public Sub ScheduleActivityGuidSavesAnActivityForTheContact()
        Dim framework As ActFramework = StartSession()
        Dim bob As Act.Framework.Contacts.Contact = framework.Contacts.Add("Bob Smith")
        Dim contacts As Act.Framework.Contacts.ContactList = framework.Contacts.GetContactsByID(Nothing, {bob.ID})
        Dim start As New DateTime(2026, 3, 2, 9, 0, 0)
        Dim meeting As Object = framework.Activities.GetActivityType(StandardActivityType.Meeting)

        ' The returned Guid is the saved activity's ID and the only handle the test has for
        ' finding it.
        Dim id As Guid = ActivityFactory.ScheduleActivityGuid(contacts, start, start.AddHours(1), meeting, "Plan", "Agenda", sLocation:="Room 1")

        Dim saved As Activity = FindActivity(framework, id, start)
        Assert.NotNull(saved)
        Assert.Equal("Plan", saved.Regarding)
        Assert.Equal("Agenda", saved.Details)
        Assert.Equal("Room 1", saved.Location)
        Assert.Equal(start.AddHours(1), saved.EndTime)
        ' Same checks that the stored type is the very object that was passed.
        Assert.Same(meeting, saved.ActivityType)
        Assert.Equal(New Object() {bob}, saved.Contacts.ToArray())
    End Sub

End Class
