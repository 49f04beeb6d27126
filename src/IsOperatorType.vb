''' <summary>
''' Numbers condition operators from EqualTo at 0 to IsNumeric at 29, covering equality, ordering,
''' blankness, substring, length, email, hour and minute, weekday, multi-value, regex and date-only
''' tests.
''' </summary>
Public Enum IsOperatorType
    EqualTo
    NotEqualTo
    LessThan
    GreaterThan
    LessThanOrEqual
    GreaterThanOrEqual
    IsBlank
    IsNotBlank
    Contains
    DoesNotContain
    StartsWith
    EndsWith
    LengthEqualTo
    LengthLessThan
    LengthGreaterThan
    ContainsValidEmailAddress
    ContainsInvalidEmailAddress
    HourGreaterThan
    HourLessThan
    MinuteGreaterThan
    MinuteLessThan
    WeekdayNumberEqualTo
    ContainsOneOf
    ContainsAllOf
    ContainsRegex
    DateOnlyEqualTo
    DateOnlyGreaterThan
    DateOnlyLessThan
    ContainsValidEmailAndMX
    IsNumeric
End Enum
