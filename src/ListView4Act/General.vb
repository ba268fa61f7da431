' Stateless helper functions with no shared fields and no required call order. Text handling turns
' HTML-like input into plain text through a fixed chain of regular-expression passes, then a copy
' that collapses spaces. It also compares two values character by character after string
' conversion. A type-switched check decides whether a value counts as empty, and a network lookup
' returns an address of the most heavily used active interface.
Imports System.Text.RegularExpressions

Namespace ListView4Act
Partial Public Module General

    ''' <summary>
    ''' On any error Alert reports it and the input comes back as a string; a Nothing input makes
    ''' Regex.Replace throw, so Nothing is returned.
    ''' </summary>
    Friend Function CleanText(ByVal html As Object) As String
        Dim s As String
        Try
            s = html
            ' Passes run in numbered order, each on the previous output, so reordering cases
            ' changes the result. Pass 1 spans lines through (.|\n) and pass 3 through Singleline,
            ' while pass 2 matches a head only within one line. Pass 5 turns every remaining tag
            ' into a space.
            For index As Integer = 1 To 24
                Select Case index
                    Case 1
                        s = Regex.Replace(s, "<c:(.[^>]*)>((.|\n)*?)</c:(.[^>]*)>", "", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
                    Case 2
                        s = Regex.Replace(s, "<head>.*</head>", "", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
                    Case 3
                        s = Regex.Replace(s, "<script.*?>.*?</script>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase Or RegexOptions.Compiled)
                    Case 4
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
                        ' Without Multiline, ^ anchors only at the string start, so this strips
                        ' leading whitespace once; later passes only insert line breaks, so s
                        ' cannot start with a space below.
                        s = Regex.Replace(s, "^\s+", "")
                    Case 22
                        s = Regex.Replace(s, "\r\n\r\n", vbCrLf)
                    Case 23
                        s = Regex.Replace(s, vbCrLf & "\s+", vbCrLf)
                    Case 24
                        s = Regex.Replace(s, "(\n)+", vbCrLf)
                End Select
            Next
            ' Copies s character by character, dropping a space when the last kept character is a
            ' space, so "a   b" becomes "a b". Because leading whitespace is gone, op is non-empty
            ' whenever the space test reaches op.Substring.
            Dim ti As Int32 = s.Length - 1
            Dim op As String = String.Empty
            For index As Integer = 0 To ti
                If Not (s.Substring(index, 1) = " " _
                     AndAlso op.Substring(op.Length - 1, 1) = " ") Then _
                     op &= s.Substring(index, 1)
            Next
            s = op
        Catch ex As Exception
            Alert(ex)
            s = html
        Finally
        End Try
        Return s

    End Function

    Friend Function AreCharSequencesEqual(ByVal first As Object, ByVal second As Object) As Boolean
        ' Any exception, such as a value CStr cannot convert, is swallowed and the function ends
        ' with its default False.
        Try
            ' Unequal lengths return False early, so the index loop never runs past the shorter
            ' list.
            If CStr(first).Length <> CStr(second).Length Then Return False
            Dim firstChars As List(Of Char)
            Dim secondChars As List(Of Char)
            For index As Integer = 1 To 2
                Select Case index
                    Case 1
                        firstChars = New List(Of Char)
                        firstChars.AddRange(CStr(first).ToCharArray)
                    Case 2
                        secondChars = New List(Of Char)
                        secondChars.AddRange(CStr(second).ToCharArray)
                End Select
            Next

            Dim lastIndex As Int32 = firstChars.Count - 1
            ' Ordinal, case-sensitive comparison: "abc" against "abC" fails at index 2.
            For index As Integer = 0 To lastIndex
                If Not (firstChars(index) = secondChars(index)) Then Return False
            Next
            Return True
        Catch
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Nothing, a string that Trim leaves empty, DateTime.MinValue, and a zero Int32, Double,
    ''' Decimal or Long count as default. Any other type gives False even when zero, e.g. a Short 0.
    ''' </summary>
    Friend Function IsDefaultValue(ByVal value As Object) As Boolean
        Dim result As Boolean
        Dim dateValue As DateTime
        If value Is Nothing Then
            result = True
        ElseIf value.GetType Is GetType(String) Then
            If Len(Trim(CStr(value))) = 0 Then
                result = True
            Else
                result = False
            End If
        ElseIf value.GetType Is GetType(Date) Or value.GetType Is GetType(DateTime) Then
            If DateTime.Compare(CDate(value), DateTime.MinValue) = 0 Then
                result = True
            Else
                dateValue = CDate(value)
                ' A date whose ticks equal MinValue converted to UTC also counts, so the outcome
                ' near year 1 depends on the machine's time zone.
                result = (dateValue.Ticks = DateTime.MinValue.Ticks Or _
                     dateValue.Ticks = DateTime.MinValue.ToUniversalTime.Ticks)
            End If
        ElseIf value.GetType Is GetType(Int32) _
             Or value.GetType Is GetType(Double) _
             Or value.GetType Is GetType(Decimal) _
             Or value.GetType Is GetType(Long) Then
            ' CDbl widens all four numeric types, so 0D, 0L and 0.0 test True.
            If CDbl(value) = 0 Then
                result = True
            Else
                result = False
            End If
        Else
            result = False
        End If
        Return result

    End Function

    Friend Function GetLocalIPAddress() As System.Net.IPAddress
        Dim interfaces As System.Net.NetworkInformation.NetworkInterface()
        Dim busiest As System.Net.NetworkInformation.NetworkInterface
        Dim address As System.Net.IPAddress
        interfaces = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        busiest = Nothing
        ' Keeps the Up interface with the largest IPv4 bytes received plus sent. The strict
        ' less-than keeps the earlier one on a tie: totals 150 then 400 pick the second, 400 then
        ' 400 the first.
        For i As Integer = 0 To interfaces.Length - 1
            If interfaces(i).OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up Then
                If busiest Is Nothing Then
                    busiest = interfaces(i)
                ElseIf (busiest.GetIPv4Statistics.BytesReceived + busiest.GetIPv4Statistics.BytesSent) < _
                     (interfaces(i).GetIPv4Statistics.BytesReceived + _
                      interfaces(i).GetIPv4Statistics.BytesSent) Then
                    busiest = interfaces(i)
                End If
            End If
        Next

        address = Nothing
        If busiest IsNot Nothing Then
            For j As Integer = 0 To busiest.GetIPProperties.UnicastAddresses.Count - 1
                If InStr(busiest.GetIPProperties.UnicastAddresses(j).Address.ToString, "0.0.0.0", CompareMethod.Binary) = 0 Then
                    address = busiest.GetIPProperties.UnicastAddresses(j).Address
                End If
            Next
        End If
        Return address
    End Function

End Module
End Namespace
