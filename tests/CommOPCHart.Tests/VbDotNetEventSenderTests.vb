Imports CommOPCHart
Imports Xunit

''' <summary>
''' Through VbDotNetEventSender, against the OPC DA server stand-in and the blocks in
''' OpcServers.txt. Each Connect waits its full 15 s, so the jobs share one connection.
''' </summary>
Public Class VbDotNetEventSenderTests
    Private ReadOnly Sender As New VbDotNetEventSender
    Private iManufacturer, iDevType, iDevID As Integer

    <Fact>
    Public Sub ConnectTransactionAndDisconnectReachTheBlocksDevice()
        Dim sReply As String = ""

        Assert.True(Sender.Connect("HART_PT_2", iManufacturer, iDevType, iDevID))
        Assert.Equal({96, 12, 0}, {iManufacturer, iDevType, iDevID})

        Assert.Equal(0, Sender.Transaction("820D00", sReply))
        Assert.Equal("860D020000" & New String("0"c, 92), sReply)
        Assert.Equal(0, Sender.Transaction("82060105", sReply))
        Assert.Equal("860603000005" & New String("0"c, 90), sReply)

        Assert.True(Sender.Disconnect())
    End Sub
End Class
