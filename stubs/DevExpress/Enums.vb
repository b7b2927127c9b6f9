' Stands in for DevExpress (the XtraGrid data grid, not served here): the enums and the display
' format that SleeveScan's grid columns are declared with.

Namespace Utils

    Public Enum DefaultBoolean
        [True]
        [False]
        [Default]
    End Enum

    Public Enum FormatType
        None
        Numeric
        DateTime
        Custom
    End Enum

    ''' <summary>
    ''' How a column shows its values: FormatString is the .NET format applied to each cell.
    ''' </summary>
    Public Class FormatInfo
        Public Property FormatString As String = ""
        Public Property FormatType As FormatType = FormatType.None
    End Class

End Namespace

Namespace Data

    Public Enum ColumnSortOrder
        None
        Ascending
        Descending
    End Enum

    Public Enum UnboundColumnType
        Bound
        [Integer]
        [Decimal]
        DateTime
        [String]
        [Boolean]
        [Object]
    End Enum

End Namespace
