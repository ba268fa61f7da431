' Maps a .NET type or a runtime value to a ColumnPosition kind: GetTypeKind matches the type's
' short name, GetObjectKind tests the boxed value with TypeOf, and both return Normal when nothing
' matches.
Namespace Act.Framework.FieldUpdates
    Partial Module ActivityFactory

        Public Function GetTypeKind(valueType As Type) As ColumnPosition
            ' Name has no namespace, so a Nullable(Of Integer) gives "Nullable`1" and falls to
            ' Case Else as Normal. A null valueType throws here.
            Dim typeName As String = valueType.Name
            Select Case typeName
                Case "Boolean", ""
                    Return ColumnPosition.CheckBox
                Case "Int32", "", "", "", "", "", "", ""
                    Return ColumnPosition.Numeric
                Case "Decimal", "Double", "", ""
                    Return ColumnPosition.CurrencyVB
                Case "DateTime", ""
                    Return ColumnPosition.TextDate
                Case "String", ""
                    Return ColumnPosition.Normal
                Case "", ""
                    Return ColumnPosition.Custom
                Case Else
                    Return ColumnPosition.Normal
            End Select
        End Function

        ''' <summary>
        ''' The tests run in order and the first match wins; Nothing fails every TypeOf test and
        ''' returns Normal.
        ''' </summary>
        Public Function GetObjectKind(value As Object) As ColumnPosition
            ' Only a boxed Int32 matches here, so a Long or Short value falls through to Normal.
            If TypeOf (value) Is Integer Then Return ColumnPosition.Numeric
            If TypeOf (value) Is String Then Return ColumnPosition.Normal
            ' Only Double maps to CurrencyVB, so a boxed Decimal returns Normal here, though
            ' GetTypeKind gives CurrencyVB for Decimal.
            If TypeOf (value) Is Double Then Return ColumnPosition.CurrencyVB
            If TypeOf (value) Is DateTime Then Return ColumnPosition.TextDate
            If TypeOf (value) Is Boolean Then Return ColumnPosition.CheckBox
            Return ColumnPosition.Normal
        End Function

    End Module
End Namespace
