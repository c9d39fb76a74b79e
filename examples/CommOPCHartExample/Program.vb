' Tries CommOPCHart against the OPC DA server stand-in (stubs/OpcDa): connects to a HART
' block, runs two transactions with different commands, and disconnects.
' Argument: the block's tag (HART_TT_1 when left out).
Module Program
    Sub Main(ByVal Args() As String)
        Dim Sender As New CommOPCHart.VbDotNetEventSender
        Dim iManufacturer, iDevType, iDevID As Integer

        Sender.Connect(If(Args.Length > 0, Args(0), "HART_TT_1"), iManufacturer, iDevType, iDevID)
        Console.WriteLine("Manufacturer {0}, device type {1}, device ID {2}", iManufacturer, iDevType, iDevID)

        For Each sCommand As String In {"820D00", "82060105"}
            Dim sReply As String = ""
            Dim iRc As Integer = Sender.Transaction(sCommand, sReply)
            Console.WriteLine("Command {0}: return code {1}, reply {2}", sCommand, iRc, sReply)
        Next

        Sender.Disconnect()
    End Sub
End Module
