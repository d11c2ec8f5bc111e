''' <summary>
''' An export format as rows of the table ExcelCSVMapping. A row with a MappingName is a setting
''' (separator, fixed, headerformat, ...); a row without one is an output column, in table order.
''' </summary>
Public Class TranMappings
    Inherits DataSet

    Private ReadOnly _excelCSVMapping As New ExcelCSVMappingDataTable()

    Public Sub New()
        DataSetName = "TranMappings"
        Tables.Add(_excelCSVMapping)
    End Sub

    Public ReadOnly Property ExcelCSVMapping As ExcelCSVMappingDataTable
        Get
            Return _excelCSVMapping
        End Get
    End Property

    Public Class ExcelCSVMappingDataTable
        Inherits DataTable

        Public Sub New()
            TableName = "ExcelCSVMapping"
            Columns.Add("MappingName", GetType(String))
            Columns.Add("Value", GetType(String))
            Columns.Add("ColumnName", GetType(String))
            Columns.Add("DataType", GetType(String))
            Columns.Add("MaxLength", GetType(Integer))
        End Sub

        Protected Overrides Function GetRowType() As Type
            Return GetType(ExcelCSVMappingRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New ExcelCSVMappingRow(builder)
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return New ExcelCSVMappingDataTable()
        End Function
    End Class

    Public Class ExcelCSVMappingRow
        Inherits DataRow

        Friend Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class
End Class
