' Stand-in for Devart dotConnect Universal's UniParameter, UniParameterCollection and UniDbType (not served
' here): a parameter that UniCommand copies onto the provider's own parameter, its UniDbType mapped to DbType.
Imports System.Data

Namespace Global.Devart.Data.Universal
    Public Enum UniDbType
        VarChar
        [Char]
        Clob
        NChar
        NVarChar
        NClob
        Int
        Bit
        [Boolean]
        SmallInt
        TinyInt
        BigInt
        [Decimal]
        Currency
        [Double]
        [Single]
        [Date]
        DateTime
        DateTime2
        Time
        TimeStamp
        TimeStampTZ
        Binary
        Blob
        Guid
        Array
        Cursor
        IntervalDS
        IntervalYM
        [Object]
        Xml
    End Enum

    Public Class UniParameter
        Private dbTypeValue As UniDbType
        Private dbTypeSet As Boolean

        Public Property ParameterName As String = ""
        Public Property Value As Object
        Public Property Size As Integer
        Public Property Precision As Byte
        Public Property Scale As Byte

        ''' <summary>
        ''' Unset, the provider takes the type from Value (and VarChar is reported).
        ''' </summary>
        Public Property UniDbType As UniDbType
            Get
                Return dbTypeValue
            End Get
            Set(value As UniDbType)
                dbTypeValue = value
                dbTypeSet = True
            End Set
        End Property

        ' The DbType the provider's parameter gets, Nothing where the provider should infer it.
        Friend ReadOnly Property ProviderDbType As DbType?
            Get
                If Not dbTypeSet Then Return Nothing
                Select Case dbTypeValue
                    Case UniDbType.Char : Return DbType.AnsiStringFixedLength
                    Case UniDbType.VarChar, UniDbType.Clob : Return DbType.AnsiString
                    Case UniDbType.NChar : Return DbType.StringFixedLength
                    Case UniDbType.NVarChar, UniDbType.NClob : Return DbType.String
                    Case UniDbType.Int : Return DbType.Int32
                    Case UniDbType.Bit, UniDbType.Boolean : Return DbType.Boolean
                    Case UniDbType.SmallInt : Return DbType.Int16
                    Case UniDbType.TinyInt : Return DbType.Byte
                    Case UniDbType.BigInt : Return DbType.Int64
                    Case UniDbType.Decimal : Return DbType.Decimal
                    Case UniDbType.Currency : Return DbType.Currency
                    Case UniDbType.Double : Return DbType.Double
                    Case UniDbType.Single : Return DbType.Single
                    Case UniDbType.Date : Return DbType.Date
                    Case UniDbType.DateTime, UniDbType.TimeStamp : Return DbType.DateTime
                    Case UniDbType.DateTime2 : Return DbType.DateTime2
                    Case UniDbType.Time : Return DbType.Time
                    Case UniDbType.TimeStampTZ : Return DbType.DateTimeOffset
                    Case UniDbType.Binary, UniDbType.Blob : Return DbType.Binary
                    Case UniDbType.Guid : Return DbType.Guid
                    Case UniDbType.Xml : Return DbType.Xml
                    Case Else : Return Nothing
                End Select
            End Get
        End Property
    End Class

    Public Class UniParameterCollection
        Inherits List(Of UniParameter)

        Public Overloads Function Add(parameterName As String, value As Object) As UniParameter
            Dim p As New UniParameter With {.ParameterName = parameterName, .Value = value}
            Add(p)
            Return p
        End Function

        Default Public Overloads ReadOnly Property Item(parameterName As String) As UniParameter
            Get
                Return Find(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class
End Namespace
