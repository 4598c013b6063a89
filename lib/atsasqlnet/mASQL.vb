''' <summary>
''' How the databases store values that have no SQLite type of their own.
''' </summary>
Public Module mASQL

    ''' <summary>
    ''' The integer form of a date: its ticks (100 ns steps since 1 January of the year 1), taken as
    ''' given, with no time zone change. New Date(value) gives the same date back, and equal dates
    ''' give equal integers. Year 1004, which marks periodic special dates, fits as well.
    ''' </summary>
    Public Function ASQLSaveDate(ByVal value As Date) As Long
        Return value.Ticks
    End Function

End Module
