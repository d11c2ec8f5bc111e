''' <summary>
''' Reads the export formats that ship with the program: one file per format, Formats\{name}.xml
''' beside the program, holding TranMappings' ExcelCSVMapping rows.
''' </summary>
Public Class CSVFile

    Public Shared Function ReadFileFormat(formatName As String) As TranMappings.ExcelCSVMappingDataTable
        Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Formats", formatName & ".xml")
        If Not IO.File.Exists(file) Then
            Throw New FileNotFoundException($"The export format '{formatName}' is not one of the formats in {Path.GetDirectoryName(file)}.", file)
        End If
        Dim mappings As New TranMappings()
        mappings.ReadXml(file, XmlReadMode.IgnoreSchema)
        Return mappings.ExcelCSVMapping
    End Function

End Class
