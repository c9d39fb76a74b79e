Imports System.Threading

''' <summary>
''' The class that a host program creates to talk HART-IP to a device behind the DF100.
''' The state machine makes its own instance (InitVariables), so its word that a job has ended
''' passes through the Shared events below.
''' </summary>
Public Class cInterface
    Private Const ConnectTimeMs As Integer = 10000
    Private Const TransactionTimeMs As Integer = 20000

    Private Shared ReadOnly EvConnect As New AutoResetEvent(False)
    Private Shared ReadOnly EvTransaction As New AutoResetEvent(False)
    Private Shared ReadOnly EvLiveList As New AutoResetEvent(False)

    Friend Sub EventConnect()
        EvConnect.Set()
    End Sub

    Friend Sub EventTransaction()
        EvTransaction.Set()
    End Sub

    Friend Sub EventLiveList()
        EvLiveList.Set()
    End Sub

    Private Sub StartThread()
        ThreadComm = New Thread(AddressOf ThreadTask)
        ThreadComm.IsBackground = True
        ThreadComm.Start()
    End Sub

    ''' <summary>
    ''' Returns True once connected to the HART device with this long tag, False when the DF100
    ''' can't be reached, no device has the tag, the tag is the DF100's own, or the wait runs out.
    ''' </summary>
    Public Function Connect(ByVal IP As String, ByVal LongTag As String) As Boolean
        sIP = IP
        sLongTagDevHART = LongTag
        sCOMMState = "CONECT"
        StartThread()

        Return EvConnect.WaitOne(ConnectTimeMs) And bConnectedDevHART
    End Function

    ''' <summary>
    ''' Sends HART command Command with Data (hex text, two digits per byte) to the connected
    ''' device, and hands back the reply's data (hex text) and its two status bytes.
    ''' </summary>
    Public Function Transaction(ByVal Command As Integer, ByVal Data As String, ByRef OutValue As String, ByRef Status As Integer, ByRef ResCode As Integer) As Boolean
        sCmdDevHART = GetByte(Hex(Command))
        sDataDevHART = Data
        bFlagTransaction = True

        Dim bDone As Boolean = EvTransaction.WaitOne(TransactionTimeMs)
        OutValue = sOutValueTr
        Status = iStatusDevHART
        ResCode = iResCodeDevHART

        Return bDone And bTransactionDevHART
    End Function

    ''' <summary>
    ''' Reads the DF100's sub-devices; element i of each array describes sub-device i + 1.
    ''' </summary>
    Public Function LiveList(ByVal IP As String, ByRef NumDevices As Integer, ByRef Manufacturer() As Long, ByRef DevType() As Long,
                             ByRef DevID() As Long, ByRef UnvCmdRev() As Long, ByRef LongTag() As String) As Boolean
        sIP = IP
        sCOMMState = "LIVE_LIST"
        StartThread()

        Dim bDone As Boolean = EvLiveList.WaitOne(ConnectTimeMs)
        ' lNumDevDetected counts the DF100 itself.
        NumDevices = Math.Max(lNumDevDetected - 1, 0)
        Manufacturer = SubDevices(lScanListManufacturer, NumDevices)
        DevType = SubDevices(lScanListDeviceType, NumDevices)
        DevID = SubDevices(lScanListDeviceID, NumDevices)
        UnvCmdRev = SubDevices(lScanListUnvCmdRev, NumDevices)
        LongTag = SubDevices(sScanListLongTag, NumDevices)

        Return bDone And bLiveList
    End Function

    Private Shared Function SubDevices(Of T)(ByVal ScanList() As T, ByVal NumDevices As Integer) As T()
        Dim Found(NumDevices - 1) As T
        Array.Copy(ScanList, 1, Found, 0, NumDevices)
        Return Found
    End Function

    ''' <summary>
    ''' Closes the session, and waits until the communication thread has ended, so that the next
    ''' Connect or LiveList starts clean and is not the thread that ThreadTask ends.
    ''' </summary>
    Public Sub Disconnect()
        sDISCONECTState = "REQ_DISCONECT"
        sCOMMState = "DISCONECT"
        ThreadComm?.Join(ConnectTimeMs)
    End Sub
End Class
