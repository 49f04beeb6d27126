Imports LiteDB
Imports Newtonsoft.Json

''' <summary>
''' One test of a step's condition: IfValue (the value under test) is compared by IsOperator with
''' IsValue. The list operators keep several tab-separated values in IsValue.
''' </summary>
Public Class clsConditionLine
    Public Property IfValue As String = ""
    Public Property IsOperator As IsOperatorType
    Public Property IsValue As String = ""

    ''' <summary>
    ''' Contains One Of and Contains All Of test IfValue against each entry of IsValueList.
    ''' </summary>
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property UsesList As Boolean
        Get
            Return IsOperator = IsOperatorType.ContainsOneOf OrElse IsOperator = IsOperatorType.ContainsAllOf
        End Get
    End Property

    ''' <summary>
    ''' IsValue split at tabs, without empty entries. For example "pdf[tab]doc" gives two items.
    ''' </summary>
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property IsValueList As List(Of String)
        Get
            If String.IsNullOrEmpty(IsValue) Then Return New List(Of String)
            Return New List(Of String)(IsValue.Split(New String() {vbTab}, StringSplitOptions.RemoveEmptyEntries))
        End Get
    End Property

    ''' <summary>
    ''' The operators that test IfValue alone and show no IsValue.
    ''' </summary>
    <JsonIgnore, BsonIgnore>
    Friend ReadOnly Property OperatorNeedsValue As Boolean
        Get
            Select Case IsOperator
                Case IsOperatorType.IsBlank, IsOperatorType.IsNotBlank, IsOperatorType.IsNumeric,
                     IsOperatorType.ContainsValidEmailAddress, IsOperatorType.ContainsInvalidEmailAddress,
                     IsOperatorType.ContainsValidEmailAndMX
                    Return False
                Case Else
                    Return True
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The display text of an operator, as shown in the designer and in operator lists. An
    ''' unknown number gives "".
    ''' </summary>
    <JsonIgnore, BsonIgnore>
    Default Public ReadOnly Property Item(T As IsOperatorType) As String
        Get
            Select Case T
                Case IsOperatorType.EqualTo : Return "="
                Case IsOperatorType.NotEqualTo : Return "<>"
                Case IsOperatorType.LessThan : Return "<"
                Case IsOperatorType.GreaterThan : Return ">"
                Case IsOperatorType.LessThanOrEqual : Return "<="
                Case IsOperatorType.GreaterThanOrEqual : Return ">="
                Case IsOperatorType.IsBlank : Return "Is Blank"
                Case IsOperatorType.IsNotBlank : Return "Is Not Blank"
                Case IsOperatorType.Contains : Return "Contains"
                Case IsOperatorType.DoesNotContain : Return "Does Not Contain"
                Case IsOperatorType.StartsWith : Return "Starts With"
                Case IsOperatorType.EndsWith : Return "Ends With"
                Case IsOperatorType.LengthEqualTo : Return "Length Equal To"
                Case IsOperatorType.LengthLessThan : Return "Length Less Than"
                Case IsOperatorType.LengthGreaterThan : Return "Length Greater Than"
                Case IsOperatorType.ContainsValidEmailAddress : Return "Is A Valid Email Address"
                Case IsOperatorType.ContainsInvalidEmailAddress : Return "Is Not A Valid Email Address"
                Case IsOperatorType.HourGreaterThan : Return "Hour Greater Than"
                Case IsOperatorType.HourLessThan : Return "Hour Less Than"
                Case IsOperatorType.MinuteGreaterThan : Return "Minute Greater Than"
                Case IsOperatorType.MinuteLessThan : Return "Minute Less Than"
                Case IsOperatorType.WeekdayNumberEqualTo : Return "Weekday Number Equal To"
                Case IsOperatorType.ContainsOneOf : Return "Contains One Of"
                Case IsOperatorType.ContainsAllOf : Return "Contains All Of"
                Case IsOperatorType.ContainsRegex : Return "Matches Regex"
                Case IsOperatorType.DateOnlyEqualTo : Return "Date Equal To"
                Case IsOperatorType.DateOnlyGreaterThan : Return "Date Greater Than"
                Case IsOperatorType.DateOnlyLessThan : Return "Date Less Than"
                Case IsOperatorType.ContainsValidEmailAndMX : Return "Is A Valid Email Address With MX Record"
                Case IsOperatorType.IsNumeric : Return "Is A Number"
                Case Else : Return ""
            End Select
        End Get
    End Property
End Class
