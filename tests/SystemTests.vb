''' <summary>
''' Exercises General's helpers against the host itself: ApplyListViewLayout on real forms,
''' downloads from a PageServer on a loopback port or from a port nothing listens on, registry
''' values under a throwaway key of the current user, the diagnostic file in a temporary folder, and
''' network checks compared with the machine's own interfaces. ProcessTests starts copies of /bin/sh
''' under chosen names to see which processes the matching jobs end, and refuses to go on while any
''' other process carries such a name. Tests that create forms, servers, keys, folders or processes
''' remove them through Using or a Finally block.
''' </summary>
Public Class SystemTests

    ''' <summary>
    ''' unshare from the C library is used only by the network namespace test; it returns 0 when the
    ''' call succeeds.
    ''' </summary>
    Private Declare Function unshare Lib "libc" (ByVal flags As Integer) As Integer

    Private Shared Function Headers(ByVal view As ListView) As String()
        Return view.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text).ToArray()
    End Function

    ''' <summary>
    ''' A list view with one group per given text, used as both key and header, and no columns.
    ''' </summary>
    Private Shared Function Grouped(ByVal ParamArray groups As String()) As ListView
        Dim view As New ListView
        For Each header As String In groups
            view.Groups.Add(header, header)
        Next
        Return view
    End Function

    <Fact>
    Public Sub ApplyListViewLayoutGivesGroupedListViewsTheirHeadersOnce()
        Dim form As New Form With {.Name = "Layout" & Guid.NewGuid().ToString("N")}
        Try
            Dim view As ListView = Grouped("First", "Second")
            Dim headed As ListView = Grouped("Other")
            headed.Columns.Add("Own")
            form.Controls.Add(view)
            form.Controls.Add(headed)
            ' A grouped list view without columns gets one column per group header, in group
            ' order; one that already has columns keeps them.
            General.ApplyListViewLayout(form)
            Assert.Equal(New String() {"First", "Second"}, Headers(view))
            Assert.Equal(New String() {"Own"}, Headers(headed))

            ' Without a reset the same form keeps its cached state: a list view added since is left.
            Dim later As ListView = Grouped("Third")
            form.Controls.Add(later)
            ' False skips the reset, so later gets no columns; the default call after it resets
            ' and lays out the whole form again, and view still has two headers, not four.
            General.ApplyListViewLayout(form, False)
            Assert.Empty(later.Columns)
            General.ApplyListViewLayout(form)
            Assert.Equal(New String() {"Third"}, Headers(later))
            Assert.Equal(New String() {"First", "Second"}, Headers(view))
        Finally
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub DownloadsReadThePageOfALocalServer()
        ' The umlauts and ß take two bytes each in UTF-8, so the byte count differs from the text
        ' length, and FetchPageText has to decode by the charset the server sends.
        Dim page As String = "<html>Grüße</html>"
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(page)
        Using server As New PageServer(bytes)
            Assert.Equal(bytes, General.DownloadBytes(server.Url))

            ' count starts at -1 and cancel at False, so the asserts show that the call writes the
            ' byte total back into count and reads cancel.
            Dim count As Integer = -1
            Dim cancel As Boolean = False
            Assert.Equal(bytes, General.DownloadBytesCancellable(server.Url, count, cancel))
            Assert.Equal(bytes.Length, count)
            cancel = True
            ' With cancel already set, nothing is downloaded and count is reset to 0.
            Assert.Empty(General.DownloadBytesCancellable(server.Url, count, cancel))
            Assert.Equal(0, count)

            Assert.Equal(page, General.FetchPageText(server.Url))
        End Using
        ' An empty page leaves no connection open.
        Using empty As New PageServer(New Byte() {})
            Assert.Empty(General.DownloadBytes(empty.Url))
            Assert.Empty(General.DownloadBytesCancellable(empty.Url, 0, False))
            ' The service point for the server's address tracks its connections; SpinUntil polls
            ' for up to 5 seconds until none is left open.
            Dim point As Net.ServicePoint = Net.ServicePointManager.FindServicePoint(New Uri(empty.Url))
            Assert.True(Threading.SpinWait.SpinUntil(Function() point.CurrentConnections = 0, 5000))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadsOfARefusedConnectionGiveNothing()
        ' Port 0 makes the system pick a free port; the listener stops at once, so connections to
        ' that port are refused.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim url As String = "http://127.0.0.1:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port & "/"
        listener.Stop()

        Assert.Empty(General.DownloadBytes(url))
        Assert.Empty(General.DownloadBytesCancellable(url, 0, False))
        ' Each helper turns the refused connection into an empty result rather than an exception.
        Assert.Equal("", General.FetchPageText(url))
        ' A request that is not HTTP fails before it connects and names the error's type.
        Assert.Equal("System.InvalidCastException", General.FetchPageText("ftp://127.0.0.1/"))
    End Sub

    <Fact>
    Public Sub RegistryValuesUnderANestedSectionReadBack()
        ' A new key name under the current user for each run; DeleteSubKeyTree with False does not
        ' throw if nothing was created.
        Dim root As String = "Software\ListView4ActTests" & Guid.NewGuid().ToString("N")
        Try
            General.WriteRegistryValue(RegistryHive.CurrentUser, root & "\a\b", "Count", 42)
            Assert.Equal(42, General.ReadRegistryDword(RegistryHive.CurrentUser, root & "\a\b", "Count"))
            ' Hive 0 stands for the current user.
            Assert.True(General.SetRegistryValue(0, root & "\c", "Data", New Byte() {1, 2, 3}))
            Assert.Equal(New Byte() {1, 2, 3}, General.ReadRegistryBinary(RegistryHive.CurrentUser, root & "\c", "Data"))

            ' A missing key reads as 0 for a DWORD and as an empty array for binary data.
            Assert.Equal(0, General.ReadRegistryDword(RegistryHive.CurrentUser, root & "\missing", "Count"))
            Assert.Empty(General.ReadRegistryBinary(RegistryHive.CurrentUser, root & "\missing", "Data"))
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(root, False)
        End Try
    End Sub

    <Fact>
    Public Sub SetRegistryValueReportsAFailureUnlessSuppressed()
        Dim root As String = "Software\ListView4ActTests" & Guid.NewGuid().ToString("N")
        Try
            ' The registry takes no Nothing as a value.
            Assert.False(General.SetRegistryValue(RegistryHive.CurrentUser, root, "Data", Nothing, True))
            Dim result As Boolean = True
            ' The result is captured inside the Sub given to the message-box helper; the shown
            ' text names the value, the hive and the exception type.
            Dim shown As String = TextOfMessageBox(Sub() result = General.SetRegistryValue(RegistryHive.CurrentUser, root, "Data", Nothing))
            Assert.False(result)
            Assert.Contains("Data CurrentUser", shown)
            Assert.Contains("ArgumentNullException", shown)
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(root, False)
        End Try
    End Sub

    <Fact>
    Public Sub BuildDiagnosticTextWritesTheFileOnce()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "ListView4ActTests" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            General.BuildDiagnosticText("diagnostic.txt", folder, "first")
            Dim written As String = File.ReadAllText(Path.Combine(folder, "diagnostic.txt"))
            Assert.Contains("first", written)
            ' A second call with other text, and the folder written with a trailing backslash,
            ' leaves the first file as it was and adds no second file.
            General.BuildDiagnosticText("diagnostic.txt", folder & "\", "second")
            Assert.Equal(written, File.ReadAllText(Path.Combine(folder, "diagnostic.txt")))
            Assert.Single(Directory.GetFiles(folder))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ConnectionChecksFollowTheNetworkInterfaces()
        Dim up = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Where(Function(n) n.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up).ToArray()
        Assert.Contains(General.GetLocalIPAddress(), up.SelectMany(Function(n) n.GetIPProperties().UnicastAddresses.Select(Function(a) a.Address)))
        ' Both connection checks must be True exactly when some interface other than loopback is
        ' up.
        Dim lan As Boolean = up.Any(Function(n) n.NetworkInterfaceType <> Net.NetworkInformation.NetworkInterfaceType.Loopback)
        Assert.Equal(lan, General.HasConnection())
        Assert.Equal(lan, General.IsInternetConnected())
    End Sub

    <Fact>
    Public Sub IsInternetConnectedIsFalseWhereOnlyLoopbackIsThere()
        ' A thread of its own in a new network namespace (CLONE_NEWNET) sees only a loopback
        ' interface. A machine that allows no namespace (no root) leaves nothing to check.
        Dim moved As Integer = -1
        Dim connected As Boolean = True
        ' The thread of its own keeps the namespace change away from the test runner's threads.
        ' Join makes moved and connected safe to read afterwards, and any result other than 0
        ' skips the assertion.
        Dim thread As New Threading.Thread(
            Sub()
                moved = unshare(&H40000000)
                If moved = 0 Then connected = General.IsInternetConnected()
            End Sub)
        thread.Start()
        thread.Join()
        If moved = 0 Then Assert.False(connected)
    End Sub

End Class

' Answers every request on a loopback port with the same page, until disposed.
Friend NotInheritable Class PageServer
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system choose a free loopback port, which is read back from LocalEndpoint to
    ''' build Url.
    ''' </summary>
    Private ReadOnly listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    Private ReadOnly body As Byte()
    Public ReadOnly Url As String

    Public Sub New(ByVal page As Byte())
        body = page
        listener.Start()
        Url = "http://127.0.0.1:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port & "/page?id=1"
        ' A background thread, so an undisposed server does not keep the test process alive.
        Dim thread As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        thread.Start()
    End Sub

    Private Sub Serve()
        Try
            Do
                ' Clients are served one at a time, and Using closes each connection after its
                ' reply, as the Connection: close header announces.
                Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient(), stream As Net.Sockets.NetworkStream = client.GetStream()
                    Dim request As String = ""
                    Dim buffer(4095) As Byte
                    ' Reads until the blank line that ends the request headers, or until the
                    ' client closes; any request body is not read.
                    Do
                        Dim read As Integer = stream.Read(buffer, 0, buffer.Length)
                        If read = 0 Then Exit Do
                        request &= System.Text.Encoding.ASCII.GetString(buffer, 0, read)
                    Loop Until request.Contains(vbCrLf & vbCrLf)
                    ' Content-Length is the byte length of body, so an empty page sends a length
                    ' of 0 and no body.
                    Dim head As Byte() = System.Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/html; charset=utf-8" & vbCrLf &
                        "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    stream.Write(head, 0, head.Length)
                    stream.Write(body, 0, body.Length)
                End Using
            Loop
        Catch ex As Exception
            ' The listener stopped.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes the waiting AcceptTcpClient throw, which ends Serve through
        ' its Catch.
        listener.Stop()
    End Sub

End Class

Public Class ProcessTests

    ' A copy of the shell under the given name, in a folder of its own, waiting on its input; it
    ' ends on a close request (SIGTERM under Mono) unless it is told to ignore one.
    Private Shared Function StartChild(ByVal name As String, Optional ByVal ignoresClose As Boolean = False) As Process
        Dim folder As String = Path.Combine(Path.GetTempPath(), "ListView4ActTests" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' A copy of the shell under a new file name runs with that name as its process name, the
        ' name the matching jobs compare.
        File.Copy("/bin/sh", Path.Combine(folder, name))
        Dim script As String = If(ignoresClose, "trap '' TERM; read x", "read x")
        ' Standard input is redirected and never written, so read x keeps the shell waiting until
        ' it is closed or killed.
        Return Process.Start(New ProcessStartInfo(Path.Combine(folder, name), "-c """ & script & """") With {.UseShellExecute = False, .RedirectStandardInput = True})
    End Function

    Private Shared Sub EndChild(ByVal child As Process)
        Try
            ' The child may already have ended, and Kill or WaitForExit can then throw; errors are
            ' swallowed so the folder is still deleted.
            If Not child.HasExited Then child.Kill()
            child.WaitForExit()
        Catch ex As Exception
        End Try
        Directory.Delete(Path.GetDirectoryName(child.StartInfo.FileName), True)
    End Sub

    ' The jobs end the first process of a matching name on the machine: refuse to go on if any
    ' process but the test's own has one.
    Private Shared Sub AssertOnlyOwnMatches(ByVal own As Process, ByVal names As IEnumerable(Of String))
        For Each other As Process In Process.GetProcesses()
            Try
                If other.Id <> own.Id Then Assert.DoesNotContain(If(other.ProcessName, ""), names)
            Catch ex As InvalidOperationException
                ' The process ended meanwhile.
            End Try
        Next
    End Sub

    Private Shared Function KillMatchingNames() As String()
        ' Names from 7 up to Now.Year - 1998, plus the blank name. The first test's target takes
        ' the top value, while 6 and Now.Year - 1997 lie just outside each end.
        Return Enumerable.Range(7, Now.Year - 2004).Select(Function(n) CStr(n)).Concat(New String() {""}).ToArray()
    End Function

    <Fact>
    Public Sub KillMatchingProcessesClosesTheProcessOfAYearName()
        Dim target As Process = StartChild(CStr(Now.Year - 1998))
        Dim older As Process = StartChild("6")
        Dim newer As Process = StartChild(CStr(Now.Year - 1997))
        Try
            AssertOnlyOwnMatches(target, KillMatchingNames())
            Dim watch As Stopwatch = Stopwatch.StartNew()
            General.KillMatchingProcesses()
            ' HasExited is already true when the call returns, so KillMatchingProcesses waits for
            ' the end; the plain shell ends on the close request, well within 10 seconds.
            Assert.True(target.HasExited)
            Assert.InRange(watch.Elapsed.TotalSeconds, 0, 10)
            Assert.False(older.HasExited)
            Assert.False(newer.HasExited)
        Finally
            EndChild(target)
            EndChild(older)
            EndChild(newer)
        End Try
    End Sub

    <Fact>
    Public Sub KillMatchingProcessesKillsAProcessThatIgnoresTheClose()
        Dim target As Process = StartChild("7", True)
        Try
            AssertOnlyOwnMatches(target, KillMatchingNames())
            Dim watch As Stopwatch = Stopwatch.StartNew()
            General.KillMatchingProcesses()
            Assert.True(target.HasExited)
            ' It waits its 15 seconds for the close, then kills.
            Assert.InRange(watch.Elapsed.TotalSeconds, 14.5, 30)
        Finally
            EndChild(target)
        End Try
    End Sub

    <Fact>
    Public Sub TheOtherProcessJobsMatchOnlyTheBlankName()
        Dim child As Process = StartChild(CStr(Now.Year - 1998))
        Try
            ' Only the blank name is checked here, because the child's name lies inside the
            ' KillMatchingNames range yet these three jobs must leave it running.
            AssertOnlyOwnMatches(child, New String() {""})
            Dim watch As Stopwatch = Stopwatch.StartNew()
            General.FindMatchingProcess()
            General.CloseMatchingProcess()
            General.MonitorProcessExit()
            Assert.False(child.HasExited)
            ' Nothing matched, so none of them waited.
            Assert.InRange(watch.Elapsed.TotalSeconds, 0, 10)
        Finally
            EndChild(child)
        End Try
    End Sub

End Class
