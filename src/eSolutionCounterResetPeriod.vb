''' <summary>
''' The Period setting of a Counter step (clsActionCounter.PeriodDesc gives 0 to 8), which
''' clsSolutionCounterPeriod.PeriodType holds.
''' </summary>
Public Enum eSolutionCounterResetPeriod
    [Static] = 0
    Day = 1
    DayOfWeek = 2
    YearAndMonth = 3
    Year = 4
    Month = 5
    YearAndWeek = 6
    Hour = 7
    Minute = 8
    Quarter = 9
    Second = 10
    YearAndQuarter = 11
End Enum
