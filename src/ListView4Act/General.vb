Imports System.Text.RegularExpressions

Namespace ListView4Act
Partial Public Module General

    Friend Function CleanText(ByVal e As Object) As String
        Dim s As String
        Try
            s = e
            ' Order matters: steps 1 to 3 must run before step 5, which turns every remaining tag
            ' into a space and would otherwise leave the text of c:, head and script blocks
            ' behind. Step 4 runs before step 5 so line breaks survive.
            For index As Integer = 1 To 24
                Select Case index
                    Case 1
                        s = Regex.Replace(s, "<c:(.[^>]*)>((.|\n)*?)</c:(.[^>]*)>", "", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
                    Case 2
                        ' Without Singleline, "." skips newlines, so only a head block on a single
                        ' line is removed here.
                        s = Regex.Replace(s, "<head>.*</head>", "", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
                    Case 3
                        s = Regex.Replace(s, "<script.*?>.*?</script>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase Or RegexOptions.Compiled)
                    Case 4
                        ' Matches only the exact lower case "<br/>". Other forms reach step 5 and
                        ' become spaces.
                        s = Regex.Replace(s, "<br/>", vbCrLf)
                    Case 5
                        s = Regex.Replace(s, "<.*?>", " ")
                    Case 6
                        s = Regex.Replace(s, "<p>(.*?)</p>", vbCrLf & vbCrLf & "$1")
                    Case 7
                        s = Regex.Replace(s, "</p>(\n)?(\r)?<p>", vbCrLf & vbCrLf)
                    Case 8
                        s = Regex.Replace(s, "(\n)?(\r)?<div>(.*?)</div>", vbCrLf & "$3")
                    Case 9
                        s = Regex.Replace(s, "</div>(\n)?(\r)?<div>", vbCrLf)
                    Case 10
                        s = Regex.Replace(s, ">[^<]+</", "$1")
                    Case 11
                        s = Regex.Replace(s, "&nbsp;", " ")
                    Case 12
                        s = Regex.Replace(s, "(\r\n){2,}", vbCrLf)
                    Case 13
                        s = Regex.Replace(s, "<head.*?>(.*?)</head>", vbCrLf)
                    Case 14
                        s = Regex.Replace(s, "</head>", vbCrLf)
                    Case 15
                        s = Regex.Replace(s, "(\r\n){3,}", vbCrLf & vbCrLf)
                    Case 16
                        s = Regex.Replace(s, "((^|\r\n)[\t ]*){2,}", vbCrLf)
                    Case 17
                        s = Regex.Replace(s, "(?<=>)[^<]+(?=<)", " ")
                    Case 18
                        s = Regex.Replace(s, "\t", " ")
                    Case 19
                        s = Regex.Replace(s, "\t+", "")
                    Case 20
                        s = Regex.Replace(s, "((^|\n)[ ]*){2,}", vbCrLf)
                    Case 21
                        s = Regex.Replace(s, "^\s+", "")
                    Case 22
                        s = Regex.Replace(s, "\r\n\r\n", vbCrLf)
                    Case 23
                        s = Regex.Replace(s, vbCrLf & "\s+", vbCrLf)
                    Case 24
                        s = Regex.Replace(s, "(\n)+", vbCrLf)
                End Select
            Next
            ' Collapses each run of spaces to one. For example, "a   b" becomes "a b". Tabs were
            ' already handled by step 18.
            Dim ti As Int32 = s.Length - 1
            Dim op As String = String.Empty
            For index As Integer = 0 To ti
                ' Relies on step 21 having removed leading whitespace. A space as the first
                ' character would read the last character of the still empty op and throw.
                If Not (s.Substring(index, 1) = " " _
                     AndAlso op.Substring(op.Length - 1, 1) = " ") Then _
                     op &= s.Substring(index, 1)
            Next
            s = op
        Catch ex As Exception
            Alert(ex)
            s = e
        Finally
        End Try
        Return s

    End Function

    Friend Function AreCharSequencesEqual(ByVal e As Object, ByVal o As Object) As Boolean
        Try
            If CStr(e).Length <> CStr(o).Length Then Return False
            Dim s As List(Of Char)
            Dim op As List(Of Char)
            For index As Integer = 1 To 2
                Select Case index
                    Case 1
                        s = New List(Of Char)
                        s.AddRange(CStr(e).ToCharArray)
                    Case 2
                        op = New List(Of Char)
                        op.AddRange(CStr(o).ToCharArray)
                End Select
            Next

            Dim y As Int32 = s.Count - 1
            For index As Integer = 0 To y
                ' Compares Char values ordinally, so "a" and "A" differ.
                If Not (s(index) = op(index)) Then Return False
            Next
            Return True
        Catch
        Finally
        End Try
    End Function

    Friend Function IsDefaultValue(ByVal e As Object) As Boolean
        Dim o As Boolean
        Dim s As DateTime
        If e Is Nothing Then
            o = True
        ElseIf e.GetType Is GetType(String) Then
            ' A string of spaces counts as empty.
            If Len(Trim(CStr(e))) = 0 Then
                o = True
            Else
                o = False
            End If
        ElseIf e.GetType Is GetType(Date) Or e.GetType Is GetType(DateTime) Then
            If DateTime.Compare(CDate(e), DateTime.MinValue) = 0 Then
                o = True
            Else
                s = CDate(e)
                o = (s.Ticks = DateTime.MinValue.Ticks Or _
                     s.Ticks = DateTime.MinValue.ToUniversalTime.Ticks)
            End If
        ElseIf e.GetType Is GetType(Int32) _
             Or e.GetType Is GetType(Double) _
             Or e.GetType Is GetType(Decimal) _
             Or e.GetType Is GetType(Long) Then
            ' Other numeric types, such as Single, Short or Byte, reach the Else and count as not
            ' default.
            If CDbl(e) = 0 Then
                o = True
            Else
                o = False
            End If
        Else
            o = False
        End If
        Return o

    End Function

    Friend Function GetLocalIPAddress() As System.Net.IPAddress
        Dim s As System.Net.NetworkInformation.NetworkInterface()
        Dim o As System.Net.NetworkInformation.NetworkInterface
        Dim d As System.Net.IPAddress
        s = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        o = Nothing
        ' Keeps the interface that is up and has carried the most IPv4 bytes. On a tie, the
        ' earlier interface stays.
        For ec As Integer = 0 To s.Length - 1
            If s(ec).OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up Then
                If o Is Nothing Then
                    o = s(ec)
                ElseIf (o.GetIPv4Statistics.BytesReceived + o.GetIPv4Statistics.BytesSent) < _
                     (s(ec).GetIPv4Statistics.BytesReceived + _
                      s(ec).GetIPv4Statistics.BytesSent) Then
                    o = s(ec)
                End If
            End If
        Next

        d = Nothing
        If o IsNot Nothing Then
            For cl As Integer = 0 To o.GetIPProperties.UnicastAddresses.Count - 1
                If InStr(o.GetIPProperties.UnicastAddresses(cl).Address.ToString, "0.0.0.0", CompareMethod.Binary) = 0 Then
                    d = o.GetIPProperties.UnicastAddresses(cl).Address
                End If
            Next
        End If
        Return d
    End Function

End Module
End Namespace
