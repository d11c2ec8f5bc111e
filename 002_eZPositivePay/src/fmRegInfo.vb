''' <summary>The registration of this install (StartUp.GRegConfig), shown read-only.</summary>
Public Class fmRegInfo
    Inherits Form

    ''' <summary>
    ''' The list has no column headers, so each row reads as an item name beside its value.
    ''' </summary>
    Private ReadOnly lvInfo As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HeaderStyle = ColumnHeaderStyle.None}
    Private ReadOnly btnClose As New Button With {.Text = "Close", .Dock = DockStyle.Bottom, .Height = 32}

    Public Sub New()
        Text = AppConfig.GPPImpConfig.ServiceName & " - Registration Info"
        ClientSize = New Size(460, 300)
        StartPosition = FormStartPosition.CenterScreen
        lvInfo.Columns.Add("Item", 170)
        lvInfo.Columns.Add("Value", 270)
        ' The list is added before the button so that the button docks to the bottom first and the
        ' list fills only the space above it.
        Controls.Add(lvInfo)
        Controls.Add(btnClose)
        ' With the button as CancelButton, pressing Esc closes the form too.
        CancelButton = btnClose
        AddHandler btnClose.Click, Sub() Close()
    End Sub

    ''' <summary>
    ''' The rows are built when the form loads, from the registration held at that moment, not when
    ''' it is constructed.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Dim reg As RegCommon.RegConfiguration.RegistrationConfig = StartUp.GRegConfig
        ' With no registration, one explanatory row is shown and no other fields are read.
        If reg Is Nothing Then
            AddItem("Registration", "This install is not registered.")
            Return
        End If
        AddItem("Product", $"{reg.ProductName} {StartUp.GVersion}")
        AddItem("Business ID", reg.BusinessID.ToString())
        AddItem("Status", reg.RegStatus.ToString())
        AddItem("Business", reg.BusRegInfo.BusinessName)
        AddItem("Contact", $"{reg.BusRegInfo.ContactFirstName} {reg.BusRegInfo.ContactLastName}")
        AddItem("Email", reg.BusRegInfo.Email)
        AddItem("Phone", reg.BusRegInfo.PhoneNbr)
        ' Empty address parts are dropped before joining, so a missing Addr2 leaves no doubled ",
        ' ".
        AddItem("Address", String.Join(", ", {reg.Addr.Addr1, reg.Addr.Addr2, reg.Addr.City, reg.Addr.State, reg.Addr.Zip}.Where(Function(s) Not String.IsNullOrEmpty(s))))
        AddItem("Accounting software", $"{reg.BusRegInfo.SoftwareVersion} {reg.BusRegInfo.SoftwareYear} ({reg.CountryCode})")
        AddItem("Demo", If(StartUp.ShowDemo, "Yes", "No"))
    End Sub

    Private Sub AddItem(name As String, value As String)
        lvInfo.Items.Add(New ListViewItem({name, value}))
    End Sub
End Class
