''' <summary>
''' Checks the audit log file in a fresh temp folder for each test. Opening a log drops rows older
''' than 180 days and writes the pruned table back to disk. A written row can be read back from the
''' same logger and from a newly opened one. A file that cannot be parsed makes the constructor
''' throw and is left untouched. Files are seeded with the generated table's WriteXml and checked
''' both through AuditLogger and through a separate ReadXml of the same file.
''' </summary>
Public Class AuditLoggerTests

    Private Function NewFolder() As String
        ' A GUID name keeps the tests from sharing a log file. These folders are not removed
        ' afterwards.
        Dim folder = Path.Combine(Path.GetTempPath(), "AuditLogTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Shared Sub AddRow(table As AuditLogDS.AuditLogDataTable, stamp As Date, title As String)
        ' Only the timestamp and title vary between rows, so the tests can tell rows apart by
        ' title alone.
        table.AddAuditLogRow("S1", "U1", 1, "PC", stamp, "Export", title, 7, 9, "details", "T1")
    End Sub

    <Fact>
    Public Sub OpeningTheLogDropsRowsOlderThan180DaysAndKeepsRecentOnes()
        Dim folder = NewFolder()
        Dim table As New AuditLogDS.AuditLogDataTable
        ' The two rows sit at 200 and 10 days old, on either side of the 180-day cut, so exactly
        ' one survives.
        AddRow(table, Date.Now.AddDays(-200), "old")
        AddRow(table, Date.Now.AddDays(-10), "recent")
        table.WriteXml(Path.Combine(folder, "AuditLog.log"))

        Dim log As New AuditLogger(folder, "AuditLog.log")

        Dim titles = log.Read().Select(Function(r) r.Title).ToList()
        Assert.Equal({"recent"}, titles)
        Dim reread As New AuditLogDS.AuditLogDataTable
        ' Reading the file directly shows that the pruning was saved to disk, not only applied in
        ' memory.
        reread.ReadXml(Path.Combine(folder, "AuditLog.log"))
        Assert.Equal(1, reread.Rows.Count)
    End Sub

    <Fact>
    Public Sub WriteThenReadGivesTheRowBackAndSavesIt()
        Dim folder = NewFolder()
        Dim log As New AuditLogger(folder, "AuditLog.log")

        log.Write("S2", "U2", 3, "PC2", Date.Now, "Export", "Exported 4 checks", 11, 22, "msg", "T9")

        Dim row = log.Read().Single()
        Assert.Equal("Exported 4 checks", row.Title)
        Assert.Equal(11, row.BusinessID)
        Dim reopened As New AuditLogger(folder, "AuditLog.log")
        Assert.Equal("msg", reopened.Read().Single().Details)
    End Sub

    <Fact>
    Public Sub AnUnreadableLogIsReportedAndLeftAsItIs()
        Dim folder = NewFolder()
        ' The text stops inside an element, so XML parsing fails. The later assert checks the same
        ' text is still there.
        File.WriteAllText(Path.Combine(folder, "AuditLog.log"), "<AuditLogDS><AuditLog><Title>kept")

        Assert.ThrowsAny(Of Exception)(Function() New AuditLogger(folder, "AuditLog.log"))
        Assert.Equal("<AuditLogDS><AuditLog><Title>kept", File.ReadAllText(Path.Combine(folder, "AuditLog.log")))
    End Sub

End Class
