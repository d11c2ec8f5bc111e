' Keeps an audit log in a data table saved as one XML file at the given path and file name. The
' constructor loads the file, removes entries more than 180 days old and saves the result. Write
' adds an entry and saves at once. Flush rewrites the whole file from memory.
Imports AuditLog.AuditLogDS

Public Class AuditLogger

    Public P_File As String
    Public P_Path As String
    Public P_AuditLog As AuditLogDataTable = New AuditLogDataTable

    Public Sub New(ByVal iPath As String, ByVal iFile As String)
        P_File = iFile
        P_Path = iPath

        Try
            P_AuditLog.ReadXml(P_Path & "\" & P_File)
            Dim dv As New DataView(P_AuditLog)
            dv.RowFilter = "TimeStamp < '" & Date.Now.AddDays(-180).ToString("yyyy-MM-dd") & "'"
            ' Each delete drops that row out of the filtered view, so removing index 0 until the
            ' view is empty clears every old row.
            Do While dv.Count > 0
                dv.Delete(0)
            Loop
            Flush()
        Catch fe As System.IO.FileNotFoundException
            ' A missing file is created empty. Any other read error goes to the caller, so the
            ' existing file is not overwritten.
            P_AuditLog.WriteXml(P_Path & "\" & P_File)
        End Try
    End Sub

    Public Sub Write(ByVal iSessionID As String,
                     ByVal iUserID As String,
                     ByVal iSeverity As Integer,
                     ByVal iMachineName As String,
                     ByVal iTimeStamp As Date,
                     ByVal iAction As String,
                     ByVal iTitle As String,
                     ByVal iBusinessid As Integer,
                     ByVal iFSPID As Integer,
                     ByVal iMessage As String,
                     ByVal iFK_TRNID As String)
        ' Saved before returning, so each entry is on disk, though every call rewrites the whole
        ' file.
        P_AuditLog.AddAuditLogRow(iSessionID, iUserID, iSeverity, iMachineName, iTimeStamp, iAction, iTitle, iBusinessid, iFSPID, iMessage, iFK_TRNID)
        Flush()
    End Sub

    Public Function Read() As AuditLogDataTable
        Try
            Return P_AuditLog
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub Flush()
        ' Accepting changes first removes rows marked deleted, so pruned entries are not written
        ' back.
        P_AuditLog.AcceptChanges()
        P_AuditLog.WriteXml(P_Path & "\" & P_File)
    End Sub

End Class
