''' <summary>
''' Builds a fixed catalogue of condition operator types, with one entry for each IsOperatorType
''' value added in the constructor. Each entry pairs the operator with the result of ThisLine.Item
''' for that operator. The list is filled once at construction and handed out directly through List.
''' The default Item property finds an entry by its operator.
''' </summary>
Public Class clsConditionOperatorTypes
    ''' <summary>
    ''' A single instance serves every entry built in AddType.
    ''' </summary>
    Private ReadOnly ThisLine As New clsConditionLine
    Private ReadOnly Types As New List(Of clsConditionOperatorType)
    Public ReadOnly Property List As List(Of clsConditionOperatorType)
        Get
            ' Returns the internal list itself, so changes made by callers also change what Item
            ' finds.
            Return Types
        End Get
    End Property
    Public Sub New()
        ' The order of these calls is the order in which entries appear in List.
        AddType(IsOperatorType.EqualTo)
        AddType(IsOperatorType.NotEqualTo)
        AddType(IsOperatorType.LessThan)
        AddType(IsOperatorType.GreaterThan)
        AddType(IsOperatorType.LessThanOrEqual)
        AddType(IsOperatorType.GreaterThanOrEqual)
        AddType(IsOperatorType.IsBlank)
        AddType(IsOperatorType.IsNotBlank)
        AddType(IsOperatorType.IsNumeric)
        AddType(IsOperatorType.Contains)
        AddType(IsOperatorType.ContainsOneOf)
        AddType(IsOperatorType.ContainsAllOf)
        AddType(IsOperatorType.ContainsRegex)
        AddType(IsOperatorType.DoesNotContain)
        AddType(IsOperatorType.StartsWith)
        AddType(IsOperatorType.EndsWith)
        AddType(IsOperatorType.LengthEqualTo)
        AddType(IsOperatorType.LengthLessThan)
        AddType(IsOperatorType.LengthGreaterThan)
        AddType(IsOperatorType.ContainsValidEmailAddress)
        AddType(IsOperatorType.ContainsValidEmailAndMX)
        AddType(IsOperatorType.ContainsInvalidEmailAddress)
        AddType(IsOperatorType.DateOnlyEqualTo)
        AddType(IsOperatorType.DateOnlyLessThan)
        AddType(IsOperatorType.DateOnlyGreaterThan)
        AddType(IsOperatorType.HourLessThan)
        AddType(IsOperatorType.HourGreaterThan)
        AddType(IsOperatorType.MinuteLessThan)
        AddType(IsOperatorType.MinuteGreaterThan)
        AddType(IsOperatorType.WeekdayNumberEqualTo)
    End Sub
    Private Sub AddType(T As IsOperatorType)
        ' ThisLine.Item(T) is read once here, at construction.
        Types.Add(New clsConditionOperatorType(T, ThisLine.Item(T)))
    End Sub
    Default Public ReadOnly Property Item(T As IsOperatorType) As clsConditionOperatorType
        Get
            ' Linear scan that returns the first match, so a duplicated operator would hide later
            ' entries. An operator that was never added yields Nothing, which callers must check.
            For Each Type In Types
                If Type.IsOperator = T Then Return Type
            Next
            Return Nothing
        End Get
    End Property
End Class
