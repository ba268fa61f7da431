Namespace Scheduling

    Friend Enum RecurrenceType
        EverytimeTypes
        RegularTypes
        WeekdayTypes
    End Enum

    ''' <summary>
    ''' The week of the month a day falls in; getExecWeekday casts its counts to these values.
    ''' </summary>
    Friend Enum WeekOrdinal
        First = 0
        Second = 1
        Third = 2
        Fourth = 3
        Fifth = 4
        FourthLast = 5
        FifthLast = 6
        Last = 7
    End Enum

End Namespace
