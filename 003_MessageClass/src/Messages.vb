' Works out whether a business has messages and shows them in a modal window. The constructor
' calls a web service once and stores whether its count is above zero. ShowMessages and
' ShowMsgCenter create one MsgForm on first use and reuse it on every later call.
Imports System.Windows.Forms

Public Class Messages
    Private _BusinessID As String
    Private _SoftwareKey As String
    Private _Count As Integer
    Private _HasMessages As Boolean
    Private _MsgForm As MsgForm = Nothing

    Public Property BusinessID() As String
        Get
            Return _BusinessID
        End Get
        Set(ByVal value As String)
            _BusinessID = value
        End Set
    End Property

    Public Property SoftwareKey As String
        Get
            Return _SoftwareKey
        End Get
        Set(value As String)
            _SoftwareKey = value
        End Set
    End Property

    Public Property Count As String
        Get
            Return _Count
        End Get
        Set(ByVal value As String)
            _Count = value
        End Set
    End Property

    Public Property HasMessages() As Boolean
        Get
            Return _HasMessages
        End Get
        Set(ByVal value As Boolean)
            _HasMessages = value
        End Set
    End Property
    Public Sub New(ByVal businessid As Integer, softwarekey As String)
        Dim objws As New WS_Messages.WS_Messages
        _BusinessID = businessid.ToString
        _SoftwareKey = softwarekey
        ' This is the only place the flag is computed. A returned count of 0 or less gives False,
        ' and it is not refreshed unless a caller sets HasMessages.
        HasMessages = objws.HasMessages(businessid, softwarekey) > 0
    End Sub
    Public Sub ShowMessages()
        If HasMessages Then
            If _MsgForm Is Nothing Then
                'Message form
                _MsgForm = New MsgForm(_BusinessID, _SoftwareKey)
            End If
            ' The form's close button hides it rather than closing it, so this same instance can
            ' be shown again.
            _MsgForm.ShowDialog()
        End If
    End Sub
    ''' <summary>
    ''' Unlike ShowMessages, this opens the window even when HasMessages is False.
    ''' </summary>
    Public Sub ShowMsgCenter()
        If _MsgForm Is Nothing Then
            'Message form
            _MsgForm = New MsgForm(_BusinessID, _SoftwareKey)
        End If
        _MsgForm.ShowDialog()
    End Sub
End Class
