' Downloads HTTP resources with HttpWebRequest, always bypassing the local cache. DownloadBytes
' and DownloadBytesCancellable read the response one byte at a time into a list and return what
' was collected when the request or a read fails. The cancellable form also reports progress to
' its caller and stops at the caller's request, both through ByRef arguments. FetchPageText reads
' the whole response as text after adding fixed headers and cookies. In every method, the stream
' and response are closed in a Finally block, so they are released whether the method succeeds or
' fails.
Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Web.HttpUtility
Imports Act.Shared.Collections
Imports System.Net
Imports Act.UI
Imports System.Collections.Specialized.MultiKeyDictionaryEx
Imports System.Threading

Namespace ListView4Act
    Partial Public Module General
        ''' <summary>
        ''' Keyed by the part of a URL before its first '?'. The download methods look it up inside
        ''' a Try, so a missing key or a Nothing dictionary is swallowed there.
        ''' </summary>
        Private _requestCache As Dictionary(Of String, WebRequest)

        ''' <summary>
        ''' Downloads the URL into a byte array. Every failure returns the bytes collected
        ''' before it, which may be none.
        ''' </summary>
        Friend Function DownloadBytes(ByVal url As Object) As Byte()
            Dim l As New List(Of Byte)

            Dim res As WebResponse = Nothing
            Dim stream As IO.Stream = Nothing

            Try
                Dim sHost As String = ""
                If InStr(url, "?") Then
                    sHost = CStr(Split(CStr(url) & "?", "?", 2)(0))
                Else
                    sHost = CStr(url)
                End If
                Try
                    Dim hp As WebRequest = _requestCache(sHost)
                Catch ex As Exception
                End Try
                Dim rqt As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)

                ' NoCacheNoStore makes each call go to the server and keeps the response out of
                ' the cache.
                rqt.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.NoCacheNoStore)
                rqt.CookieContainer = New CookieContainer
                rqt.CookieContainer.GetCookies(New Uri(CStr(url)))
                ' The ServicePoint is shared by requests to the same host, so this limit applies
                ' to all of them, not just this request.
                rqt.ServicePoint.ConnectionLimit = 10
                ' DoEvents pumps pending window messages before the blocking GetResponse. Other
                ' event handlers, including one that starts another download, can run at this
                ' point.
                Application.DoEvents()
                res = rqt.GetResponse
                stream = res.GetResponseStream

                ' The first byte is read before the loop, so each pass stores the current byte and
                ' then reads the next one.
                Dim b As Byte = stream.ReadByte
                Dim iGot As Integer = -1
                Do Until b = -1
                    Try
                        l.Add(b)
                    Catch ex As Exception
                    End Try
                    Try
                        iGot = stream.ReadByte
                        ' ReadByte yields -1 at the end of the stream and 0 to 255 otherwise, so
                        ' the second case takes every real byte.
                        Select Case iGot
                            Case -1
                                Exit Do
                            Case Is < 60000
                                b = CByte(iGot)
                        End Select
                    Catch ex As Exception
                        Exit Do
                    End Try
                Loop
                stream.Close()
                res.Close()
                Return l.ToArray
            Catch ex As Exception
                ' Type names are compared exactly, so a subclass of WebException takes Case Else.
                ' Every case without a Return goes through Finally to the final Return, which also
                ' hands back the partial list.
                Select Case ex.GetType.ToString
                    Case GetType(System.Net.WebException).ToString
                        Return l.ToArray
                    Case GetType(ThreadAbortException).ToString, GetType(Threading.ThreadInterruptedException).ToString
                    Case Else

                End Select
            Finally
                If stream IsNot Nothing Then stream.Close()
                If res IsNot Nothing Then res.Close()
            End Try
            Return l.ToArray
        End Function

        ''' <summary>
        ''' Same download as DownloadBytes. byteCount receives the running byte count, and cancel is
        ''' checked before each byte is stored. Setting cancel to True stops the read and returns
        ''' what was read so far.
        ''' </summary>
        Friend Function DownloadBytesCancellable(ByVal url As Object, ByRef byteCount As Integer, ByRef cancel As Boolean) As Byte()
            Dim iCount As Integer = 0
            Dim l As New List(Of Byte)
            Dim res As WebResponse = Nothing
            Dim sm As IO.Stream = Nothing

            Try
                Dim sHost As String = ""
                If InStr(url, "?") Then
                    sHost = CStr(Split(CStr(url) & "?", "?", 2)(0))
                Else
                    sHost = CStr(url)
                End If
                Try
                    Dim hp As WebRequest = _requestCache(sHost)
                Catch ex As Exception
                End Try
                Dim rqt As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)

                rqt.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.NoCacheNoStore)
                rqt.CookieContainer = New CookieContainer
                rqt.CookieContainer.GetCookies(New Uri(CStr(url)))
                rqt.ServicePoint.ConnectionLimit = 10
                Application.DoEvents()
                res = rqt.GetResponse
                sm = res.GetResponseStream

                Dim b As Byte = sm.ReadByte
                Dim iGot As Integer = -1
                ' cancel is tested at the top of each pass, so a change made during a pass takes
                ' effect before the next byte is stored.
                Do Until (b = -1) Or (cancel = True)
                    Try
                        l.Add(b)
                    Catch ex As Exception
                    End Try
                    Try
                        iGot = CType(sm.ReadByte, Integer)
                        Select Case iGot
                            Case -1
                                Exit Do
                            Case Is < 60000
                                b = CByte(iGot)
                        End Select
                    Catch ex As Exception
                        Exit Do
                    End Try
                    ' byteCount is updated after the next read, so it trails the list until the
                    ' loop ends.
                    byteCount = l.Count
                Loop

                sm.Close()
                res.Close()
                ' Covers the Exit Do paths that skip the running update. For a 3-byte body,
                ' byteCount is 1 and then 2 inside the loop, the third read returns -1, and this
                ' line sets it to 3. If GetResponse throws, byteCount keeps the value the caller
                ' passed in.
                byteCount = l.Count
                Return l.ToArray
            Catch ex As Exception
                Select Case ex.GetType.ToString
                    Case GetType(System.Net.WebException).ToString
                        Return l.ToArray
                    Case GetType(ThreadAbortException).ToString, GetType(Threading.ThreadInterruptedException).ToString
                    Case Else

                End Select
            Finally
                If sm IsNot Nothing Then sm.Close()
                If res IsNot Nothing Then res.Close()
            End Try
            Return l.ToArray
        End Function

        ''' <summary>
        ''' Returns the response body as a string. It returns an empty string on a WebException or
        ''' on a thread abort or interrupt, and the full type name of the exception for any other
        ''' error, so callers receive that name in place of page text.
        ''' </summary>
        Friend Function FetchPageText(ByVal url As Object) As String

            Dim res As WebResponse = Nothing
            Dim stream As IO.Stream = Nothing

            Try
                Dim rqt As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
                rqt.Method = "GET"
                rqt.AllowAutoRedirect = True
                rqt.Headers.Add("Accept-Language", "en-us,en;q=0.9")
                rqt.CachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.NoCacheNoStore)
                ' The response is decompressed before the StreamReader sees it, and the request
                ' advertises gzip and deflate support.
                rqt.AutomaticDecompression = (DecompressionMethods.GZip Or DecompressionMethods.Deflate)
                rqt.Accept = "text/plain, */*; q=0.01"
                rqt.CookieContainer = New CookieContainer
                ' These cookies are scoped to a fixed domain at the root path. The container sends
                ' them only when the URL's host falls within that domain.
                rqt.CookieContainer.Add(New Cookie("CID", "<CID_COOKIE_VALUE>", "/", ".msn.com"))
                rqt.CookieContainer.Add(New Cookie("MUID", "<MUID_COOKIE_VALUE>", "/", ".msn.com"))
                rqt.CookieContainer.Add(New Cookie("MC1", "<SHARED_COOKIE_VALUE>", "/", ".msn.com"))
                rqt.CookieContainer.Add(New Cookie("MSPSoftVis", "<SHARED_COOKIE_VALUE>", "/", ".msn.com"))
                rqt.CookieContainer.Add(New Cookie("vidvol", "1.0", "/", ".msn.com"))
                rqt.CookieContainer.Add(New Cookie("MSPProtect", "<MSPPROTECT_COOKIE_VALUE>", "/", ".msn.com"))
                rqt.CookieContainer.Add(New Cookie("anon", "<ANON_COOKIE_VALUE>", "/", ".msn.com"))
                rqt.CookieContainer.Add(New Cookie("NAP", "<NAP_COOKIE_VALUE>", "/", ".msn.com"))
                rqt.CookieContainer.Add(New Cookie("ANON", "<ANON_COOKIE_VALUE>", "/", ".msn.com"))
                rqt.CookieContainer.Add(New Cookie("WLID", "<WLID_COOKIE_VALUE>", "/", ".msn.com"))

                res = rqt.GetResponse
                stream = res.GetResponseStream
                ' StreamReader decodes the body as UTF-8 unless a byte-order mark says otherwise.
                ' It does not read the response's declared charset.
                Dim sr As New StreamReader(stream)
                Dim htm As String = sr.ReadToEnd
                sr.Close()
                res.Close()
                Return htm
            Catch ex As Exception
                Select Case ex.GetType.ToString
                    Case GetType(System.Net.WebException).ToString
                        Return ""
                    Case GetType(ThreadAbortException).ToString, GetType(Threading.ThreadInterruptedException).ToString
                        Return ""
                    Case Else
                        Return ex.GetType.ToString
                End Select
            Finally
                If stream IsNot Nothing Then stream.Close()
                If res IsNot Nothing Then res.Close()
            End Try
            Return ""
        End Function
    End Module
End Namespace
