' Tries DordeTia against a DF100 (or the stand-in in stubs/DF100): the live list, then a
' connection and a transaction to each of two devices by long tag.
' Arguments: the DF100's address, then the two long tags.
Module Program
    Sub Main(ByVal Args() As String)
        Dim sIP As String = If(Args.Length > 0, Args(0), "127.0.0.1")
        Dim Tags() As String = If(Args.Length > 2, {Args(1), Args(2)}, {"TT_101", "PT_102"})
        Dim DF100 As New DordeTia.cInterface
        Dim iNum As Integer, Manufacturer() As Long = {}, DevType() As Long = {}, DevID() As Long = {}, UnvCmdRev() As Long = {}, LongTag() As String = {}

        Console.WriteLine("Live list: " & DF100.LiveList(sIP, iNum, Manufacturer, DevType, DevID, UnvCmdRev, LongTag))
        For i As Integer = 0 To iNum - 1
            Console.WriteLine("  {0}: manufacturer {1:X2}, device type {2:X2}, device ID {3:X6}, revision {4}",
                              LongTag(i).Trim(), Manufacturer(i), DevType(i), DevID(i), UnvCmdRev(i))
        Next

        For Each sTag As String In Tags
            Console.WriteLine("Connect to " & sTag & ": " & DF100.Connect(sIP, sTag))
            Dim sOut As String = "", iStatus, iResCode As Integer
            Dim bDone As Boolean = DF100.Transaction(3, "0102", sOut, iStatus, iResCode)
            Console.WriteLine("  command 3: {0}, data {1}, status bytes {2:X2} {3:X2}", bDone, sOut, iStatus, iResCode)
            DF100.Disconnect()
        Next

        ' Under Mono the live list's thread, which still waits for the DF100, is aborted at exit and
        ' stops in its error handler's message box, which would hold the program open.
        End
    End Sub
End Module
