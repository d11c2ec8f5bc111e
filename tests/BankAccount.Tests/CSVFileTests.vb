Public Class CSVFileTests

    ' The review picks the fixed-width builder when a format has a "fixed" row: each shipped format
    ' must be found beside a program that references BankAccount and read to the right kind.
    <Theory>
    <InlineData("CSV", 0)>
    <InlineData("FixedWidth", 1)>
    Public Sub ShippedFormatIsFoundAndReadToItsKind(name As String, fixedRows As Integer)
        Dim format = BankAccount.CSVFile.ReadFileFormat(name)
        Assert.Equal(fixedRows, format.Select("mappingname='fixed'").Length)
        Assert.NotEmpty(format.Rows)
    End Sub

    <Fact>
    Public Sub UnknownFormatNameIsRefusedWithItsName()
        Dim ex = Assert.Throws(Of FileNotFoundException)(Function() BankAccount.CSVFile.ReadFileFormat("NoSuchBank"))
        Assert.Contains("NoSuchBank", ex.Message)
    End Sub

End Class
