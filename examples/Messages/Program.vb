' Usage: Messages.exe [businessId [softwareKey]]   (the stand-in's data has messages for business 1001)
' The message centre's address comes from FIBranding.config (FI_CS_URL) beside the program.
Module Program

    <STAThread>
    Sub Main(args As String())
        Dim businessId As Integer = If(args.Length > 0, Integer.Parse(args(0)), 1001)
        Dim softwareKey As String = If(args.Length > 1, args(1), "")

        Dim msgs As New Messages(businessId, softwareKey)
        Console.WriteLine("Business " & businessId & (If(msgs.HasMessages, " has messages.", " has no messages.")))

        msgs.ShowMessages()   ' shows the message centre only when there are messages
        msgs.ShowMsgCenter()  ' shows it in any case
    End Sub

End Module
