''' <summary>
''' The install's software key: a plain text file, {product}.key, in the user's data folder given or, for a
''' machine-wide store, in the same-named folder under the common application data. Only the vendor's
''' licence service can say that a key is valid.
''' </summary>
Public Class SoftwareKey

    Private ReadOnly _folder As String
    Private _key As String = ""

    Public Sub New(productName As String, folder As String, isUserDataStore As Boolean)
        _folder = If(isUserDataStore, folder, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Path.GetFileName(folder.TrimEnd("\"c, "/"c))))
        If File.Exists(KeyFile(productName)) Then _key = File.ReadAllText(KeyFile(productName)).Trim()
    End Sub

    Public ReadOnly Property SoftwareKey As String
        Get
            Return _key
        End Get
    End Property

    Private Function KeyFile(productName As String) As String
        Return Path.Combine(_folder, productName & ".key")
    End Function

    ''' <summary>True only when the vendor's licence service accepts the stored key; False without a key or an answer.</summary>
    Public Function IsValidSoftwareKey(productName As String) As Boolean
        If _key.Split("-"c).Length <> 4 Then Return False
        Try
            Return CBool(RegCommon.CallService("ValidateKey", New JObject From {{"ProductName", productName}, {"SoftwareKey", _key}})("Valid"))
        Catch ex As Exception   ' no answer, or not one that accepts it
            Return False
        End Try
    End Function

    ''' <summary>Stores the key given in four parts as part1-part2-part3-part4.</summary>
    Public Sub SaveSoftwareKey(productName As String, part1 As String, part2 As String, part3 As String, part4 As String)
        Directory.CreateDirectory(_folder)
        _key = String.Join("-", part1, part2, part3, part4)
        File.WriteAllText(KeyFile(productName), _key)
    End Sub

End Class
