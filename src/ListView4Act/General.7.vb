' Helpers for reading and writing registry values, writing a text file once into a folder, and
' checking network status. Each registry helper maps a RegistryHive value to its root key and then
' works on the backslash-separated Section path below it. The readers open that path read-only,
' swallow any error and return a default. The writers create each missing level of the path before
' setting the value. The network checks either test the InternetGetConnectedState flags or ask
' NetworkInterface whether any network is available.
Imports System.IO
Imports System.Net.NetworkInformation
Imports Microsoft.Win32

Namespace ListView4Act
Partial Public Module General

#Region "Registry Function Calls"
    'ReadRegistry Function Call
    'Valid arguments for Hive: HKEY_CURRENT_USER, HKEY_LOCAL_MACHINE, HKEY_CLASSES_ROOT, HKEY_CURRENT_CONFIG, HKEY_DYN_DATA, HKEY_USERS, HKEY_PERFORMANCE_DATA
    'Valid argument for Section: Enter full registry path without the Hive portion (e.g. "control panel\international")
    'Valid argument for KeyName: Enter just the Key's name without the section (e.g. "sShortDate")
    Friend Function ReadRegistryDword(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Section As Object, ByVal KeyName As Object) As Integer
        Dim objSubKey As RegistryKey = Nothing
        ' Stays 0 when the subkey or value is missing or anything throws, so callers cannot tell 0
        ' from a failure.
        Dim strt As Integer
        Try
            Select Case Hive
                Case RegistryHive.ClassesRoot
                    objSubKey = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    objSubKey = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    objSubKey = Registry.CurrentUser
                Case RegistryHive.LocalMachine
                    objSubKey = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    objSubKey = Registry.PerformanceData
                Case RegistryHive.DynData
                    objSubKey = Registry.PerformanceData
                Case RegistryHive.Users
                    objSubKey = Registry.Users
                ' An unmapped hive leaves objSubKey Nothing, so the next line throws and the Catch
                ' returns 0.
                Case Else
                    objSubKey = Nothing
            End Select
            ' OpenSubKey without a writable flag opens read-only and returns Nothing when the path
            ' does not exist.
            objSubKey = objSubKey.OpenSubKey(Section)
            If objSubKey IsNot Nothing Then
                ' GetValue returns Object and is converted implicitly, so a missing value
                ' (Nothing) becomes 0 and a non-numeric value throws into the Catch.
                strt = objSubKey.GetValue(KeyName)
                objSubKey.Close()
            End If
        Catch ex As Exception
        End Try
        Return strt
    End Function

    Friend Function ReadRegistryBinary(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Section As Object, ByVal KeyName As Object) As Byte()
        Dim objSubKey As RegistryKey = Nothing

        ' Stays Nothing if any step throws, because the empty-array fallback below is then
        ' skipped.
        Dim strt() As Byte = Nothing
        Try
            Select Case Hive
                Case RegistryHive.ClassesRoot
                    objSubKey = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    objSubKey = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    objSubKey = Registry.CurrentUser
                Case RegistryHive.LocalMachine
                    objSubKey = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    objSubKey = Registry.PerformanceData
                Case RegistryHive.DynData
                    objSubKey = Registry.PerformanceData
                Case RegistryHive.Users
                    objSubKey = Registry.Users
                Case Else
                    objSubKey = Nothing
            End Select
            objSubKey = objSubKey.OpenSubKey(Section)
            If objSubKey IsNot Nothing Then
                ' A value that is not a byte array fails the conversion and lands in the Catch,
                ' returning Nothing.
                strt = objSubKey.GetValue(KeyName)
                objSubKey.Close()
            End If
            ' A missing subkey or value gives an empty array rather than Nothing, so only an
            ' exception yields Nothing.
            If strt Is Nothing Then strt = New Byte() {}
        Catch ex As Exception
        End Try
        Return strt
    End Function

    'WriteRegistry Function Call
    Friend Sub WriteRegistryValue(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Section As Object, ByVal KeyName As Object, ByVal Value As Object)
        Dim RegKey As RegistryKey = Nothing
        Dim RegKeySub As RegistryKey = Nothing

        ' There is no Case Else, so an unmapped hive leaves RegKey Nothing and the first
        ' CreateSubKey throws into the silent Catch.
        Select Case Hive
            Case RegistryHive.ClassesRoot
                RegKey = Registry.ClassesRoot
            Case RegistryHive.CurrentUser
                RegKey = Registry.CurrentUser
            Case RegistryHive.LocalMachine
                RegKey = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                RegKey = Registry.PerformanceData
            Case RegistryHive.DynData
                RegKey = Registry.PerformanceData
            Case RegistryHive.CurrentConfig
                RegKey = Registry.CurrentConfig
            Case RegistryHive.Users
                RegKey = Registry.Users
        End Select
        Try
            ' For example, "Software\App\Settings" splits into three names. Each is created if
            ' absent and then reopened writable beneath the previous one, so after the loop
            ' RegKeySub is the deepest key.
            Dim strKeys() As String = Split(Section, "\", -1, CompareMethod.Text)
            For n As Integer = 0 To strKeys.Length - 1
                If RegKeySub Is Nothing Then
                    RegKey.CreateSubKey(strKeys(n))
                    RegKeySub = RegKey.OpenSubKey(strKeys(n), True)
                Else
                    RegKeySub.CreateSubKey(strKeys(n))
                    RegKeySub = RegKeySub.OpenSubKey(strKeys(n), True)
                End If
            Next
            ' SetValue picks the registry type from the value's .NET type, e.g. Integer as DWORD,
            ' String as string, Byte() as binary. Errors are discarded.
            RegKeySub.SetValue(KeyName, Value)
        Catch ex As Exception
        End Try
    End Sub

    Friend Function SetRegistryValue(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Section As Object, ByVal KeyName As Object, ByVal Value As Object, Optional ByVal SuppressMsg As Boolean = False) As Boolean
        Try
            ' No RegistryHive member is 0, so an unset hive argument falls back to
            ' HKEY_CURRENT_USER.
            If Hive = 0 Then Hive = RegistryHive.CurrentUser
            Dim objSubKey As RegistryKey = Nothing
            Dim objSubKeyP As RegistryKey = Nothing

            Select Case Hive
                Case RegistryHive.ClassesRoot
                    objSubKey = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    objSubKey = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    objSubKey = Registry.CurrentUser
                Case RegistryHive.LocalMachine
                    objSubKey = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    objSubKey = Registry.PerformanceData
                Case RegistryHive.DynData
                    objSubKey = Registry.PerformanceData
                Case RegistryHive.Users
                    objSubKey = Registry.Users
            End Select
            ' Walks and creates the path level by level, like WriteRegistryValue, leaving
            ' objSubKeyP on the deepest writable key.
            Dim strKeys() As String = Split(Section, "\", -1, CompareMethod.Text)
            For n As Integer = 0 To strKeys.Length - 1
                If objSubKeyP Is Nothing Then
                    objSubKey.CreateSubKey(strKeys(n))
                    objSubKeyP = objSubKey.OpenSubKey(strKeys(n), True)
                Else
                    objSubKeyP.CreateSubKey(strKeys(n))
                    objSubKeyP = objSubKeyP.OpenSubKey(strKeys(n), True)
                End If
            Next
            objSubKeyP.SetValue(KeyName, Value)
            ' True only after SetValue succeeds. Any failure in the hive lookup, key creation or
            ' write goes to the Catch.
            Return True
        Catch ex As Exception
            ' Shows the key name, the hive's enum name and the exception text unless the caller
            ' asked for silence. False is returned either way.
            If Not SuppressMsg Then MsgBox("Error Deleting Registry Entry" & vbCrLf & CStr(KeyName) & " " & [Enum].GetName(GetType(RegistryHive), Hive) & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly, Nothing)

            Return False
        End Try
    End Function
#End Region

#Region "Text"
    Friend Sub BuildDiagnosticText(ByVal FileName As Object, ByVal Folder As Object, ByVal Value As Object)
        Dim txt As String = ""
        txt &= ""
        txt &= ""
        txt &= ""
        txt &= ""
        txt &= ""
        txt = txt & "" & Replace(Value, "", "") & ""
        txt &= ""
        txt &= ""
        txt = txt & "" & Replace(Value, "", "") & ""
        txt &= ""
        txt &= ""
        txt &= ""
        txt &= ""
        txt &= ""
        txt &= ""
        txt &= ""
        txt &= ""
        txt &= ""
        txt &= ""
        txt &= ""
        txt &= ""
        txt &= ""
        ' Ensures the folder ends with a backslash before concatenation, e.g. "C:\Logs" becomes
        ' "C:\Logs\".
        If Mid(Folder, Len(Folder), 1) <> "\" Then Folder &= "\"
        ' Writes only when the file is absent, so an existing file is never overwritten or
        ' appended to.
        If Not File.Exists(String.Concat(Folder, FileName, "")) Then
            Dim writer As New StreamWriter(String.Concat(Folder, FileName, ""))
            writer.Write(txt)
            writer.Close()
        End If
    End Sub
#End Region

#Region "Net"
    Friend Function IsInternetConnected() As Boolean
        Dim flags As Long
        ' The call fills flags with the connection type. A failed call returns False without
        ' examining them.
        If InternetGetConnectedState(flags, 0) Then
            If (flags And 2) <> 0 Then 'LAN
                Return True
            ElseIf (flags And 1) <> 0 Then 'Modem
                Return True
            ElseIf (flags And 4) <> 0 Then 'Proxy
                Return True
            ElseIf (flags And 16) <> 0 Then 'RAS installed
                Return True
            Else
                ' The call succeeded but none of the LAN, modem, proxy or RAS bits is set.
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Friend Function HasConnection() As Boolean
        ' Reports True if any network interface is up, which does not prove that the internet is
        ' reachable.
        Return NetworkInterface.GetIsNetworkAvailable()
    End Function

#End Region

End Module

End Namespace
