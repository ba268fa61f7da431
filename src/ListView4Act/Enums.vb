' Declares two enumerations, one for a connection kind and one for user actions.
Namespace ListView4Act

    ''' <summary>
    ''' With no explicit values, NetWork is 0 and Internet is 1.
    ''' </summary>
    Public Enum ACTConnectionType
        NetWork
        Internet
    End Enum

    Public Enum UserAction
        DeleteRecords   '= 0
        ExportToExcel   '= 1
        RemoteAdmin     '= 2
        HandheldSync    '= 3
        AccountingLink  '= 4
    End Enum

End Namespace
