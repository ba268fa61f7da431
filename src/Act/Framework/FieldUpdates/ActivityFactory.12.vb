' Loads a value into a field's bound control on a record through late-bound calls, with layered
' fallbacks. A String that is empty or equals the GetText(3878) text (Nothing counts as empty)
' skips conversion and gets a reset load chosen by FieldType. Any other value goes through
' ConvertValue and is then loaded either directly or, for fields where both property checks match,
' through an indexed property on record. The module-level flag useLoadValueToControl is shared by
' all calls: once the indexed route fails, every later call loads directly. Load failures are
' retried according to the exception message, and whatever still fails ends as a message box or,
' with noThrow, as an exception for the caller.
Imports Act.Framework.Database

Namespace Act.Framework.FieldUpdates
Partial Friend Module ActivityFactory

#Region " LoadValueToControl "

    ''' <summary>
    ''' Writes value into the control bound to field on record, and does nothing when field is
    ''' Nothing. Converted values go into the local copy ctlValue, so the caller's value is not
    ''' reassigned here.
    ''' When noThrow is True, failures are rethrown to the caller. When it is False, they are shown
    ''' in a message box, and only if ShowErrorMessages() allows it.
    ''' </summary>
    Public Sub UpdateFieldValue(ByVal record As Object, ByVal field As Object, ByRef value As Object, Optional ByVal noThrow As Boolean = False)
        ' Holds the text of the last step reached, and is updated as the code runs. The outermost
        ' handler puts it in its message, so the message tells which stage failed.
        Dim stepMarker As String
        Dim ctlValue As Object
        Dim m As Object
        Dim contextKind As RecordContext

        If field IsNot Nothing Then
            stepMarker = ""
            ' All later work uses this copy. The ByRef argument stays as the caller passed it.
            ctlValue = value

            Try
                stepMarker = GetText(21134)
                ' Nothing becomes an empty String here, so the String test below sends it into the
                ' reset branch.
                If ctlValue Is Nothing Then ctlValue = ""
                stepMarker = GetText(21192)

                If TypeOf ctlValue Is String Then
                    stepMarker = GetText(21252)
                    ' Both comparisons run because Or does not short-circuit. This is harmless
                    ' here, since ctlValue is known to be a String.
                    If ctlValue = GetText(3878) Or ctlValue = "" Then
                        stepMarker = GetText(21330)
                        ' Each listed FieldType gets its own reset: some get a single load of ""
                        ' or Nothing, and some get three loads in a row. A FieldType not listed
                        ' gets no load at all but still reaches Exit Sub. For example, value
                        ' Nothing with FieldType 15 becomes "", matches here, loads Nothing and
                        ' returns without calling ConvertValue.
                        Select Case field.FieldType
                            Case CType(13, FieldDataType)
                                stepMarker = GetText(21394)
                                ' The three loads run in a fixed order (GetText(3878) text, then
                                ' "", then Nothing), so the control ends holding Nothing.
                                field.LoadValueToControl(record, GetText(3878))
                                field.LoadValueToControl(record, "")
                                field.LoadValueToControl(record, Nothing)
                            Case CType(15, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, Nothing)
                            Case CType(1, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, "")
                            Case CType(8, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, Nothing)
                            Case CType(10, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, GetText(3878))
                                field.LoadValueToControl(record, "")
                                field.LoadValueToControl(record, Nothing)
                            Case CType(12, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, GetText(3878))
                                field.LoadValueToControl(record, "")
                                field.LoadValueToControl(record, Nothing)
                            Case CType(9, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, Nothing)
                            Case CType(16, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, "")
                            Case CType(2, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, "")
                            Case CType(3, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, "")
                            Case CType(5, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, "")
                            Case CType(7, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, Nothing)
                            Case CType(17, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, "")
                            Case CType(14, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, Nothing)
                            Case CType(11, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, GetText(3878))
                                field.LoadValueToControl(record, "")
                                field.LoadValueToControl(record, Nothing)
                            Case CType(4, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, "")
                            Case CType(6, FieldDataType)
                                stepMarker = GetText(21394)
                                field.LoadValueToControl(record, "")
                            Case CType(0, FieldDataType)
                                stepMarker = GetText(21394)
                                ' FieldType 0 is the only case that resets to a Boolean, False,
                                ' and not to a String or Nothing.
                                field.LoadValueToControl(record, False)
                        End Select
                        stepMarker = GetText(21456)

                        ' Returning here skips conversion and every fallback below. A failure
                        ' inside the Select goes to the outermost handler, which reports the
                        ' stepMarker set for that case.
                        Exit Sub
                    End If
                End If

                Try
                    ' When conversion throws, the message below is shown without any
                    ' ShowErrorMessages or noThrow check. The load is still tried with the
                    ' unconverted ctlValue.
                    ctlValue = ConvertValue(field, ctlValue)
                Catch ex As Exception
                    Try
                        ' If building this message fails, for example because the name property
                        ' cannot be read, a shorter message with the second error is shown.
                        MsgBox(GetText(21508) & CallByName(field, GetText(3202), CallType.Get).ToString() & GetText(21590) & ex.Message)
                    Catch ex2 As Exception
                        MsgBox(GetText(21600) & ex2.Message)
                    End Try
                End Try

                Try
                    ' Most fields load directly. Only when both property checks match is the write
                    ' routed through the indexed property on record.
                    If Not (CStr(CallByName(field, GetText(98), CallType.Get)).Contains(GetText(21680)) And CStr(CallByName(field, GetText(76), CallType.Get)).Contains(GetText(178))) Then
                        field.LoadValueToControl(record, ctlValue)
                    Else
                        Try
                            ' After the first failure of the indexed route this flag stays True,
                            ' and later calls take the direct load.
                            If useLoadValueToControl Then
                                field.LoadValueToControl(record, ctlValue)
                            Else
                                ' Each of eight texts selects an index from 0 to 7 for the indexed
                                ' property named by GetText(21724). For example, m matching
                                ' GetText(21776) writes ctlValue at index 2. If m matches none of
                                ' the eight, nothing is written and no error is raised.
                                m = CallByName(CallByName(field, GetText(98), CallType.Get), GetText(21692), CallType.Get)

                                Select Case m
                                    Case GetText(21710)
                                        CallByName(record, GetText(21724), CallType.Let, 0, ctlValue)
                                    Case GetText(21762)
                                        CallByName(record, GetText(21724), CallType.Let, 1, ctlValue)
                                    Case GetText(21776)
                                        CallByName(record, GetText(21724), CallType.Let, 2, ctlValue)
                                    Case GetText(21790)
                                        CallByName(record, GetText(21724), CallType.Let, 3, ctlValue)
                                    Case GetText(21804)
                                        CallByName(record, GetText(21724), CallType.Let, 4, ctlValue)
                                    Case GetText(21818)
                                        CallByName(record, GetText(21724), CallType.Let, 5, ctlValue)
                                    Case GetText(21832)
                                        CallByName(record, GetText(21724), CallType.Let, 6, ctlValue)
                                    Case GetText(21846)
                                        CallByName(record, GetText(21724), CallType.Let, 7, ctlValue)
                                End Select
                            End If
                        Catch ex As Exception
                            ' The flag is set before the retry, so it stays True even if the retry
                            ' below throws. That failure then goes to the message-based handler.
                            useLoadValueToControl = True
                            field.LoadValueToControl(record, ctlValue)
                        End Try
                    End If
                Catch ex As Exception
                    Try
                        ' The exception message decides the recovery. Without the GetText(21860)
                        ' text, a text conversion is tried and then numeric coercions. With it,
                        ' record context is prepared and the load is retried.
                        If Not ex.Message.Contains(GetText(21860)) Then
                            Try
                                ' The mismatch is keyed by the field's name property and the
                                ' record's type name. NeedsCompletion decides whether
                                ' CompleteMismatch fills it in before ConvertText uses its
                                ' FieldName.
                                Dim mismatch As New TypeMismatchInfo(CallByName(field, GetText(3202), CallType.Get).ToString(), DirectCast(GetRecordTypeName(GetRecordTypeKey(record.GetType())), String))
                                If NeedsCompletion(mismatch) Then mismatch = CompleteMismatch(mismatch)
                                field.LoadValueToControl(record, ConvertText(CStr(ctlValue), 1, mismatch.FieldName))
                            Catch ex2 As Exception
                                Dim boolSet As Boolean = False
                                ' These fallbacks test the original exception ex, not ex2. Only
                                ' the first branch whose text matches is tried. A failed coercion
                                ' is swallowed and leaves boolSet False.
                                If ex.Message.Contains(GetText(21894)) Then
                                    Try
                                        ' CInt rounds the Double to the nearest even integer at
                                        ' .5. For example, "12.6" loads 13, "12.5" loads 12 and
                                        ' "13.5" loads 14.
                                        field.LoadValueToControl(record, CInt(CDbl(ctlValue)))
                                        boolSet = True
                                    Catch ex3 As Exception
                                    End Try
                                ElseIf ex.Message.Contains(GetText(21922)) Then
                                    Try
                                        field.LoadValueToControl(record, CDec(CDbl(ctlValue)))
                                        boolSet = True
                                    Catch ex3 As Exception
                                    End Try
                                ElseIf ex.Message.Contains(GetText(21954)) Then
                                    Try
                                        field.LoadValueToControl(record, ToFieldNumber(CDbl(ctlValue)))
                                        boolSet = True
                                    Catch ex3 As Exception
                                    End Try
                                End If
                                ' With noThrow the first error goes on to the caller.
                                If Not boolSet And noThrow Then Throw ex
                                Try
                                    ' A failure while showing this message is swallowed and is not
                                    ' rethrown.
                                    If Not boolSet And ShowErrorMessages() Then
                                        ' The message is shown only when every coercion failed and
                                        ' noThrow is False. The error is not rethrown after it.
                                        MsgBox(GetText(21986) & CallByName(field, GetText(3202), CallType.Get).ToString() & GetText(22050) & ctlValue & GetText(20718) & GetText(4608) & ex.Message)
                                    End If
                                Catch ex3 As Exception
                                End Try
                            End Try
                        Else
                            Try
                                ' The normalized record type name picks one of four RecordContext
                                ' values. If it matches none of them, contextKind stays at its
                                ' default value.
                                Dim typeName As String = DirectCast(NormalizeTypeName(GetRecordTypeName(GetRecordTypeKey(record.GetType()))), String)
                                Select Case typeName
                                    Case GetText(128)
                                        contextKind = RecordContext.Contact
                                    Case GetText(146)
                                        contextKind = RecordContext.Company
                                    Case GetText(164)
                                        contextKind = RecordContext.Group
                                    Case GetText(12644)
                                        contextKind = RecordContext.Opportunity
                                End Select
                                ' Context is prepared for this field before the load is retried.
                                ' If the retry fails, the error is rethrown to the handler below.
                                PrepareRecordContext(CallByName(field, GetText(3202), CallType.Get).ToString(), contextKind, False)
                                field.LoadValueToControl(record, ctlValue)
                            Catch ex2 As Exception
                                Throw ex2
                            End Try
                        End If
                    Catch ex2 As Exception
                        ' With noThrow False, each nested handler shows a simpler message when
                        ' building the previous one throws, ending with one that shows only the
                        ' error text. With noThrow True, each level rethrows, so the error passes
                        ' through every level up to the outermost handler and reaches the caller.
                        Try
                            If Not noThrow Then
                                If ShowErrorMessages() Then
                                    MsgBox(GetText(22066) & CallByName(field, GetText(3202), CallType.Get).ToString() & GetText(21590) & ex2.Message)
                                End If
                            Else
                                Throw ex2
                            End If
                        Catch ex3 As Exception
                            Try
                                If Not noThrow Then
                                    If ShowErrorMessages() Then
                                        MsgBox(GetText(22144) & ctlValue & GetText(122) & GetText(4608) & ex3.Message)
                                    End If
                                Else
                                    Throw ex3
                                End If
                            Catch ex4 As Exception
                                If Not noThrow Then
                                    If ShowErrorMessages() Then
                                        MsgBox(GetText(22220) & ex4.Message)
                                    End If
                                Else
                                    Throw ex4
                                End If
                            End Try
                        End Try
                    End Try
                End Try

            Catch ex As Exception
                ' Every error that escapes the inner handlers ends here. Without noThrow it is
                ' reported together with stepMarker. With noThrow it is rethrown.
                If Not noThrow Then
                    ' An error whose message contains the GetText(22314) text is dropped silently,
                    ' even when messages are enabled.
                    If Not ex.Message.Contains(GetText(22314)) AndAlso ShowErrorMessages() Then
                        MsgBox(GetText(22346) & stepMarker & GetText(21590) & ex.Message)
                    End If
                Else
                    Throw ex
                End If
            End Try
        End If
    End Sub

#End Region

End Module
End Namespace
