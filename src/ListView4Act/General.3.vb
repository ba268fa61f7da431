Namespace ListView4Act
Partial Public Module General

#Region "     DateTime"

#Region "          String -> DateTime"

    ''' <summary>
    ''' Turns a loosely formatted value into a DateTime by trying its text against a fixed series of
    ''' readings: a "time" prefix, digit-only strings (Unix seconds or milliseconds, 8- or 12-digit
    ''' dates), "today", ISO-style text with T and Z, separated dates, and finally CDate on the
    ''' original value. Every failure is swallowed, so text that nothing can parse yields
    ''' DateTime.MinValue, the same result as empty input.
    ''' </summary>
    Friend Function ParseLooseDateTime(ByVal value As Object) As DateTime
        Try
            ' DBNull, Nothing or empty text
            If TypeOf value Is DBNull Then Return DateTime.MinValue
            If value Is Nothing Then Return DateTime.MinValue
            ' Trim makes whitespace-only text count as empty. Checking Nothing first keeps
            ' ToString from being called on a null reference.
            If Trim(value.ToString()) = "" Then Return DateTime.MinValue

            ' Date and DateTime are the same type in Visual Basic, so a value that is already a
            ' date is returned unchanged.
            If TypeOf value Is DateTime Or TypeOf value Is Date Then Return CDate(value)

            Try
                Dim es As String = CStr(value)
                ' Val reads only the leading number, so "2024-03-15" gives 2024 and "abc" gives 0.
                ' If Val returns a number too large for Decimal, this line throws, and every
                ' pattern below is skipped in favour of the final CDate.
                Dim id As Decimal = CDec(Val(es))

                ' time only
                If es.Contains("time") Then
                    ' The lowercase "time" must be present to get here, and UCase lets the prefix
                    ' be removed. For example, "time 14:30" becomes " 14:30" and yields today at
                    ' 14:30. If TimeSpan.Parse rejects the rest, the exception skips all later
                    ' patterns.
                    Dim times As String = UCase(es).Replace("TIME", "")
                    Dim t As DateTime = DateTime.Today
                    t = t.Add(TimeSpan.Parse(times))
                    Return t
                End If

                Try
                    ' numbers only
                    If id = CDec(ExtractNumber(es, True, False, False)) Then
                        ' Len counts characters, not digits. Nine to eleven characters, such as
                        ' "1700000000", are read as Unix seconds. Lengths of 8 and 12 have their
                        ' own branches below.
                        If Len(es) > 8 And Len(es) < 12 And Not es.Contains("-") And Not es.Contains("/") And Not es.Contains(":") Then
                            ' seconds since the epoch
                            Dim d As DateTime = CDate("1970-01-01 00:00:00")
                            d = d.AddSeconds(CDbl(id))
                            ' The epoch value has an unspecified kind, so ToLocalTime treats it as
                            ' UTC and shifts the result into the machine's time zone.
                            Return d.ToLocalTime()

                        ElseIf Len(es) > 12 And Len(es) < 18 And Not es.Contains("/") And Not es.Contains(":") Then
                            ' milliseconds since the epoch
                            Dim d As DateTime = CDate("1970-01-01 00:00:00")
                            ' Thirteen to seventeen characters, such as a 13-digit timestamp, are
                            ' read as milliseconds. A value outside the DateTime range throws
                            ' here, and the exception is swallowed.
                            d = d.AddMilliseconds(CDbl(id))
                            Return d.ToLocalTime()

                        ElseIf Len(es) = 8 Then
                            ' yyyymmdd, mmddyyyy or ddmmyyyy
                            Dim anno As Integer = CInt(Mid(es, 1, 4))
                            Dim mese As Integer = CInt(Mid(es, 5, 2))
                            Dim giorno As Integer = CInt(Mid(es, 7, 2))
                            ' The day check only bounds 1 to 31, so "20240230" passes it and CDate
                            ' throws. That exception leaves the block, so the remaining orders are
                            ' not tried.
                            If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                                Dim d As DateTime = CDate(anno & "/" & mese & "/" & giorno)
                                Return d
                            End If

                            anno = CInt(Mid(es, 5, 4))
                            mese = CInt(Mid(es, 1, 2))
                            giorno = CInt(Mid(es, 3, 2))
                            If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                                Dim d As DateTime = CDate(anno & "/" & mese & "/" & giorno)
                                Return d
                            End If

                            anno = CInt(Mid(es, 5, 4))
                            mese = CInt(Mid(es, 3, 2))
                            giorno = CInt(Mid(es, 1, 2))
                            If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                                Dim d As DateTime = CDate(anno & "/" & mese & "/" & giorno)
                                Return d
                            End If

                        ElseIf Len(es) = 12 Then
                            ' date followed by hhmm
                            Dim anno As Integer = CInt(Mid(es, 1, 4))
                            Dim mese As Integer = CInt(Mid(es, 5, 2))
                            Dim giorno As Integer = CInt(Mid(es, 7, 2))
                            If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                                Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2))
                            End If

                            anno = CInt(Mid(es, 5, 4))
                            mese = CInt(Mid(es, 1, 2))
                            giorno = CInt(Mid(es, 3, 2))
                            If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                                Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2))
                            End If

                            anno = CInt(Mid(es, 5, 4))
                            mese = CInt(Mid(es, 3, 2))
                            giorno = CInt(Mid(es, 1, 2))
                            If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                                Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2))
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try

                ' A case-sensitive substring test, so any remaining text containing "today"
                ' returns midnight of the current day.
                If es.Contains("today") Then
                    Return DateTime.Today
                End If

                ' Both tests are case-sensitive. Text that contains T and Z but has another length
                ' reaches the final CDate, because the separator branches share this ElseIf chain.
                If es.Contains("T") And es.Contains("Z") Then
                    ' formato yyyy-mm-ddThh:mm:ss.fffZ or yyyy-mm-ddThh:mm:ssZ
                    Try
                        ' The fields sit at fixed positions in "2024-03-15T10:20:30.123Z": year
                        ' 1-4, month 6-7, day 9-10, hour 12-13, minute 15-16, second 18-19 and
                        ' milliseconds 21-23. The Z is dropped, and the fields are used as they
                        ' stand, with no conversion from UTC.
                        If es.Length = 24 Then
                            Dim anno As Integer = CInt(Mid(es, 1, 4))
                            Dim mese As Integer = CInt(Mid(es, 6, 2))
                            Dim giorno As Integer = CInt(Mid(es, 9, 2))
                            Dim ore As Integer = CInt(Mid(es, 12, 2))
                            Dim minuti As Integer = CInt(Mid(es, 15, 2))
                            Dim secondi As Integer = CInt(Mid(es, 18, 2))
                            Dim ms As Integer = CInt(Mid(es, 21, 3))
                            Return CDate(anno.ToString("0000") & "/" & mese.ToString("00") & "/" & giorno.ToString("00") & " " & ore.ToString("00") & ":" & minuti.ToString("00") & ":" & secondi.ToString("00") & "." & ms.ToString("000"))
                        ElseIf es.Length = 20 Then
                            Dim anno As Integer = CInt(Mid(es, 1, 4))
                            Dim mese As Integer = CInt(Mid(es, 6, 2))
                            Dim giorno As Integer = CInt(Mid(es, 9, 2))
                            Dim ore As Integer = CInt(Mid(es, 12, 2))
                            Dim minuti As Integer = CInt(Mid(es, 15, 2))
                            Dim secondi As Integer = CInt(Mid(es, 18, 2))
                            Return CDate(anno.ToString("0000") & "/" & mese.ToString("00") & "/" & giorno.ToString("00") & " " & ore.ToString("00") & ":" & minuti.ToString("00") & ":" & secondi.ToString("00"))
                        End If
                    Catch ex As Exception
                    End Try

                ElseIf Len(es.Replace("/", "").Replace("-", "").Replace(".", "").Replace(" ", "").Replace(":", "")) = 12 And Len(es) > 12 Then
                    ' date and hh:mm with separators
                    es = es.Replace("/", "").Replace("-", "").Replace(".", "").Replace(" ", "").Replace(":", "")
                    ' The separators / - . space and colon are stripped, and the three date orders
                    ' are tried on the 12 characters left. "15/03/2024 10:30" becomes
                    ' "150320241030"; year 1503 and month 15 both fail, so it is read as 15 March
                    ' 2024 at 10:30. The Len(es) test means at least one separator must have been
                    ' removed.
                    Dim anno As Integer = CInt(Mid(es, 1, 4))
                    Dim mese As Integer = CInt(Mid(es, 5, 2))
                    Dim giorno As Integer = CInt(Mid(es, 7, 2))
                    If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                        Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2))
                    End If

                    anno = CInt(Mid(es, 5, 4))
                    mese = CInt(Mid(es, 1, 2))
                    giorno = CInt(Mid(es, 3, 2))
                    If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                        Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2))
                    End If

                    anno = CInt(Mid(es, 5, 4))
                    mese = CInt(Mid(es, 3, 2))
                    giorno = CInt(Mid(es, 1, 2))
                    If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                        Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2))
                    End If

                ElseIf Len(es.Replace("/", "").Replace("-", "").Replace(".", "").Replace(" ", "").Replace(":", "")) = 14 And Len(es) > 14 Then
                    ' date and hh:mm followed by seconds or AM/PM
                    es = es.Replace("/", "").Replace("-", "").Replace(".", "").Replace(" ", "").Replace(":", "")
                    ' With 14 characters left, the last two are either AM/PM or seconds.
                    ' "2024-03-15 10:30 PM" becomes "202403151030PM" and is passed on with " PM"
                    ' after the time. "2024-03-15 10:30:45" becomes "20240315103045" and gets
                    ' ":45" appended.
                    Dim anno As Integer = CInt(Mid(es, 1, 4))
                    Dim mese As Integer = CInt(Mid(es, 5, 2))
                    Dim giorno As Integer = CInt(Mid(es, 7, 2))
                    If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                        ' UCase makes the AM/PM test case-insensitive. Without it, "pm" would be
                        ' appended as seconds and rejected by CDate.
                        If UCase(Mid(es, 13, 2)) = "PM" Or UCase(Mid(es, 13, 2)) = "AM" Then
                            Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2) & " " & Mid(es, 13, 2))
                        End If
                        Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2) & ":" & Mid(es, 13, 2))
                    End If

                    anno = CInt(Mid(es, 5, 4))
                    mese = CInt(Mid(es, 1, 2))
                    giorno = CInt(Mid(es, 3, 2))
                    If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                        If UCase(Mid(es, 13, 2)) = "PM" Or UCase(Mid(es, 13, 2)) = "AM" Then
                            Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2) & " " & Mid(es, 13, 2))
                        End If
                        Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2) & ":" & Mid(es, 13, 2))
                    End If

                    anno = CInt(Mid(es, 5, 4))
                    mese = CInt(Mid(es, 3, 2))
                    giorno = CInt(Mid(es, 1, 2))
                    If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                        If UCase(Mid(es, 13, 2)) = "PM" Or UCase(Mid(es, 13, 2)) = "AM" Then
                            Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2) & " " & Mid(es, 13, 2))
                        End If
                        Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2) & ":" & Mid(es, 13, 2))
                    End If

                ElseIf Len(es.Replace("/", "").Replace("-", "").Replace(".", "").Replace(" ", "").Replace(":", "")) = 16 And Len(es) > 16 Then
                    ' date and hh:mm:ss followed by AM/PM
                    es = es.Replace("/", "").Replace("-", "").Replace(".", "").Replace(" ", "").Replace(":", "")
                    ' Sixteen characters means hh:mm:ss plus a two-letter suffix, as in
                    ' "2024-03-15 10:30:45 PM". The suffix is appended without any check, so CDate
                    ' must accept it as an AM/PM designator.
                    Dim anno As Integer = CInt(Mid(es, 1, 4))
                    Dim mese As Integer = CInt(Mid(es, 5, 2))
                    Dim giorno As Integer = CInt(Mid(es, 7, 2))
                    If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                        Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2) & ":" & Mid(es, 13, 2) & " " & Mid(es, 15, 2))
                    End If

                    anno = CInt(Mid(es, 5, 4))
                    mese = CInt(Mid(es, 1, 2))
                    giorno = CInt(Mid(es, 3, 2))
                    If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                        Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2) & ":" & Mid(es, 13, 2) & " " & Mid(es, 15, 2))
                    End If

                    anno = CInt(Mid(es, 5, 4))
                    mese = CInt(Mid(es, 3, 2))
                    giorno = CInt(Mid(es, 1, 2))
                    If anno > 1900 And anno < 2100 And mese > 0 And mese < 13 And giorno > 0 And giorno < 32 Then
                        Return CDate(anno & "/" & mese & "/" & giorno & " " & Mid(es, 9, 2) & ":" & Mid(es, 11, 2) & ":" & Mid(es, 13, 2) & " " & Mid(es, 15, 2))
                    End If
                End If

            Catch ex As Exception
            End Try

            ' ignore all previous conversions
            Try
                ' Converts value, not es, because the separator branches overwrite es with stripped
                ' digits. CDate follows the current culture, and any failure here yields
                ' DateTime.MinValue.
                Return CDate(value)
            Catch ex As Exception
                ' Reached when even the culture-dependent CDate fails, as it does for text such as
                ' "abc".
                Return DateTime.MinValue
            End Try

        Catch ex As Exception
            ' Catches what the inner handlers do not cover, such as a ToString call that throws.
            Return DateTime.MinValue
        End Try

    End Function

#End Region

#End Region

End Module
End Namespace
