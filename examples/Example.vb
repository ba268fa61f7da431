''' <summary>
''' Logs a user on to a new framework session, hands that session and a file-transfer helper to the
''' plug-in, then prints the user's name and login name.
''' </summary>
Module Example

    Sub Main()
        Dim framework As New Act.Framework.ActFramework()
        Dim user As Act.Framework.Users.User = framework.LogOn("Chris Example", "chris")
        Act.Framework.FieldUpdates.PlugIn.Start(framework, New Act.Framework.FileTransfers.TransferHelper())
        System.Console.WriteLine("Plug-in started for " & user.Name & " (" & user.LoginName & ").")
    End Sub

End Module
