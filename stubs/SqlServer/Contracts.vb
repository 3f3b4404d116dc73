' Stand-in for SQL Server (not the real product): what the TDS front end and the
' T-SQL engine behind it hand to each other.

Public Enum ColumnKind
    Bit
    TinyInt
    SmallInt
    Int
    BigInt
    Money
    [Decimal]
    Float
    DateTime
    NVarChar
    VarBinary
End Enum

Public Class ResultColumn
    Public Name As String
    Public Kind As ColumnKind
    Public Scale As Integer
End Class

Public Class StatementResult
    ' Nothing when the statement gives no result set.
    Public Columns As List(Of ResultColumn)
    ' Boolean, Byte, Short, Integer, Long, Decimal, Double, DateTime, String, Byte() or DBNull.Value.
    Public Rows As New List(Of Object())
    ' Rows affected or returned; -1 when not counted.
    Public RowCount As Integer = -1
End Class

Public Class QueryParameter
    ' As sent, with its leading @ when the client gave one.
    Public Name As String
    Public Value As Object
    ' The T-SQL type the client declared, e.g. nvarchar(4000), int, float, datetime, bit, varbinary(max).
    Public TypeName As String
End Class

Public Class EngineException
    Inherits Exception

    Public Number As Integer

    Public Sub New(message As String, Optional number As Integer = 50000, Optional inner As Exception = Nothing)
        MyBase.New(message, inner)
        Me.Number = number
    End Sub
End Class
