' Loads the branding and positive pay import settings into shared fields from the parent of the
' all-users application data folder, so other code can read them once GetConfiguration has run. A
' read failure is shown in a message box and rethrown.
#Region "Imports"

Imports VelvoTix.CommonClasses.Configuration

#End Region

Public Class AppConfig

#Region "Properties"

    Public Shared GFIConfig As FIBrandingConfig ' FI configurations config(for branding).
    Public Shared GPPImpConfig As PositivePayImportConfig 'Positive pay import configure file.

#End Region

#Region "METHODs"

    Public Sub GetConfiguration()

        ' Fresh instances are assigned first, so a failed read leaves new default objects rather
        ' than earlier values.
        GFIConfig = New FIBrandingConfig
        GPPImpConfig = New PositivePayImportConfig

        Try

            Dim lstrAppDataPath As String = System.IO.Directory.GetParent(My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData).ToString & "\"

            'Read FI config settings.
            GFIConfig = ReadFIBrandingConfigFromFile(lstrAppDataPath)
            GPPImpConfig = ReadPPImportConfigFromFile(lstrAppDataPath)

        Catch ex As Exception
            MsgBox(ex.Message)
            Throw ex
        End Try
    End Sub

#End Region

End Class
