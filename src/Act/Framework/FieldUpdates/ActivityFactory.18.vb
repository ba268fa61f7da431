Namespace Act.Framework.FieldUpdates
    Partial Module ActivityFactory

        ''' <summary>
        ''' The kind of record a field belongs to; the first five map to the framework's record
        ''' types in this order (see GetRecordType). Home, Mobile, Work and Fax name phone kinds.
        ''' </summary>
        Public Enum RecordContext
            Contact
            Company
            Group
            Opportunity
            Activity
            Home
            Mobile
            Work
            Fax
        End Enum

        ''' <summary>
        ''' The kind of a field, as a column is laid out.
        ''' </summary>
        Public Enum ColumnPosition
            Normal
            Character
            [Date]
            [DateTime]
            Time
            Email
            Url
            InitialCaps
            Lowercase
            Uppercase
            Currency
            CurrencyVB
            [Decimal]
            Number
            Numeric
            Memo
            Picture
            YesNo
            CheckBox
            AnnualEvent
            TextDate
            Phone
            Address
            Custom
        End Enum

    End Module

    Friend Class EntryCatalog
        Friend Class CatalogEntry
        End Class
    End Class

    Public Class CompanyFieldSet
    End Class

End Namespace
