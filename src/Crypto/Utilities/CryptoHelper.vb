Namespace Crypto.Utilities

    ''' <summary>
    ''' The one reader of the hidden strings. Their texts are not shipped in readable form, so every
    ''' id gives String.Empty, as the literals already shown blank in the files do.
    ''' </summary>
    Friend NotInheritable Class CryptoHelper

        Friend Shared Function DecryptResourceString(ByVal id As Integer) As String
            Return String.Empty
        End Function

    End Class

End Namespace

''' <summary>
''' The other names under which the files read a hidden string; each reaches DecryptResourceString.
''' </summary>
Friend Module HiddenStrings

    Friend Function GetString(ByVal id As Integer) As String
        Return Crypto.Utilities.CryptoHelper.DecryptResourceString(id)
    End Function

    Friend Function DecodeString(ByVal id As Integer) As String
        Return Crypto.Utilities.CryptoHelper.DecryptResourceString(id)
    End Function

    Friend Function GetText(ByVal id As Integer) As String
        Return Crypto.Utilities.CryptoHelper.DecryptResourceString(id)
    End Function

    Friend Function DecryptString(ByVal id As Integer) As String
        Return Crypto.Utilities.CryptoHelper.DecryptResourceString(id)
    End Function

End Module
