Imports System.IO
Imports System.Threading
Imports DordeTia
Imports Xunit

''' <summary>
''' Through cInterface, against the DF100 stand-in started in this process. The state machine's
''' state is module-wide, so these tests stay in one class, whose tests xunit runs one at a time.
''' </summary>
Public Class cInterfaceTests
    Implements IDisposable

    Private Const IP As String = "127.0.0.1"
    ' What the stand-in prints, one line for each message that it handles.
    Private Shared ReadOnly StandIn As New StringWriter
    Private ReadOnly oInterface As New cInterface
    Private sOut As String, iStatus, iResCode As Integer

    Shared Sub New()
        Console.SetOut(StandIn)
        DF100.Gateway.Start(IP, 5094)
    End Sub

    ''' <summary>
    ''' A failed Connect leaves its thread showing a message box. Two threads that draw message
    ''' boxes at once can crash Mono's Windows Forms, so the next test waits until this one is
    ''' drawn.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.Sleep(1000)
    End Sub

    Private Shared Function StandInLines() As String
        SyncLock Console.Out
            Return StandIn.ToString()
        End SyncLock
    End Function

    <Fact>
    Public Sub ConnectReachesTheDeviceByItsLongTag()
        Assert.True(oInterface.Connect(IP, "TT_101"))
        oInterface.Disconnect()
    End Sub

    <Fact>
    Public Sub TransactionHandsBackTheDevicesReply()
        Assert.True(oInterface.Connect(IP, "TT_101"))
        Assert.True(oInterface.Transaction(3, "0A0B0C", sOut, iStatus, iResCode))
        Assert.Equal("0A0B0C", sOut)
        oInterface.Disconnect()
    End Sub

    <Fact>
    Public Sub LiveListHandsBackEverySubDevice()
        Dim iNum As Integer, Manufacturer() As Long = {}, DevType() As Long = {}, DevID() As Long = {}, UnvCmdRev() As Long = {}, LongTag() As String = {}

        Assert.True(oInterface.LiveList(IP, iNum, Manufacturer, DevType, DevID, UnvCmdRev, LongTag))
        Assert.Equal(2, iNum)
        Assert.Equal({&H61L, &H62L}, Manufacturer)
        Assert.Equal({2L, 3L}, DevType)
        Assert.Equal({&H1B2L, &H2C3L}, DevID)
        Assert.Equal({7L, 7L}, UnvCmdRev)
        Assert.Equal({"TT_101", "PT_102"}, LongTag.Select(Function(s) s.TrimEnd()))

        Dim sAlone As String = Path.GetTempFileName()
        File.WriteAllText(sAlone, "DF100_ALONE 60 1F01 0000A4 07 0")
        DF100.Gateway.Start("127.0.0.3", 5094, sAlone)
        Assert.True(oInterface.LiveList("127.0.0.3", iNum, Manufacturer, DevType, DevID, UnvCmdRev, LongTag))
        Assert.Equal(0, iNum)
    End Sub

    <Fact>
    Public Sub KeepAliveGoesOutWhileTheSessionIsIdle()
        Assert.True(oInterface.Connect(IP, "TT_101"))
        Dim iMark As Integer = StandInLines().Length

        Assert.True(SpinWait.SpinUntil(Function() StandInLines().Substring(iMark).Contains("keep-alive"), 15000))
        Assert.True(oInterface.Transaction(3, "01", sOut, iStatus, iResCode))
        oInterface.Disconnect()
    End Sub

    <Fact>
    Public Sub DisconnectClosesTheSession()
        Assert.True(oInterface.Connect(IP, "TT_101"))
        Dim iMark As Integer = StandInLines().Length

        oInterface.Disconnect()
        Assert.Contains("session close", StandInLines().Substring(iMark))
    End Sub

    <Fact>
    Public Sub EveryResponseIsLoggedBesideTheDll()
        Dim sData As String = Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper()
        Assert.True(oInterface.Connect(IP, "TT_101"))
        Assert.True(oInterface.Transaction(3, sData, sOut, iStatus, iResCode))
        oInterface.Disconnect()

        ' The state machine holds the log open and unshared, which Mono enforces within a process.
        Dim Cat As New ProcessStartInfo("cat", Path.Combine(Path.GetDirectoryName(GetType(cInterface).Assembly.Location), "DF100Comm.log"))
        Cat.UseShellExecute = False
        Cat.RedirectStandardOutput = True
        Dim sLog As String = Process.Start(Cat).StandardOutput.ReadToEnd()
        Assert.Contains(String.Join(" ", Enumerable.Range(0, 4).Select(Function(i) sData.Substring(2 * i, 2))), sLog)
    End Sub

    <Fact>
    Public Sub TransactionIsSentAgainWhileTheDeviceIsBusy()
        Assert.True(oInterface.Connect(IP, "PT_102"))
        Dim iMark As Integer = StandInLines().Length
        Dim Watch As Stopwatch = Stopwatch.StartNew()

        Assert.True(oInterface.Transaction(3, "0102", sOut, iStatus, iResCode))
        Assert.Equal("0102", sOut)
        Assert.True(Watch.ElapsedMilliseconds >= 1000)
        Assert.Contains("answered busy", StandInLines().Substring(iMark))
        oInterface.Disconnect()
    End Sub

    <Fact>
    Public Sub ConnectFailsForAnUnknownTagAndForTheDF100sOwn()
        Assert.False(oInterface.Connect(IP, "NO_SUCH_TAG"))
        Assert.False(oInterface.Connect(IP, "DF100_GATEWAY"))
        oInterface.Disconnect()
    End Sub

    <Fact>
    Public Sub ConnectFailsWithNoDF100AtTheAddress()
        Assert.False(oInterface.Connect("127.0.0.2", "TT_101"))
    End Sub
End Class
