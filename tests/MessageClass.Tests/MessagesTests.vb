Public Class MessagesTests

    ' The message service stand-in, started once; its data (data/messages.json) has two messages for
    ' business 1001 and none for 1002.
    Shared Sub New()
        Global.MessageClass.My.MySettings.Default("MessageClass_WS_Messages_WS_Messages") =
            StubServers.Server.Start() & "WebServices/ws/WS_Messages.asmx"
    End Sub

    <Fact>
    Public Sub HasMessagesForABusinessWithMessages()
        Assert.True(New Messages(1001, "ABCD-EFGH-IJKL-MNOP").HasMessages)
    End Sub

    <Fact>
    Public Sub NoMessagesForABusinessWithout()
        Assert.False(New Messages(1002, "ABCD-EFGH-IJKL-MNOP").HasMessages)
    End Sub

End Class
