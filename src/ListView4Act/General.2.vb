Namespace ListView4Act
Partial Public Module General

  '********************************************************************************
  '*      Methods - Validation
  '********************************************************************************

  Friend Function IsNumericValue(ByVal value As Object) As Boolean
    ' DBNull is tested before the Nothing check and always yields False, so database nulls never
    ' count as a value.
    If TypeOf value Is DBNull Then Return False
    ' A Boolean result is the value itself: True passes, False fails.
    If TypeOf value Is Boolean Then Return CBool(value)
    If value Is Nothing Then Return False
    ' Only Integer is tested numerically, and only positive values pass: 7 gives True, while 0 and
    ' -5 give False. Long, Double and Decimal fall through to the string tests below.
    If TypeOf value Is Integer Then Return CInt(value) > 0
    Try
      If value.ToString() = "" Then Return True
      If UCase(Mid(value.ToString(), 1, 3)) = "" Then Return True
      If UCase(Mid(value.ToString(), 1, 4)) = "" Then Return True
      If UCase(Mid(value.ToString(), 1, 8)) = "" Then Return True
      If Len(value.ToString()) = 1 And UCase(value.ToString()) = "" Then Return True
      If Len(value.ToString()) = 1 And UCase(value.ToString()) = "" Then Return True
      If Len(value.ToString()) = 1 And UCase(value.ToString()) = "" Then Return True
      If Len(value.ToString()) = 2 And UCase(value.ToString()) = "" Then Return True
      Return False
    Catch ex As Exception
      ' Any exception raised while converting or inspecting the value's text is turned into False
      ' instead of reaching the caller.
      Return False
    End Try
  End Function

End Module
End Namespace
