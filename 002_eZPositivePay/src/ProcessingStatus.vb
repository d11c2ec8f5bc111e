' Holds two small types: an exception that carries only a message, and a row object giving an
' account, its QuickBooks company name and a processing status.
Imports System.IO
Imports QuickBooksOnline.Payload

Public Class InvalidDataException
    Inherits ApplicationException

    Public Sub New(ByVal iErrMsg As String)
        MyBase.New(iErrMsg)
    End Sub

End Class

Public Class ProcessingStatus
    Public Property Account As String
    ''' <summary>
    ''' Grids and other property-bound controls show this column as "QB Company".
    ''' </summary>
    <ComponentModel.DisplayName("QB Company")>
    Public Property QBCompanyName As String
    Public Property Status As String
    Public Sub New(ByVal acct As String, ByVal qbname As String, ByVal processStatus As String)
        Account = acct
        QBCompanyName = qbname
        Status = processStatus
    End Sub

End Class
