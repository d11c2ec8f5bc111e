''' <summary>
''' The registration of an install: a plain XML file, {product}.Registration.xml, in the folder given.
''' </summary>
Public Class RegConfiguration

    ''' <summary>
    ''' Reading, HasRegistered and Write all build the file name here, so they always agree on it.
    ''' For example, product "TestProduct" in folder C:\Data gives
    ''' C:\Data\TestProduct.Registration.xml.
    ''' </summary>
    Private Shared Function FileName(productName As String, path As String) As String
        Return IO.Path.Combine(path, productName & ".Registration.xml")
    End Function

    ''' <summary>The saved registration, or a new Unregistered one (with its path set) when there is none.</summary>
    Public Shared Function ReadRegistrationConfigFromFile(productName As String, path As String) As RegistrationConfig
        Dim config As RegistrationConfig
        If File.Exists(FileName(productName, path)) Then
            ' The Using block closes the reader before the config is returned, so the file is not
            ' held open afterwards. A malformed file makes Deserialize throw, and nothing here
            ' catches that.
            Using reader As New StreamReader(FileName(productName, path))
                config = CType(New XmlSerializer(GetType(RegistrationConfig)).Deserialize(reader), RegistrationConfig)
            End Using
        Else
            ' A new config keeps its field defaults: RegStatus Unregistered, BusinessID 0, FSPID 0
            ' and empty strings.
            config = New RegistrationConfig With {.ProductName = productName}
        End If
        ' _path is private, so XmlSerializer neither writes nor reads it. It must be set again
        ' after every read, or Write would have no folder to save to.
        config.SetPath(path)
        Return config
    End Function

    ''' <summary>True when the install's registration was taken (Registered or Running); gives its accounting software version and year.</summary>
    Public Shared Function HasRegistered(productName As String, path As String, ByRef version As String, ByRef year As String) As Boolean
        ' version and year are assigned only on the True path. On any False return, the caller's
        ' variables keep the values passed in.
        If Not File.Exists(FileName(productName, path)) Then Return False
        Dim config As RegistrationConfig = ReadRegistrationConfigFromFile(productName, path)
        ' Only Registered and Running count as taken. Unregistered, Registering or any other
        ' status returns False.
        If config.RegStatus <> RegCommon.ClientStatus.Registered AndAlso config.RegStatus <> RegCommon.ClientStatus.Running Then Return False
        version = config.BusRegInfo.SoftwareVersion
        year = config.BusRegInfo.SoftwareYear
        Return True
    End Function

    ''' <summary>
    ''' XmlSerializer saves the public fields. BusRegInfo and Addr start as new objects, so their
    ''' members can be set without a null check.
    ''' </summary>
    Public Class RegistrationConfig
        Public BusinessID As Integer
        Public BusRegInfo As New CommonStructs.BusinessRegInfo
        Public Addr As New Address
        Public CountryCode As String = ""
        Public FIName As String = ""
        Public FSPID As Integer
        Public ProductName As String = ""
        Public RegStatus As RegCommon.ClientStatus = RegCommon.ClientStatus.Unregistered
        ''' <summary>
        ''' Not saved in the XML. Write depends on SetPath having been called on this instance.
        ''' </summary>
        Private _path As String

        Public Sub SetPath(path As String)
            _path = path
        End Sub

        Public Sub Write()
            Try
                ' CreateDirectory does nothing when the folder exists. If SetPath was never
                ' called, it throws on the null path, and the Catch below turns that into
                ' SaveRegFileException.
                Directory.CreateDirectory(_path)
                ' StreamWriter replaces any existing file, so each Write saves the whole
                ' registration again.
                Using writer As New StreamWriter(FileName(ProductName, _path))
                    Call New XmlSerializer(GetType(RegistrationConfig)).Serialize(writer, Me)
                End Using
            Catch ex As Exception
                ' Every failure, from directory creation through serialization, is rethrown with
                ' the folder in the message and the original exception as the inner one.
                Throw New RegCommon.SaveRegFileException("The registration could not be saved in " & _path & ": " & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>Sends the registration to the vendor's registration service, which answers the business's BusinessID.</summary>
        Public Sub RegisterBusiness(productName As String)
            ' FSPID is sent as four digits, so 7 becomes "0007". Everything else goes as the
            ' stored strings.
            Dim request As New JObject From {
                {"ProductName", productName}, {"FSPID", FSPID.ToString("0000")}, {"CountryCode", CountryCode},
                {"BusinessName", BusRegInfo.BusinessName}, {"BusinessType", BusRegInfo.BusinessType},
                {"ContactFirstName", BusRegInfo.ContactFirstName}, {"ContactLastName", BusRegInfo.ContactLastName},
                {"ContactTitle", BusRegInfo.ContactTitle}, {"Email", BusRegInfo.Email}, {"PhoneNbr", BusRegInfo.PhoneNbr},
                {"PhoneExt", BusRegInfo.PhoneExt}, {"SoftwareVersion", BusRegInfo.SoftwareVersion}, {"SoftwareYear", BusRegInfo.SoftwareYear},
                {"Addr1", Addr.Addr1}, {"Addr2", Addr.Addr2}, {"City", Addr.City}, {"State", Addr.State}, {"Zip", Addr.Zip}}
            Try
                ' BusinessID is assigned only after both the call and the CInt conversion succeed.
                ' On any exception it keeps its old value, and the error is rethrown as
                ' SaveRegtoWSException.
                BusinessID = CInt(RegCommon.CallService("RegisterBusiness", request)("BusinessID"))
            Catch ex As Exception
                Throw New RegCommon.SaveRegtoWSException("The registration service did not take the registration: " & ex.Message, ex)
            End Try
        End Sub
    End Class

End Class
