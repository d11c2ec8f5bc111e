''' <summary>
''' Registration states of an install, and the errors of saving a registration.
''' </summary>
Public Class RegCommon

    Public Enum ClientStatus
        Unregistered = 0
        Registering = 1
        Registered = 2
        Running = 3
    End Enum

    ''' <summary>The registration file could not be written.</summary>
    Public Class SaveRegFileException
        Inherits Exception
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>The vendor's registration service did not take the registration.</summary>
    Public Class SaveRegtoWSException
        Inherits Exception
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>POSTs a JSON object to the vendor's service (My.Settings.RegServiceUrl &amp; method) and returns its JSON answer.</summary>
    Friend Shared Function CallService(method As String, request As JObject) As JObject
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.ContentType) = "application/json"
            client.Encoding = Text.Encoding.UTF8
            Return JObject.Parse(client.UploadString(My.Settings.RegServiceUrl & method, request.ToString(Formatting.None)))
        End Using
    End Function

End Class
