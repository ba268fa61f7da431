' A stand-in for the host's file-transfer helper, which the host hands to the plug-in with its
' session: it fetches a file that is not on this machine under a fetch key.

Namespace Act.Framework.FileTransfers
    Public Class TransferHelper
        Public Function Download(ByVal key As String) As Transfer
            Return New Transfer With {.Key = key}
        End Function

        ''' <summary>The folder that stands for the host's side, where the paths it names lie;
        ''' Nothing: they are this machine's.</summary>
        Public Property HostRoot As String

        Public Function ResolvePath(ByVal path As String) As String
            If HostRoot IsNot Nothing Then Return IO.Path.Combine(HostRoot, path.TrimStart("/"c, "\"c))
            Return IO.Path.GetFullPath(path)
        End Function
    End Class

    ''' <summary>One transfer; Close copies Source to the fetch key.</summary>
    Public Class Transfer
        Public Property Key As String
        Public Property Source As String
        Public Property Target As String
        Public Property Mode As Integer

        Public Sub Close()
            IO.File.Copy(Source, Key, True)
        End Sub
    End Class
End Namespace
