Namespace ListView4Act
Partial Public Module General

    Private Declare Function InternetGetConnectedState Lib "wininet.dll" (ByRef lpdwFlags As Integer, ByVal dwReserved As Integer) As Boolean

    ''' <summary>
    ''' Stores a value, such as a String, as bytes with the binary formatter; DeserializeObject
    ''' reads it back.
    ''' </summary>
    Friend Function SerializeObject(ByVal value As Object) As Byte()
        Using stream As New IO.MemoryStream
            Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(stream, value)
            Return stream.ToArray()
        End Using
    End Function

    Friend Function DeserializeObject(ByVal data As Byte()) As Object
        Using stream As New IO.MemoryStream(data)
            Return New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(stream)
        End Using
    End Function

    ''' <summary>
    ''' The text of a value; Nothing and DBNull give "".
    ''' </summary>
    Friend Function ToSafeString(ByVal value As Object) As String
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
        Return value.ToString()
    End Function

    Friend Function NullToString(ByVal value As Object) As String
        Return ToSafeString(value)
    End Function

    ''' <summary>
    ''' The value as a Decimal; Nothing, DBNull and text that is not a number give 0.
    ''' </summary>
    Friend Function NullToDecimal(ByVal value As Object) As Decimal
        If value Is Nothing OrElse TypeOf value Is DBNull OrElse Not IsNumeric(value) Then Return 0D
        Return CDec(value)
    End Function

    Friend Function IsInStr(ByVal text As String, ByVal search As String) As Boolean
        Return InStr(1, text, search, CompareMethod.Text) > 0
    End Function

    ''' <summary>
    ''' The characters of the text that make up a number: its digits, and, when asked for, its
    ''' decimal separator and its minus sign.
    ''' </summary>
    Friend Function ExtractNumber(ByVal text As Object, ByVal keepDigits As Boolean, ByVal keepDecimalSeparator As Boolean, ByVal keepSign As Boolean) As String
        Dim number As New System.Text.StringBuilder
        For Each character As Char In ToSafeString(text)
            If (keepDigits AndAlso Char.IsDigit(character)) OrElse (keepDecimalSeparator AndAlso character = "."c) OrElse (keepSign AndAlso character = "-"c) Then number.Append(character)
        Next
        Return number.ToString()
    End Function

    Friend Sub Alert(ByVal ex As Exception)
        MsgBox(ex.Message, MsgBoxStyle.Exclamation)
    End Sub

    ''' <summary>
    ''' A list view without column headers gets one per group, titled with the group's header.
    ''' Other controls stay as they are.
    ''' </summary>
    Friend Sub SetHeadersFromGroup(ByVal control As Object)
        Dim view As ListView = TryCast(control, ListView)
        If view Is Nothing OrElse view.Columns.Count > 0 Then Return
        For Each group As ListViewGroup In view.Groups
            view.Columns.Add(group.Header)
        Next
    End Sub

End Module
End Namespace
