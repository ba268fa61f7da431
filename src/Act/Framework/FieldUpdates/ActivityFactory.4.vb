Imports Crypto.Utilities
Imports ListView4Act

Namespace Act.Framework.FieldUpdates
Partial Module ActivityFactory

    ''' <summary>
    ''' Builds one opportunity from imported values and returns it. Most steps are wrapped in their
    ''' own Try, so a failure falls back to a default or is skipped rather than stopping the import.
    ''' Arguments typed Object are expected to hold Strings. The product arguments are expected to
    ''' hold Object() arrays indexed in step with each other and with stages. Returns Nothing when
    ''' no Add call succeeded or when an error escapes the inner handlers.
    ''' </summary>
    Public Function CreateOpportunity(ByVal Contacts As Object, _
                                   ByVal Groups As Object, _
                                   ByVal Companies As Object, _
                                   ByVal sName As Object, _
                                   ByVal nPercentComplete As Integer, _
                                   ByVal sucessProbabilityName As Object, _
                                   ByVal OpenDate As Date, _
                                   ByVal ExpectedCloseDate As Date, _
                                   ByVal ActualCloseDate As Date, _
                                   ByVal bPrivate As Boolean, _
                                   ByVal stageName As Object, _
                                   ByVal statusName As Object, _
                                   ByVal dRevenue As Double, _
                                   ByVal sProduct As Object, _
                                   ByVal sProductDescription As Object, _
                                   ByVal sActivePrice As Object, _
                                   ByVal sQuantity As Object, _
                                   ByVal sBasePrice As Object, _
                                   ByVal sTotalPrice As Object, _
                                   ByVal stages As System.Collections.Generic.List(Of System.Collections.Specialized.NameValueCollection), _
                                   ByVal sUserName As Object, _
                                   ByVal sCustomTextBoxLabel As Object, _
                                   ByVal sCustomText As Object, _
                                   ByVal sCustomLongText As Object, _
                                   ByVal sCustomContact As Object, _
                                   ByVal sCustomLookup As Object, _
                                   ByVal sDescription As Object, _
                                   ByVal sCustomValue As Object, _
                                   ByVal sCustomSource As Object, _
                                   ByVal sGuage As Object, _
                                   ByVal sCurrency As Object, _
                                   ByVal sReferredBy As Object, _
                                   ByVal sOpportunityNumber As Object) As Act.Framework.Opportunities.Opportunity
        ' Every step below runs inside this Try. Errors that the inner handlers do not catch, such
        ' as a stageName or statusName that is not a String, or a default stage that cannot be
        ' read, end the function here with Nothing. The creation block further down has its own
        ' message-box handler, and that handler does not return. An error there lets the rest of
        ' the function keep running on whatever newOpp holds.
        Try

            ' newOpp is the value the function returns. Only the nine Add calls below assign it.
            ' If all of them throw, it stays Nothing, and every later call on it throws and is
            ' swallowed by its own Try.
            Dim newOpp As Act.Framework.Opportunities.Opportunity = Nothing
            ' One read of the active processes serves both the name search below and the default
            ' stage, which is element 0 of this same array. The order of this array decides which
            ' match wins when more than one process or stage shares a name.
            Dim cProcesses() As Act.Framework.Opportunities.Process = CurrentFramework.StageManager.ActiveProcesses
            ' Stays Nothing until a process and stage name match, or until the default step.
            ' Whatever it holds after that step is the stage that every Add call receives,
            ' including the short Add.
            Dim cStage As Act.Framework.Opportunities.Stage = Nothing
            Dim iPCount As Integer
            Dim iSCount As Integer
            ' Every path of the status Try below assigns it, Catch included. So it holds Open,
            ' ClosedWon, ClosedLost or Inactive before any Add call reads it.
            Dim sStatus As Act.Framework.Opportunities.OpportunityStatus
            ' Holds the named user or the current user. It is passed to the long Add calls, used
            ' for both IDs on the note, and passed to method 8594 near the end.
            Dim user As Act.Framework.Users.User
            ' Declared without a size. It becomes a zero-length array before the creation block,
            ' and that empty array is what the second round of Add calls receives.
            Dim productInfoList() As Act.Framework.Opportunities.OpportunityProductInfo

            ' stageName is matched against process names and statusName against the stages of that
            ' process. With both given, every matching process is scanned and the last matching
            ' stage wins.
            If stageName IsNot Nothing And statusName IsNot Nothing Then
                ' Both values are cast to String here with no Try around them. A stageName or
                ' statusName that is not a String therefore throws, and the whole function returns
                ' Nothing.
                If DirectCast(stageName, String) <> "" And DirectCast(statusName, String) <> "" Then
                    ' Both sides are compared after ToUpper, so a stageName of sales matches a
                    ' process called Sales. If stageName names no process, cStage stays Nothing
                    ' and the first stage of the first process is used later, even when statusName
                    ' matches a stage in some other process.
                    For iPCount = 0 To cProcesses.Length - 1
                        If cProcesses(iPCount).Name.ToUpper = DirectCast(stageName, String).ToUpper Then
                            For iSCount = 0 To cProcesses(iPCount).Stages.Length - 1
                                ' Only the stages of a process whose name matched are searched. A
                                ' stage with the right name in a different process is not
                                ' considered in this branch.
                                If cProcesses(iPCount).Stages(iSCount).Name.ToUpper = DirectCast(statusName, String).ToUpper Then

                                    cStage = cProcesses(iPCount).Stages(iSCount)

                                End If
                            Next
                        End If
                    Next
                ElseIf DirectCast(statusName, String) <> "" Then
                    ' Reached when statusName is non-empty and stageName is empty, because the
                    ' first test needs both to be non-empty. Processes are searched in array
                    ' order. Example: if the first and third processes both have a stage named
                    ' Lead, the first process's stage is taken.
                    For iPCount = 0 To cProcesses.Length - 1
                        For iSCount = 0 To cProcesses(iPCount).Stages.Length - 1
                            If cProcesses(iPCount).Stages(iSCount).Name.ToUpper = DirectCast(statusName, String).ToUpper Then
                                cStage = cProcesses(iPCount).Stages(iSCount)
                                ' This Exit For leaves only the stage loop. The check right after
                                ' it then leaves the process loop, and that is how the first match
                                ' across all processes is kept.
                                Exit For
                            End If
                        Next
                        If cStage IsNot Nothing Then
                            Exit For
                        End If
                    Next
                End If
            ElseIf statusName IsNot Nothing Then
                ' Reached when stageName is Nothing but statusName is not. There is no
                ' empty-string check here and no Exit For. An empty statusName can only match a
                ' stage whose name is empty. When two processes each hold a matching stage, the
                ' later process's stage is taken. A statusName that is not a String makes
                ' DirectCast throw, and the function returns Nothing.
                For iPCount = 0 To cProcesses.Length - 1
                    For iSCount = 0 To cProcesses(iPCount).Stages.Length - 1
                        If cProcesses(iPCount).Stages(iSCount).Name.ToUpper = DirectCast(statusName, String).ToUpper Then
                            cStage = cProcesses(iPCount).Stages(iSCount)
                        End If
                    Next
                Next
            End If

            ' Any date before 1970, including an unset Date whose year is 1, counts as missing. A
            ' missing expected close becomes today plus 30 days.
            Try
                ' The formatted string is thrown away; only the Year test decides the value.
                ' Example: a value in the year 1965 is replaced, while one in 1975 is kept
                ' unchanged. The Catch applies the same replacement as the Year test.
                ExpectedCloseDate.ToString("dd/MM/yyyy")
                If ExpectedCloseDate.Year < 1970 Then
                    ExpectedCloseDate = Now.Date.AddDays(30)
                End If
            Catch ex As Exception
                ExpectedCloseDate = Now.Date.AddDays(30)
            End Try

            Try
                ' Unlike the expected close and open dates, a missing actual close gets no
                ' substitute date computed for it; it is cleared instead.
                ActualCloseDate.ToString("dd/MM/yyyy")
                If ActualCloseDate.Year < 1970 Then
                    ' Setting a Date to Nothing gives Date.MinValue (year 1). The Add calls below
                    ' then send Date.MaxValue for it.
                    ActualCloseDate = Nothing
                End If
            Catch ex As Exception
                ActualCloseDate = Nothing
            End Try

            Try
                ' A missing open date becomes today's date with no time part. Every long Add
                ' receives this variable twice, as the open date and as the last argument. It is
                ' also written again near the end.
                OpenDate.ToString("dd/MM/yyyy")
                If OpenDate.Year < 1970 Then
                    OpenDate = Now.Date
                End If
            Catch ex As Exception
                OpenDate = Now.Date
            End Try

            Try
                ' The string result is discarded, and the Boolean keeps the value it was passed
                ' with.
                bPrivate.ToString()
            Catch ex As Exception
                bPrivate = False
            End Try

            ' DirectCast throws for a non-String value, and ToString throws on Nothing. Either way
            ' the name falls back to resource 6630.
            Try
                DirectCast(sName, String).ToString()
            Catch ex As Exception
                ' After this fallback sName holds a String. The later DirectCast(sName, String)
                ' calls for splitting, trimming and the error message then have a String to work
                ' on.
                sName = CryptoHelper.DecryptResourceString(6630)
            End Try

            ' A missing probability name takes the resource 6664 text. The status is then found by
            ' substring tests in this order, first match wins. Unmatched or non-String input gives
            ' Open.
            If sucessProbabilityName Is Nothing Then
                ' Only Nothing is replaced here. An empty string is kept and goes through the
                ' substring tests below unchanged.
                sucessProbabilityName = CryptoHelper.DecryptResourceString(6664)
            End If

            Try
                ' The tests run in a fixed order. A name containing both the 6688 text and the
                ' 6698 text becomes ClosedWon, because the earlier test matches first. The 6698
                ' and 6710 texts are joined with Or, so either one on its own gives ClosedLost.
                If IsInStr(DirectCast(sucessProbabilityName, String), CryptoHelper.DecryptResourceString(6676)) Then
                    sStatus = Act.Framework.Opportunities.OpportunityStatus.Open
                ElseIf IsInStr(DirectCast(sucessProbabilityName, String), CryptoHelper.DecryptResourceString(6688)) Then
                    sStatus = Act.Framework.Opportunities.OpportunityStatus.ClosedWon
                ElseIf IsInStr(DirectCast(sucessProbabilityName, String), CryptoHelper.DecryptResourceString(6698)) Or _
                    IsInStr(DirectCast(sucessProbabilityName, String), CryptoHelper.DecryptResourceString(6710)) Then
                    sStatus = Act.Framework.Opportunities.OpportunityStatus.ClosedLost
                ElseIf IsInStr(DirectCast(sucessProbabilityName, String), CryptoHelper.DecryptResourceString(6726)) Then
                    sStatus = Act.Framework.Opportunities.OpportunityStatus.Inactive
                Else
                    sStatus = Act.Framework.Opportunities.OpportunityStatus.Open
                End If
            Catch ex As Exception
                sStatus = Act.Framework.Opportunities.OpportunityStatus.Open
            End Try

            ' An unknown user name, or a GetUser that throws, falls back to the current user.
            user = Nothing
            Try
                ' A sUserName that is not a String makes DirectCast throw, and the Catch then
                ' gives the current user. GetUser is called once, and its result is checked for
                ' Nothing before the fallback is used.
                user = CurrentFramework.Users.GetUser(DirectCast(sUserName, String))
                If user Is Nothing Then
                    user = CurrentFramework.CurrentUser
                End If
            Catch ex As Exception
                user = CurrentFramework.CurrentUser
            End Try

            ' With no stage matched, the first stage of the first active process is used. An empty
            ' process list throws here, and the function returns Nothing.
            If cStage Is Nothing Then
                ' A first process that has no stages throws the same way. Which process counts as
                ' index 0 depends on the order of the ActiveProcesses array read at the start.
                cStage = cProcesses(0).Stages(0)
            End If

            ' These defaults make every later DirectCast(...).Length and concatenation work on ""
            ' instead of Nothing. After this block the IsNot Nothing checks below are always true.
            If sCustomText Is Nothing Then sCustomText = ""

            If sCustomLongText Is Nothing Then sCustomLongText = ""

            If sCustomContact Is Nothing Then sCustomContact = ""

            If sCustomLookup Is Nothing Then sCustomLookup = ""

            If sDescription Is Nothing Then sDescription = ""

            If sCustomValue Is Nothing Then sCustomValue = ""

            If sCustomSource Is Nothing Then sCustomSource = ""

            If sGuage Is Nothing Then sGuage = ""

            If sCustomTextBoxLabel Is Nothing Then sCustomTextBoxLabel = ""

            ' sCurrency, sReferredBy and sOpportunityNumber go into Add as they are, without
            ' ConvertValue. After these defaults, any of them that was not supplied reaches Add as
            ' an empty string rather than Nothing.
            If sCurrency Is Nothing Then sCurrency = ""

            If sReferredBy Is Nothing Then sReferredBy = ""

            If sOpportunityNumber Is Nothing Then sOpportunityNumber = ""

            ' An empty array, used by the second Add attempt so the record can be created without
            ' products.
            ReDim productInfoList(-1)
            ' Holds the part of a long name that is moved out of it. This text, with
            ' sCustomTextBoxLabel appended, is the description for every long Add. It decides
            ' whether the short path adds a note, and it is written again through property 8576
            ' near the end. It stays empty when the name is 65 characters or shorter.
            Dim productDescription As String = ""

            ' Names over 65 characters are split at the first resource 6740 text. The part before
            ' it stays the name; the rest, plus "<br>", starts the description. The name part is
            ' not cut again, so a separator at position 71 still leaves a 70-character name.
            If DirectCast(sName, String).Length > 65 Then

                Try

                    ' Only the first occurrence of the separator is used. Any later separators
                    ' stay inside the description text.
                    If IsInStr(DirectCast(sName, String), CryptoHelper.DecryptResourceString(6740)) Then
                        ' Worked example: an 80-character name whose separator starts at position
                        ' 40. InStr gives 40, so the description runs from position 41 to the end,
                        ' 40 characters before <br> is added. The name becomes characters 1 to 39,
                        ' and the first separator character belongs to neither part. Mid stops at
                        ' the end of the string, so passing the full length is enough.
                        productDescription = Mid(DirectCast(sName, String), InStr(DirectCast(sName, String), CryptoHelper.DecryptResourceString(6740)) + 1, Len(DirectCast(sName, String))) & "<br>"
                        ' A separator at position 1 gives Mid a length of 0. The name then becomes
                        ' empty, and the whole rest of the text moves into the description.
                        sName = Mid(DirectCast(sName, String), 1, InStr(DirectCast(sName, String), CryptoHelper.DecryptResourceString(6740)) - 1)
                    ElseIf IsInStr(DirectCast(sName, String), "<zx") Then
                        ' The same split at the first <zx, tried only when the resource 6740 text
                        ' is absent. The description starts one character later, so it begins with
                        ' zx and the opening < is dropped. A <zx at position 70 leaves a
                        ' 69-character name.
                        productDescription = Mid(DirectCast(sName, String), InStr(DirectCast(sName, String), "<zx") + 1, Len(DirectCast(sName, String))) & "<br>"
                        sName = Mid(DirectCast(sName, String), 1, InStr(DirectCast(sName, String), "<zx") - 1)
                    Else
                        ' With neither separator, the name is cut at a fixed length and no <br> is
                        ' appended. Example: a 90-character name keeps characters 1 to 65, and
                        ' characters 66 to 90 become a 25-character description.
                        productDescription = Mid(DirectCast(sName, String), 66)
                        sName = Mid(DirectCast(sName, String), 1, 65)
                    End If

                Catch ex As Exception
                    ' If splitting throws, the name is cut at 65 minus the position of the
                    ' resource 3878 text in the cleaned first 65 characters. Found at position 5,
                    ' 60 characters are kept. Not found, InStr gives 0 and 65 are kept.
                    Dim sTestString As String = CleanText(Mid(DirectCast(sName, String), 1, 65))
                    sName = Mid(DirectCast(sName, String), 1, 65 - InStr(sTestString, CryptoHelper.DecryptResourceString(3878)))
                End Try
            End If

            ' Drops one trailing resource 6740 character. On an empty name, Mid with start 0
            ' throws, and the name is left as is.
            Try
                If Mid(DirectCast(sName, String), Len(DirectCast(sName, String)), 1) = CryptoHelper.DecryptResourceString(6740) Then
                    ' The check is made once, so only one trailing character is removed. A name
                    ' ending in two of these characters keeps one of them.
                    sName = Mid(DirectCast(sName, String), 1, Len(DirectCast(sName, String)) - 1)
                End If
            Catch ex As Exception

            End Try

            ' Each text value is cut to the length GetFieldLength reports for its field; a field
            ' limit of 50 turns an 80-character value into its first 50. A length of 0 or less
            ' applies no limit, and a lookup failure leaves the value unchanged. The blocks below
            ' follow the same rule.
            If sCustomText IsNot Nothing Then
                Try
                    ' The field name from resource 6746 is the same one used for this value's
                    ' descriptor further down, so the length limit and the type conversion refer
                    ' to one field. sName and sCustomTextBoxLabel get no field-length check of
                    ' this kind.
                    Dim iLen As Integer = GetFieldLength(CryptoHelper.DecryptResourceString(6746), RecordContext.Opportunity)
                    If DirectCast(sCustomText, String).Length > iLen And iLen > 0 Then
                        sCustomText = Mid(DirectCast(sCustomText, String), 1, iLen)
                    End If
                Catch ex As Exception
                End Try
            End If

            If sCustomLongText IsNot Nothing Then
                Try
                    ' Field 6788 pairs with descriptor lookup 6788 below. Fields 6830, 6872, 6914,
                    ' 6956, 6998 and 7040 in the following blocks pair the same way, each matching
                    ' the descriptor used for its ConvertValue call.
                    Dim iLen As Integer = GetFieldLength(CryptoHelper.DecryptResourceString(6788), RecordContext.Opportunity)
                    If DirectCast(sCustomLongText, String).Length > iLen And iLen > 0 Then
                        sCustomLongText = Mid(DirectCast(sCustomLongText, String), 1, iLen)
                    End If
                Catch ex As Exception
                End Try
            End If

            If sCustomContact IsNot Nothing Then
                Try
                    Dim iLen As Integer = GetFieldLength(CryptoHelper.DecryptResourceString(6830), RecordContext.Opportunity)
                    If DirectCast(sCustomContact, String).Length > iLen And iLen > 0 Then
                        sCustomContact = Mid(DirectCast(sCustomContact, String), 1, iLen)
                    End If
                Catch ex As Exception
                End Try
            End If

            If sCustomLookup IsNot Nothing Then
                Try
                    Dim iLen As Integer = GetFieldLength(CryptoHelper.DecryptResourceString(6872), RecordContext.Opportunity)
                    If DirectCast(sCustomLookup, String).Length > iLen And iLen > 0 Then
                        sCustomLookup = Mid(DirectCast(sCustomLookup, String), 1, iLen)
                    End If
                Catch ex As Exception
                End Try
            End If

            If sDescription IsNot Nothing Then
                Try
                    Dim iLen As Integer = GetFieldLength(CryptoHelper.DecryptResourceString(6914), RecordContext.Opportunity)
                    If DirectCast(sDescription, String).Length > iLen And iLen > 0 Then
                        sDescription = Mid(DirectCast(sDescription, String), 1, iLen)
                    End If
                Catch ex As Exception
                End Try
            End If

            If sCustomValue IsNot Nothing Then
                Try
                    Dim iLen As Integer = GetFieldLength(CryptoHelper.DecryptResourceString(6956), RecordContext.Opportunity)
                    If DirectCast(sCustomValue, String).Length > iLen And iLen > 0 Then
                        sCustomValue = Mid(DirectCast(sCustomValue, String), 1, iLen)
                    End If
                Catch ex As Exception
                End Try
            End If


            If sCustomSource IsNot Nothing Then
                Try
                    Dim iLen As Integer = GetFieldLength(CryptoHelper.DecryptResourceString(6998), RecordContext.Opportunity)
                    If DirectCast(sCustomSource, String).Length > iLen And iLen > 0 Then
                        sCustomSource = Mid(DirectCast(sCustomSource, String), 1, iLen)
                    End If
                Catch ex As Exception
                End Try
            End If


            If sGuage IsNot Nothing Then
                Try
                    Dim iLen As Integer = GetFieldLength(CryptoHelper.DecryptResourceString(7040), RecordContext.Opportunity)
                    If DirectCast(sGuage, String).Length > iLen And iLen > 0 Then
                        sGuage = Mid(DirectCast(sGuage, String), 1, iLen)
                    End If
                Catch ex As Exception
                End Try
            End If


            If sReferredBy IsNot Nothing Then
                Try
                    ' This value, like the currency and opportunity number below, has a length
                    ' limit but no descriptor, so it never passes through ConvertValue.
                    Dim iLen As Integer = GetFieldLength(CryptoHelper.DecryptResourceString(7082), RecordContext.Opportunity)
                    If DirectCast(sReferredBy, String).Length > iLen And iLen > 0 Then
                        sReferredBy = Mid(DirectCast(sReferredBy, String), 1, iLen)
                    End If
                Catch ex As Exception
                End Try
            End If


            If sCurrency IsNot Nothing Then
                Try
                    ' Resource 7108 names the field used for this limit. On the short path it is
                    ' reused, first as the property name and then as the UpdateField field name,
                    ' so one name serves the length check and both write attempts.
                    Dim iLen As Integer = GetFieldLength(CryptoHelper.DecryptResourceString(7108), RecordContext.Opportunity)
                    If DirectCast(sCurrency, String).Length > iLen And iLen > 0 Then
                        sCurrency = Mid(DirectCast(sCurrency, String), 1, iLen)
                    End If
                Catch ex As Exception
                End Try
            End If


            If sOpportunityNumber IsNot Nothing Then
                Try
                    ' Resource 7124 has the same three roles for the opportunity number: the
                    ' length check here, and both the property name and the UpdateField field on
                    ' the short path.
                    Dim iLen As Integer = GetFieldLength(CryptoHelper.DecryptResourceString(7124), RecordContext.Opportunity)
                    If DirectCast(sOpportunityNumber, String).Length > iLen And iLen > 0 Then
                        sOpportunityNumber = Mid(DirectCast(sOpportunityNumber, String), 1, iLen)
                    End If
                Catch ex As Exception
                End Try
            End If

            ' Descriptors are looked up so ConvertValue can turn each text value into its
            ' field's type before it is passed to Add.
            Try
                ' All eight descriptors come from GetFieldDescriptor with the same second argument
                ' from resource 1708 and both flags False. These calls sit inside the Try whose
                ' Catch shows the message boxes. If any lookup throws, no Add call is attempted
                ' and newOpp stays Nothing.
                Dim oCustomTextField As Object = GetFieldDescriptor(CryptoHelper.DecryptResourceString(6746), CryptoHelper.DecryptResourceString(1708), False, False)
                Dim oCustomLongTextField As Object = GetFieldDescriptor(CryptoHelper.DecryptResourceString(6788), CryptoHelper.DecryptResourceString(1708), False, False)
                Dim oCustomContactField As Object = GetFieldDescriptor(CryptoHelper.DecryptResourceString(6830), CryptoHelper.DecryptResourceString(1708), False, False)
                Dim oCustomLookupField As Object = GetFieldDescriptor(CryptoHelper.DecryptResourceString(6872), CryptoHelper.DecryptResourceString(1708), False, False)
                Dim oDescriptionField As Object = GetFieldDescriptor(CryptoHelper.DecryptResourceString(6914), CryptoHelper.DecryptResourceString(1708), False, False)
                Dim oCustomValueField As Object = GetFieldDescriptor(CryptoHelper.DecryptResourceString(6956), CryptoHelper.DecryptResourceString(1708), False, False)
                Dim oCustomSourceField As Object = GetFieldDescriptor(CryptoHelper.DecryptResourceString(6998), CryptoHelper.DecryptResourceString(1708), False, False)
                Dim oGuageField As Object = GetFieldDescriptor(CryptoHelper.DecryptResourceString(7040), CryptoHelper.DecryptResourceString(1708), False, False)

                ' Each product element is filled inside its own Try. If sProduct is not an array,
                ' productInfos stays Nothing and Add receives Nothing for products.
                Dim productInfos() As Object = Nothing
                Try
                    ' An empty sProduct array gives a zero-length productInfos, which Add receives
                    ' as an empty array rather than Nothing. A Nothing sProduct makes the Length
                    ' read throw, and productInfos then stays Nothing.
                    productInfos = New Object(DirectCast(sProduct, Array).Length - 1) {}
                    For iProduct As Integer = 0 To productInfos.Length - 1
                        Try
                            ' Each element reads index iProduct from six parallel arrays. If
                            ' sProductDescription or any price array is shorter than sProduct, the
                            ' index fails inside this element's Try, and the rest of that
                            ' element's setters are skipped.
                            productInfos(iProduct).Name = NullToString(DirectCast(sProduct, Object())(iProduct))
                            ' The property names set here are 7148 for the description, 7172 for
                            ' the quantity, 7184 for the base price, 7198 for the active price and
                            ' 7218 for the total price. The product pass uses the same names on
                            ' the objects it builds.
                            CallByName(productInfos(iProduct), CryptoHelper.DecryptResourceString(7148), CallType.Let, NullToString(DirectCast(sProductDescription, Object())(iProduct)))
                            CallByName(productInfos(iProduct), CryptoHelper.DecryptResourceString(7172), CallType.Let, NullToDecimal(DirectCast(sQuantity, Object())(iProduct)))
                            CallByName(productInfos(iProduct), CryptoHelper.DecryptResourceString(7184), CallType.Let, NullToDecimal(DirectCast(sBasePrice, Object())(iProduct)))
                            CallByName(productInfos(iProduct), CryptoHelper.DecryptResourceString(7198), CallType.Let, NullToDecimal(DirectCast(sActivePrice, Object())(iProduct)))
                            CallByName(productInfos(iProduct), CryptoHelper.DecryptResourceString(7218), CallType.Let, NullToDecimal(DirectCast(sTotalPrice, Object())(iProduct)))
                        Catch
                        End Try
                    Next
                Catch
                End Try

                ' The four Add calls differ only in the close dates. A date whose year is 1970 or
                ' earlier is sent as Date.MaxValue instead. This attempt passes the imported
                ' products.
                Try
                    ' A date in 1970 itself survives the repair above (which only checks for years
                    ' before 1970) but still counts as missing here.
                    If Not ExpectedCloseDate.Year <= 1970 Then
                        ' After the repair above, the actual close is a real date from 1971 on, a
                        ' date in 1970, or the cleared year-1 value. Only the first takes this
                        ' branch. Example: an actual close in the year 1985 is sent as given,
                        ' while a cleared one goes to the Date.MaxValue call below.
                        If Not ActualCloseDate.Year <= 1970 Then
                            ' The long Add takes, in order: name, description, bPrivate, Contacts,
                            ' stage, open date, expected close, nPercentComplete, actual close,
                            ' revenue as Decimal, currency, status, user, opportunity number,
                            ' referred-by, the eight converted custom values, products, Groups,
                            ' Companies, and the open date again. A revenue too large for Decimal,
                            ' or a label that is not a String, throws before Add runs. The retry
                            ' fails the same way, so such input reaches the short Add.
                            newOpp = CurrentFramework.Opportunities.Add(sName, productDescription & DirectCast(sCustomTextBoxLabel, String), bPrivate, Contacts, _
                                                                                 cStage, _
                                                                                 OpenDate, _
                                                                                 ExpectedCloseDate, _
                                                                                 nPercentComplete, _
                                                                                 ActualCloseDate, _
                                                                                 CDec(dRevenue), _
                                                                                 sCurrency, _
                                                                                 sStatus, _
                                                                                 user, _
                                                                                 sOpportunityNumber, _
                                                                                 sReferredBy, _
                                                                                 ConvertValue(oCustomTextField, sCustomText), _
                                                                                 ConvertValue(oCustomLongTextField, sCustomLongText), _
                                                                                 ConvertValue(oCustomContactField, sCustomContact), _
                                                                                 ConvertValue(oCustomLookupField, sCustomLookup), _
                                                                                 ConvertValue(oDescriptionField, sDescription), _
                                                                                 ConvertValue(oCustomValueField, sCustomValue), _
                                                                                 ConvertValue(oCustomSourceField, sCustomSource), _
                                                                                 ConvertValue(oGuageField, sGuage), _
                                                                                 productInfos, _
                                                                                 Groups, _
                                                                                 Companies, _
                                                                                 OpenDate)


                        Else
                            ' The expected close is a real date here, while the actual close was
                            ' cleared or fell in 1970. Only the actual close is sent as
                            ' Date.MaxValue.
                            newOpp = CurrentFramework.Opportunities.Add(sName, productDescription & DirectCast(sCustomTextBoxLabel, String), bPrivate, Contacts, _
                                                                                 cStage, _
                                                                                 OpenDate, _
                                                                                 ExpectedCloseDate, _
                                                                                 nPercentComplete, _
                                                                                 Date.MaxValue, _
                                                                                 CDec(dRevenue), _
                                                                                 sCurrency, _
                                                                                 sStatus, _
                                                                                 user, _
                                                                                 sOpportunityNumber, _
                                                                                 sReferredBy, _
                                                                                 ConvertValue(oCustomTextField, sCustomText), _
                                                                                 ConvertValue(oCustomLongTextField, sCustomLongText), _
                                                                                 ConvertValue(oCustomContactField, sCustomContact), _
                                                                                 ConvertValue(oCustomLookupField, sCustomLookup), _
                                                                                 ConvertValue(oDescriptionField, sDescription), _
                                                                                 ConvertValue(oCustomValueField, sCustomValue), _
                                                                                 ConvertValue(oCustomSourceField, sCustomSource), _
                                                                                 ConvertValue(oGuageField, sGuage), _
                                                                                 productInfos, _
                                                                                 Groups, _
                                                                                 Companies, _
                                                                                 OpenDate)


                        End If
                    Else
                        ' This outer Else runs only for an expected close in 1970, because earlier
                        ' years were already replaced with a date 30 days ahead.
                        If Not ActualCloseDate.Year <= 1970 Then
                            newOpp = CurrentFramework.Opportunities.Add(sName, productDescription & DirectCast(sCustomTextBoxLabel, String), bPrivate, Contacts, _
                                                                                 cStage, _
                                                                                 OpenDate, _
                                                                                 Date.MaxValue, _
                                                                                 nPercentComplete, _
                                                                                 ActualCloseDate, _
                                                                                 CDec(dRevenue), _
                                                                                 sCurrency, _
                                                                                 sStatus, _
                                                                                 user, _
                                                                                 sOpportunityNumber, _
                                                                                 sReferredBy, _
                                                                                 ConvertValue(oCustomTextField, sCustomText), _
                                                                                 ConvertValue(oCustomLongTextField, sCustomLongText), _
                                                                                 ConvertValue(oCustomContactField, sCustomContact), _
                                                                                 ConvertValue(oCustomLookupField, sCustomLookup), _
                                                                                 ConvertValue(oDescriptionField, sDescription), _
                                                                                 ConvertValue(oCustomValueField, sCustomValue), _
                                                                                 ConvertValue(oCustomSourceField, sCustomSource), _
                                                                                 ConvertValue(oGuageField, sGuage), _
                                                                                 productInfos, _
                                                                                 Groups, _
                                                                                 Companies, _
                                                                                 OpenDate)

                        Else
                            ' Both close dates are sent as Date.MaxValue: the expected close in
                            ' 1970 and the actual close cleared or in 1970.
                            newOpp = CurrentFramework.Opportunities.Add(sName, productDescription & DirectCast(sCustomTextBoxLabel, String), bPrivate, Contacts, _
                                                                                 cStage, _
                                                                                 OpenDate, _
                                                                                 Date.MaxValue, _
                                                                                 nPercentComplete, _
                                                                                 Date.MaxValue, _
                                                                                 CDec(dRevenue), _
                                                                                 sCurrency, _
                                                                                 sStatus, _
                                                                                 user, _
                                                                                 sOpportunityNumber, _
                                                                                 sReferredBy, _
                                                                                 ConvertValue(oCustomTextField, sCustomText), _
                                                                                 ConvertValue(oCustomLongTextField, sCustomLongText), _
                                                                                 ConvertValue(oCustomContactField, sCustomContact), _
                                                                                 ConvertValue(oCustomLookupField, sCustomLookup), _
                                                                                 ConvertValue(oDescriptionField, sDescription), _
                                                                                 ConvertValue(oCustomValueField, sCustomValue), _
                                                                                 ConvertValue(oCustomSourceField, sCustomSource), _
                                                                                 ConvertValue(oGuageField, sGuage), _
                                                                                 productInfos, _
                                                                                 Groups, _
                                                                                 Companies, _
                                                                                 OpenDate)
                        End If
                    End If
                Catch ex1 As Exception

                    ' Second attempt: same four date cases, but with the empty productInfoList, so
                    ' the record is created without products. Those are then added in the product
                    ' pass below.
                    Try
                        If Not ExpectedCloseDate.Year <= 1970 Then
                            If Not ActualCloseDate.Year <= 1970 Then
                                ' Same argument order as the first attempt; only the products
                                ' argument changes, from productInfos to the zero-length
                                ' productInfoList. If the first attempt failed because of the
                                ' products, this call can succeed. The product pass after the
                                ' creation block then adds products when the record reports a
                                ' count of 0.
                                newOpp = CurrentFramework.Opportunities.Add(sName, productDescription & DirectCast(sCustomTextBoxLabel, String), bPrivate, Contacts, _
                                                                                     cStage, _
                                                                                     OpenDate, _
                                                                                     ExpectedCloseDate, _
                                                                                     nPercentComplete, _
                                                                                     ActualCloseDate, _
                                                                                     CDec(dRevenue), _
                                                                                     sCurrency, _
                                                                                     sStatus, _
                                                                                     user, _
                                                                                     sOpportunityNumber, _
                                                                                     sReferredBy, _
                                                                                     ConvertValue(oCustomTextField, sCustomText), _
                                                                                     ConvertValue(oCustomLongTextField, sCustomLongText), _
                                                                                     ConvertValue(oCustomContactField, sCustomContact), _
                                                                                     ConvertValue(oCustomLookupField, sCustomLookup), _
                                                                                     ConvertValue(oDescriptionField, sDescription), _
                                                                                     ConvertValue(oCustomValueField, sCustomValue), _
                                                                                     ConvertValue(oCustomSourceField, sCustomSource), _
                                                                                     ConvertValue(oGuageField, sGuage), _
                                                                                     productInfoList, _
                                                                                     Groups, _
                                                                                     Companies, _
                                                                                     OpenDate)


                            Else
                                newOpp = CurrentFramework.Opportunities.Add(sName, productDescription & DirectCast(sCustomTextBoxLabel, String), bPrivate, Contacts, _
                                                                                     cStage, _
                                                                                     OpenDate, _
                                                                                     ExpectedCloseDate, _
                                                                                     nPercentComplete, _
                                                                                     Date.MaxValue, _
                                                                                     CDec(dRevenue), _
                                                                                     sCurrency, _
                                                                                     sStatus, _
                                                                                     user, _
                                                                                     sOpportunityNumber, _
                                                                                     sReferredBy, _
                                                                                     ConvertValue(oCustomTextField, sCustomText), _
                                                                                     ConvertValue(oCustomLongTextField, sCustomLongText), _
                                                                                     ConvertValue(oCustomContactField, sCustomContact), _
                                                                                     ConvertValue(oCustomLookupField, sCustomLookup), _
                                                                                     ConvertValue(oDescriptionField, sDescription), _
                                                                                     ConvertValue(oCustomValueField, sCustomValue), _
                                                                                     ConvertValue(oCustomSourceField, sCustomSource), _
                                                                                     ConvertValue(oGuageField, sGuage), _
                                                                                     productInfoList, _
                                                                                     Groups, _
                                                                                     Companies, _
                                                                                     OpenDate)

                            End If
                        Else
                            If Not ActualCloseDate.Year <= 1970 Then
                                ' As in the first attempt, this branch is reached only for an
                                ' expected close in 1970.
                                newOpp = CurrentFramework.Opportunities.Add(sName, productDescription & DirectCast(sCustomTextBoxLabel, String), bPrivate, Contacts, _
                                                                                     cStage, _
                                                                                     OpenDate, _
                                                                                     Date.MaxValue, _
                                                                                     nPercentComplete, _
                                                                                     ActualCloseDate, _
                                                                                     CDec(dRevenue), _
                                                                                     sCurrency, _
                                                                                     sStatus, _
                                                                                     user, _
                                                                                     sOpportunityNumber, _
                                                                                     sReferredBy, _
                                                                                     ConvertValue(oCustomTextField, sCustomText), _
                                                                                     ConvertValue(oCustomLongTextField, sCustomLongText), _
                                                                                     ConvertValue(oCustomContactField, sCustomContact), _
                                                                                     ConvertValue(oCustomLookupField, sCustomLookup), _
                                                                                     ConvertValue(oDescriptionField, sDescription), _
                                                                                     ConvertValue(oCustomValueField, sCustomValue), _
                                                                                     ConvertValue(oCustomSourceField, sCustomSource), _
                                                                                     ConvertValue(oGuageField, sGuage), _
                                                                                     productInfoList, _
                                                                                     Groups, _
                                                                                     Companies, _
                                                                                     OpenDate)

                            Else
                                newOpp = CurrentFramework.Opportunities.Add(sName, productDescription & DirectCast(sCustomTextBoxLabel, String), bPrivate, Contacts, _
                                                                                     cStage, _
                                                                                     OpenDate, _
                                                                                     Date.MaxValue, _
                                                                                     nPercentComplete, _
                                                                                     Date.MaxValue, _
                                                                                     CDec(dRevenue), _
                                                                                     sCurrency, _
                                                                                     sStatus, _
                                                                                     user, _
                                                                                     sOpportunityNumber, _
                                                                                     sReferredBy, _
                                                                                     ConvertValue(oCustomTextField, sCustomText), _
                                                                                     ConvertValue(oCustomLongTextField, sCustomLongText), _
                                                                                     ConvertValue(oCustomContactField, sCustomContact), _
                                                                                     ConvertValue(oCustomLookupField, sCustomLookup), _
                                                                                     ConvertValue(oDescriptionField, sDescription), _
                                                                                     ConvertValue(oCustomValueField, sCustomValue), _
                                                                                     ConvertValue(oCustomSourceField, sCustomSource), _
                                                                                     ConvertValue(oGuageField, sGuage), _
                                                                                     productInfoList, _
                                                                                     Groups, _
                                                                                     Companies, _
                                                                                     OpenDate)

                            End If
                        End If
                    Catch ex2 As Exception

                        ' Last attempt: the short Add takes only name, status, stage, expected
                        ' close date and privacy. Everything else is set one property at a time
                        ' below. If this Add throws too, the outer handler shows the error and
                        ' newOpp stays Nothing.
                        newOpp = CurrentFramework.Opportunities.Add(sName, sStatus, cStage, ExpectedCloseDate, bPrivate)

                        Try
                            ' Links are first set late-bound as a property. If that fails, the IDs
                            ' are collected and passed to method 7276 with an empty second Guid
                            ' array. The fallback needs Contacts to be a ContactList.
                            CObj(newOpp).Contacts = Contacts
                        Catch
                            Try
                                ' A Nothing Contacts makes the Count read throw, the empty Catch
                                ' swallows that, and the record is left with no linked contacts.
                                ' The list is cast twice, to DataList(Of IData) for Count and to
                                ' ContactList for indexing, and both casts must succeed before any
                                ' ID is collected.
                                Dim contactIds As New System.Collections.Generic.List(Of Guid)
                                For iContact As Integer = 0 To DirectCast(Contacts, Act.[Shared].Collections.DataList(Of Act.[Shared].Collections.IData)).Count - 1
                                    contactIds.Add(DirectCast(Contacts, Act.Framework.Contacts.ContactList)(iContact).ID)
                                Next
                                CallByName(newOpp, CryptoHelper.DecryptResourceString(7276), CallType.Method, contactIds.ToArray(), New Guid() {})
                            Catch
                            End Try
                        End Try

                        ' Same two-step linking as contacts: method 7308 with the list, then
                        ' method 7356 with the company IDs. The fallback needs a CompanyList.
                        Try
                            CallByName(newOpp, CryptoHelper.DecryptResourceString(7308), CallType.Method, Companies)
                        Catch
                            Try
                                Dim companyIds As New System.Collections.Generic.List(Of Guid)
                                ' A Companies value that is Nothing or not a CompanyList ends this
                                ' fallback at the first cast or Count read. The record then keeps
                                ' no company links, and no error is reported.
                                For iCompany As Integer = 0 To DirectCast(Companies, Act.[Shared].Collections.DataList(Of Act.[Shared].Collections.IData)).Count - 1
                                    companyIds.Add(DirectCast(Companies, Act.Framework.Companies.CompanyList)(iCompany).ID)
                                Next
                                CallByName(newOpp, CryptoHelper.DecryptResourceString(7356), CallType.Method, companyIds.ToArray(), New Guid() {})
                            Catch
                            End Try
                        End Try

                        ' Same two-step linking for groups: method 7390 with the list, then method
                        ' 7432 with the IDs. The fallback needs a GroupList.
                        Try
                            CallByName(newOpp, CryptoHelper.DecryptResourceString(7390), CallType.Method, Groups)
                        Catch
                            Try
                                Dim groupIds As New System.Collections.Generic.List(Of Guid)
                                ' The groups fallback fails the same way when Groups is Nothing or
                                ' not a GroupList. The error is swallowed and no groups are
                                ' linked.
                                For iGroup As Integer = 0 To DirectCast(Groups, Act.[Shared].Collections.DataList(Of Act.[Shared].Collections.IData)).Count - 1
                                    groupIds.Add(DirectCast(Groups, Act.Framework.Groups.GroupList)(iGroup).ID)
                                Next
                                CallByName(newOpp, CryptoHelper.DecryptResourceString(7432), CallType.Method, groupIds.ToArray(), New Guid() {})
                            Catch
                            End Try
                        End Try

                        ' A note is added only when the description plus label text is non-empty
                        ' after trimming. The note type is the last one named by resource 7460, or
                        ' Nothing if none matches. user must not be Nothing here, because user.ID
                        ' is read unguarded.
                        If NullToString(productDescription.Trim() & DirectCast(sCustomTextBoxLabel, String).Trim()).Trim().Length > 0 Then
                            Dim noteType As Act.Framework.Notes.NoteType = Nothing
                            ' Note type names are compared exactly, with case mattering. Unlike
                            ' the stage search, no ToUpper is applied.
                            Dim noteTypes() As Act.Framework.Notes.NoteType = CurrentFramework.Notes.GetNoteTypes()
                            For iNote As Integer = 0 To noteTypes.Length - 1
                                If noteTypes(iNote).Name = CryptoHelper.DecryptResourceString(7460) Then
                                    noteType = noteTypes(iNote)
                                End If
                            Next
                            ' Method 4114 on the notes collection receives the note type, the
                            ' description text, the current time, bPrivate, the three link lists,
                            ' the opportunity record that property 4048 returns for newOpp,
                            ' Nothing, and the user ID twice. The product pass uses the same 4048
                            ' lookup when it links a new product. This call has no Try, so a
                            ' failure skips the property writes and the save that follow.
                            Dim oNote As Act.Framework.Notes.Note = DirectCast(CallByName(CurrentFramework.Notes, CryptoHelper.DecryptResourceString(4114), CallType.Method, _
                                                                                           noteType, _
                                                                                           productDescription & DirectCast(sCustomTextBoxLabel, String), _
                                                                                           Now, _
                                                                                           bPrivate, _
                                                                                           Contacts, _
                                                                                           Groups, _
                                                                                           Companies, _
                                                                                           CallByName(CurrentFramework.Opportunities, CryptoHelper.DecryptResourceString(4048), CallType.Get, newOpp), _
                                                                                           Nothing, _
                                                                                           user.ID, _
                                                                                           user.ID), Act.Framework.Notes.Note)
                        End If

                        ' The short Add takes none of these values, so they are set afterwards by
                        ' property name. These three calls have no Try, so a failure goes to the
                        ' outer handler.
                        CallByName(newOpp, CryptoHelper.DecryptResourceString(7472), CallType.Let, OpenDate)
                        ' nPercentComplete is written as given, with no range check in this
                        ' method, so a value such as 150 is passed on unchanged. These writes run
                        ' only on the short path; the long Add calls receive the same values as
                        ' arguments.
                        CallByName(newOpp, CryptoHelper.DecryptResourceString(7492), CallType.Let, nPercentComplete)
                        ' CDec throws for a revenue too large for Decimal. There is no Try here,
                        ' so that error skips every later field write and the save in this block
                        ' and goes to the message-box handler.
                        CallByName(newOpp, CryptoHelper.DecryptResourceString(7518), CallType.Let, CDec(dRevenue))

                        ' Currency and opportunity number are tried as a property first. Then they
                        ' are tried through UpdateField with the same field name.
                        Try
                            CallByName(newOpp, CryptoHelper.DecryptResourceString(7108), CallType.Let, sCurrency)
                        Catch
                            Try
                                UpdateField(newOpp, CryptoHelper.DecryptResourceString(7108), sCurrency, False, False, False)
                            Catch
                            End Try
                        End Try

                        Try
                            CallByName(newOpp, CryptoHelper.DecryptResourceString(7124), CallType.Let, sOpportunityNumber)
                        Catch
                            Try
                                UpdateField(newOpp, CryptoHelper.DecryptResourceString(7124), sOpportunityNumber, False, False, False)
                            Catch
                            End Try
                        End Try

                        ' Referred-by is set through property 7546. The fallback writes field
                        ' 7082, the same field whose length limited the value above.
                        Try
                            CallByName(newOpp, CryptoHelper.DecryptResourceString(7546), CallType.Let, sReferredBy)
                        Catch
                            Try
                                UpdateField(newOpp, CryptoHelper.DecryptResourceString(7082), sReferredBy, False, False, False)
                            Catch
                            End Try
                        End Try

                        Try
                            ' The custom values are written through property names 7562 to 7660.
                            ' These differ from the field names used for their length limits and
                            ' descriptors. Unlike currency, number and referred-by, they have no
                            ' UpdateField fallback, so a failing write leaves that field unset
                            ' without any message.
                            CallByName(newOpp, CryptoHelper.DecryptResourceString(7562), CallType.Let, ConvertValue(oCustomTextField, sCustomText))
                        Catch
                        End Try

                        Try
                            CallByName(newOpp, CryptoHelper.DecryptResourceString(7576), CallType.Let, ConvertValue(oCustomLongTextField, sCustomLongText))
                        Catch
                        End Try

                        Try
                            CallByName(newOpp, CryptoHelper.DecryptResourceString(7590), CallType.Let, ConvertValue(oCustomContactField, sCustomContact))
                        Catch
                        End Try

                        Try
                            CallByName(newOpp, CryptoHelper.DecryptResourceString(7604), CallType.Let, ConvertValue(oCustomLookupField, sCustomLookup))
                        Catch
                        End Try

                        Try
                            CallByName(newOpp, CryptoHelper.DecryptResourceString(7618), CallType.Let, ConvertValue(oDescriptionField, sDescription))
                        Catch
                        End Try

                        Try
                            CallByName(newOpp, CryptoHelper.DecryptResourceString(7632), CallType.Let, ConvertValue(oCustomValueField, sCustomValue))
                        Catch
                        End Try

                        Try
                            CallByName(newOpp, CryptoHelper.DecryptResourceString(7646), CallType.Let, ConvertValue(oCustomSourceField, sCustomSource))
                        Catch
                        End Try

                        Try
                            ' This is the last field write before the save. The value was
                            ' converted with the descriptor for field 7040.
                            CallByName(newOpp, CryptoHelper.DecryptResourceString(7660), CallType.Let, ConvertValue(oGuageField, sGuage))
                        Catch
                        End Try

                        Try
                            ' Save errors are ignored here. The fields set after the outer Try are
                            ' written and the record is saved again at the end.
                            CObj(newOpp).Save()
                        Catch
                        End Try

                    End Try

                End Try

            Catch ex As Exception

                ' Lists the length of each value, so the message shows which one exceeded its
                ' field. Every value is non-Nothing by now because of the defaults above.
                MsgBox("Opportunity Error" & DirectCast(sName, String).Length & _
                       CryptoHelper.DecryptResourceString(7722) & DirectCast(sCustomText, String).Length & _
                       CryptoHelper.DecryptResourceString(7760) & DirectCast(sCustomLongText, String).Length & _
                       CryptoHelper.DecryptResourceString(7798) & DirectCast(sCustomContact, String).Length & _
                       CryptoHelper.DecryptResourceString(7836) & DirectCast(sCustomLookup, String).Length & _
                       CryptoHelper.DecryptResourceString(7874) & DirectCast(sDescription, String).Length & _
                       CryptoHelper.DecryptResourceString(7912) & DirectCast(sCustomValue, String).Length & _
                       CryptoHelper.DecryptResourceString(7950) & DirectCast(sCustomSource, String).Length & _
                       CryptoHelper.DecryptResourceString(7988) & DirectCast(sGuage, String).Length & _
                       CryptoHelper.DecryptResourceString(8026) & DirectCast(sCurrency, String).Length & _
                       CryptoHelper.DecryptResourceString(8066) & DirectCast(sOpportunityNumber, String).Length & _
                       CryptoHelper.DecryptResourceString(8114) & DirectCast(sReferredBy, String).Length)
                ' Both message boxes are modal, so the import waits for the user here. Execution
                ' then leaves the handler and carries on to the product pass. At that point newOpp
                ' is Nothing if no Add succeeded, or a record whose later writes stopped where the
                ' error was thrown.
                MsgBox(CryptoHelper.DecryptResourceString(8162) & ex.Message & CryptoHelper.DecryptResourceString(4910) & ex.StackTrace)

            End Try

            ' This product pass only runs when the opportunity reports no products. The count is
            ' read first through properties 8224 then 1580, and if that gives 0, through 8244
            ' (called with a Nothing argument) then 1498. Products added by Add are not added
            ' again.
            Try
                ' Starts at 0, so when both count reads below throw, the pass treats the record as
                ' having no products. Example: if the first read returns 3, the second read is
                ' skipped and so is the whole pass.
                Dim iProductCount As Integer = 0
                Try
                    ' Reads property 1580 of the object that property 8224 returns, and CInt
                    ' converts the result. A Nothing newOpp makes the outer CallByName throw, and
                    ' that error is swallowed here.
                    iProductCount = CInt(CallByName(CallByName(newOpp, CryptoHelper.DecryptResourceString(8224), CallType.Get), CryptoHelper.DecryptResourceString(1580), CallType.Get))
                Catch
                End Try

                Try
                    If iProductCount = 0 Then
                        iProductCount = CInt(CallByName(CallByName(newOpp, CryptoHelper.DecryptResourceString(8244), CallType.Get, New Object() {Nothing}), CryptoHelper.DecryptResourceString(1498), CallType.Get))
                    End If
                Catch
                End Try

                ' Products are added one at a time. A failure on one item is caught at the end of
                ' the loop body, so the remaining items are still tried.
                If iProductCount = 0 AndAlso sProduct IsNot Nothing Then
                    ' sProduct must be an array here. Any other value makes DirectCast throw, and
                    ' the empty Catch at the end of this pass then skips all products without any
                    ' message.
                    ReDim productInfoList(DirectCast(sProduct, Array).Length - 1)
                    ' icount indexes sProduct, and through it the description, quantity and price
                    ' arrays and the stages list, so all of them must follow sProduct's order. The
                    ' item count comes from sProduct alone.
                    For icount As Integer = 0 To DirectCast(sProduct, Array).Length - 1

                        Try
                            ' Default product name is the resource 8270 text followed by the
                            ' index, so item 2 becomes that text plus "2". It is kept when the
                            ' imported name is empty or not a String.
                            Dim sReturn As String = CryptoHelper.DecryptResourceString(8270) & icount
                            Dim sDescription2 As String = ""
                            ' Assigning Nothing to a Decimal gives 0. Any quantity or price that
                            ' is missing, not a String, or not parseable by CDec under the current
                            ' culture is sent as 0.
                            Dim decQuantityValue As Decimal
                            decQuantityValue = Nothing

                            Dim decBasePriceValue As Decimal
                            decBasePriceValue = Nothing

                            Dim decActivePriceValue As Decimal
                            decActivePriceValue = Nothing

                            Dim decTotalPriceValue As Decimal
                            decTotalPriceValue = Nothing

                            Try
                                ' A Nothing element gives DirectCast a Nothing result, and reading
                                ' Length on it throws, so it also keeps the default name. Example:
                                ' elements "Widget", "" and Nothing at indexes 0 to 2 give Widget,
                                ' then the default text plus 1, then the default text plus 2.
                                If DirectCast(DirectCast(sProduct, Object())(icount), String).Length <> 0 Then
                                    sReturn = DirectCast(DirectCast(sProduct, Object())(icount), String)
                                End If
                            Catch
                                sReturn = CryptoHelper.DecryptResourceString(8270) & icount
                            End Try

                            Try
                                ' A Nothing element is cast without throwing, so sDescription2 can
                                ' be Nothing rather than "". Only a Nothing array, a short array
                                ' or a non-String element reaches the Catch.
                                sDescription2 = DirectCast(DirectCast(sProductDescription, Object())(icount), String)
                            Catch
                                sDescription2 = ""
                            End Try

                            Try
                                ' Here an element is cast to String before CDec, whereas
                                ' productInfos used NullToDecimal on the raw element. A number
                                ' stored as a boxed Decimal therefore fails the cast and becomes 0
                                ' in this pass. A string "3" becomes 3.
                                decQuantityValue = CDec(DirectCast(DirectCast(sQuantity, Object())(icount), String))
                            Catch
                                decQuantityValue = Nothing
                            End Try

                            Try
                                decBasePriceValue = CDec(DirectCast(DirectCast(sBasePrice, Object())(icount), String))
                            Catch
                                decBasePriceValue = Nothing
                            End Try

                            Try
                                decActivePriceValue = CDec(DirectCast(DirectCast(sActivePrice, Object())(icount), String))
                            Catch
                                decActivePriceValue = Nothing
                            End Try

                            Try
                                decTotalPriceValue = CDec(DirectCast(DirectCast(sTotalPrice, Object())(icount), String))
                            Catch
                                decTotalPriceValue = Nothing
                            End Try

                            ' bSkip2 is set once a product has been attached. Each later strategy
                            ' checks it, so one product is never added twice by different routes.
                            Dim bSkip2 As Boolean = False

                            ' bOkay2, bOkay3 and bOkay4 are not declared in this method, so they
                            ' keep their values between products and between calls. Once a
                            ' strategy fails with the message it recognises, that strategy is
                            ' skipped for every later product in this run. Any other AddProduct
                            ' error is rethrown to the per-item handler, and that one product is
                            ' dropped.
                            If Not bOkay2 Then
                                Try
                                    ' AddProduct is called late-bound with name, description,
                                    ' quantity, base price, active price and total price, in that
                                    ' order.
                                    CObj(newOpp).AddProduct(sReturn, sDescription2, decQuantityValue, decBasePriceValue, decActivePriceValue, decTotalPriceValue)
                                    bSkip2 = True
                                Catch ex3 As Exception
                                    ' Both substrings must appear. Example: a message containing
                                    ' "Value cannot be null." and "objectEntity" sets bOkay2.
                                    ' Because bSkip2 is still False, this same product then goes
                                    ' on to the second strategy in this iteration.
                                    If IsInStr(ex3.Message, "Value cannot be null.") And IsInStr(ex3.Message, "objectEntity") Then
                                        bOkay2 = True
                                    Else
                                        Throw ex3
                                    End If
                                End Try
                            End If

                            ' Second strategy: find an existing product by the directory name from
                            ' resource 8410 and take its object from property 8450. Copy the
                            ' imported values onto it, apply the custom fields in stages(icount),
                            ' and attach it with method 8490.
                            If Not bOkay4 And Not bSkip2 Then
                                Try
                                    Dim conList As New System.Collections.Generic.List(Of Object)
                                    ' Find is called on the products collection for the
                                    ' OpportunityProduct type, with the directory name from
                                    ' resource 8410. Property 8450 of the result is the object
                                    ' that gets filled, and the third strategy reads the same
                                    ' property from its new product.
                                    Dim con As Object = CallByName(CObj(CurrentFramework).Products.Find(Of Act.Framework.Opportunities.OpportunityProduct)(CryptoHelper.DecryptResourceString(8410)), CryptoHelper.DecryptResourceString(8450), CallType.Get)

                                    con.Name = sReturn
                                    ' Base price, active price, description, quantity and total
                                    ' are set through the same property names as in productInfos.
                                    ' If any of these writes throws, the Catch below runs. The
                                    ' product then moves on to the third strategy unless the
                                    ' message switches the second one off.
                                    CallByName(con, CryptoHelper.DecryptResourceString(7184), CallType.Let, decBasePriceValue)
                                    CallByName(con, CryptoHelper.DecryptResourceString(7198), CallType.Let, decActivePriceValue)
                                    CallByName(con, CryptoHelper.DecryptResourceString(7148), CallType.Let, sDescription2)
                                    CallByName(con, CryptoHelper.DecryptResourceString(7172), CallType.Let, decQuantityValue)
                                    CallByName(con, CryptoHelper.DecryptResourceString(7218), CallType.Let, decTotalPriceValue)

                                    Try
                                        ' stages must hold one NameValueCollection per product
                                        ' index. A missing entry throws inside this Try, and the
                                        ' product is still attached, just without custom fields.
                                        For icon As Integer = 0 To stages(icount).Count - 1
                                            ' Keys(icon) and the integer indexer return the key
                                            ' and value at the same position. When one key holds
                                            ' several values, the indexer joins them with commas,
                                            ' so a key added with Red and Blue writes Red,Blue.
                                            UpdateField(con, stages(icount).Keys(icon), stages(icount)(icon), False, False, False)
                                        Next
                                    Catch

                                    End Try

                                    conList.Add(con)
                                    ' bSkip2 is set only after method 8490 returns. If attaching
                                    ' fails, the third strategy is still free to try this product.
                                    CallByName(newOpp, CryptoHelper.DecryptResourceString(8490), CallType.Method, conList.ToArray(), Nothing)
                                    bSkip2 = True
                                Catch ex5 As Exception
                                    ' Only the "Cannot find Product by the specified directory
                                    ' name." message turns this strategy off for good. Any other
                                    ' error just lets this item fall through to the third
                                    ' strategy.
                                    If IsInStr(ex5.Message, "Cannot find Product by the specified directory name.") Then
                                        bOkay4 = True
                                    End If
                                End Try
                            End If

                            ' Third strategy: create a new product and fill it. Link it to the
                            ' opportunity record found through resource 4048, then save it. bSkip2
                            ' is set only if the save succeeds.
                            If Not bOkay3 And Not bSkip2 Then
                                Try
                                    Dim con As Object = CallByName(CObj(CurrentFramework.Products).CreateNew, CryptoHelper.DecryptResourceString(8450), CallType.Get)
                                    ' Total price property 7218 is written twice, first with 0 and
                                    ' then with the imported total. When both writes succeed, the
                                    ' imported value is what remains.
                                    CallByName(con, CryptoHelper.DecryptResourceString(7218), CallType.Let, 0)
                                    con.Name = sReturn
                                    CallByName(con, CryptoHelper.DecryptResourceString(7184), CallType.Let, decBasePriceValue)
                                    CallByName(con, CryptoHelper.DecryptResourceString(7198), CallType.Let, decActivePriceValue)
                                    CallByName(con, CryptoHelper.DecryptResourceString(7148), CallType.Let, sDescription2)
                                    CallByName(con, CryptoHelper.DecryptResourceString(7172), CallType.Let, decQuantityValue)
                                    CallByName(con, CryptoHelper.DecryptResourceString(7218), CallType.Let, decTotalPriceValue)

                                    Try
                                        ' UpdateField writes each key and value pair of
                                        ' stages(icount). The outer Try only covers a missing
                                        ' stages entry or a Nothing list, either of which skips
                                        ' all custom fields for this product.
                                        For icon As Integer = 0 To stages(icount).Count - 1

                                            Try
                                                ' Each custom field here has its own Try, so one bad
                                                ' field does not stop the rest. In the second
                                                ' strategy the first failing field ends the loop for
                                                ' that product.
                                                UpdateField(con, stages(icount).Keys(icon), stages(icount)(icon), False, False, False)
                                            Catch ex6 As Exception

                                            End Try

                                        Next
                                    Catch

                                    End Try

                                    Try
                                        ' A failed link is ignored, and the save below runs either
                                        ' way.
                                        CallByName(con, CryptoHelper.DecryptResourceString(4980), CallType.Method, CallByName(CurrentFramework.Opportunities, CryptoHelper.DecryptResourceString(4048), CallType.Get, newOpp))
                                    Catch

                                    End Try

                                    Try
                                        ' Only a successful save marks the product as done. A save
                                        ' failure leaves bSkip2 False, and this is the last
                                        ' strategy, so the item gets no further attempt.
                                        con.Save()
                                        bSkip2 = True
                                    Catch

                                    End Try

                                Catch ex7 As Exception
                                    ' Only "objectEntity" is needed here, while the first strategy
                                    ' also needs "Value cannot be null.". Any other error leaves
                                    ' bOkay3 False, so the next product tries this strategy again.
                                    If IsInStr(ex7.Message, "objectEntity") Then
                                        bOkay3 = True
                                    End If
                                End Try
                            End If

                        Catch

                        End Try

                    Next
                End If

            Catch

            End Try

            ' Writes the description text again, whichever Add path ran.
            Try
                ' Property 8576 receives the same description text the long Add calls were given.
                ' A label that is not a String makes DirectCast throw, and this write is skipped.
                CallByName(newOpp, CryptoHelper.DecryptResourceString(8576), CallType.Let, productDescription & DirectCast(sCustomTextBoxLabel, String))
            Catch

            End Try

            Try
                ' Method 8594 is called with the resolved user and the framework's Features
                ' object, and any failure is ignored.
                CallByName(newOpp, CryptoHelper.DecryptResourceString(8594), CallType.Method, user, CurrentFramework.Features)
            Catch

            End Try

            ' If formatting with the resource 8618 format throws, revenue is reset to 0 before it
            ' is written.
            Try
                dRevenue.ToString(CryptoHelper.DecryptResourceString(8618))
            Catch
                dRevenue = 0
            End Try

            Try
                ' Here the Double is passed as it is, while the short path wrote CDec(dRevenue)
                ' through property 7518.
                CallByName(newOpp, CryptoHelper.DecryptResourceString(8632), CallType.Let, dRevenue)
            Catch

            End Try

            Try
                ' OpenDate was already repaired at the start. If this probe throws, the fallback
                ' here is Now, time of day included, unlike the Now.Date used earlier.
                OpenDate.ToString("dd/MM/yyyy")
            Catch
                OpenDate = Now
            End Try

            Try
                ' This property is set early-bound. On a Nothing newOpp it throws
                ' NullReferenceException, and the empty Catch swallows it.
                newOpp.OpenDate = OpenDate
            Catch

            End Try

            ' The close dates are written again here after creation. Expected close is set through
            ' property 8648 and method 8688.
            Try
                CallByName(newOpp, CryptoHelper.DecryptResourceString(8648), CallType.Let, ExpectedCloseDate)
            Catch

            End Try

            Try
                ' Method 8688 takes the expected close date and the framework's histories
                ' collection. It runs after the direct property write above.
                CallByName(newOpp, CryptoHelper.DecryptResourceString(8688), CallType.Method, ExpectedCloseDate, CurrentFramework.Histories)
            Catch

            End Try

            ' Here the repaired value is used directly. An actual close date cleared above goes in
            ' as Date.MinValue, not the Date.MaxValue sent to Add.
            Try
                newOpp.ActualCloseDate = ActualCloseDate
            Catch

            End Try

            ' Save errors are ignored, so the caller may get an opportunity whose last changes
            ' were not saved.
            Try
                CObj(newOpp).Save()
            Catch

            End Try

            ' When no Add succeeded, each call above threw on the Nothing newOpp and was
            ' swallowed. Nothing is then returned from here, not from the Catch below.
            Return newOpp

        Catch
            ' Reached for errors outside the inner handlers, such as an empty process list or a
            ' failing error message box.
            Return Nothing
        End Try

    End Function

End Module
End Namespace
