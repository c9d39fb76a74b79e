' Stand-in for an OPC DA 2.0 server and the HART device behind each of its blocks. There is no COM
' here: the servers "installed" and their blocks come from OpcServers.txt beside the program, and the
' server runs in the caller's process.
Imports System.IO
Imports System.Threading

Namespace Global.OpcCom
    Public Class ServerEnumerator
        Public Function GetAvailableServers(ByVal Spec As Opc.Specification) As Opc.Da.Server()
            Dim Servers As New Dictionary(Of String, Opc.Da.Server)
            Dim sFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OpcServers.txt")

            For Each sLine As String In File.ReadAllLines(sFile)
                Dim f() As String = sLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If f.Length < 4 OrElse f(0).StartsWith("#") Then Continue For
                If Not Servers.ContainsKey(f(0)) Then Servers.Add(f(0), New Opc.Da.Server(f(0)))
                Servers(f(0)).AddBlock(f(1), CInt(f(2)), CInt(f(3)))
            Next

            Return Servers.Values.ToArray()
        End Function
    End Class
End Namespace

Namespace Global.Opc.Da
    Public Class Server
        Private Const BufferSize As Integer = 64

        Public ReadOnly Property Name As String
        ' Current value of each item of each block, by item name.
        Friend ReadOnly Values As New Dictionary(Of String, Object)

        Friend Sub New(ByVal sName As String)
            Name = sName
        End Sub

        Friend Sub AddBlock(ByVal sBlock As String, ByVal iManufacturer As Integer, ByVal iDevType As Integer)
            Values(sBlock & ".HART_CMD") = New Byte(BufferSize - 1) {}
            Values(sBlock & ".HART_RESP") = New Byte(BufferSize - 1) {}
            Values(sBlock & ".HART_COM_STAT") = 0
            Values(sBlock & ".HART_ACTL_DEV_INFO.HART_MANUFACTURER_ID") = iManufacturer
            Values(sBlock & ".HART_ACTL_DEV_INFO.HART_DEVICE_TYPE") = iDevType
        End Sub

        ' The server runs in this process, so there is nothing to reach.
        Public Sub Connect()
        End Sub

        Public Sub Disconnect()
        End Sub

        Public Function CreateSubscription(ByVal State As SubscriptionState) As Subscription
            Return New Subscription(Me)
        End Function

        ''' <summary>
        ''' The HART device behind a block. A command is [delimiter, command, byte count, data]; the
        ''' reply is [acknowledge delimiter, command, byte count, response code 0, device status 0,
        ''' data echoed].
        ''' </summary>
        Friend Shared Function DeviceReply(ByVal Request() As Byte) As Byte()
            Dim Reply(BufferSize - 1) As Byte
            Dim iCount As Integer = Math.Min(Request(2), BufferSize - 5)
            Reply(0) = Request(0) Or CByte(4)
            Reply(1) = Request(1)
            Reply(2) = CByte(iCount + 2)
            Array.Copy(Request, 3, Reply, 5, iCount)
            Return Reply
        End Function
    End Class

    Public Class Subscription
        Implements IDisposable

        Private Shared iLastHandle As Integer

        Public Event DataChanged(ByVal subscriptionHandle As Object, ByVal requestHandle As Object, ByVal values() As ItemValueResult)

        Private ReadOnly oServer As Server
        Private ReadOnly oState As New SubscriptionState
        Private ReadOnly lItems As New List(Of Item)
        Public ReadOnly Property ServerHandle As Object = Interlocked.Increment(iLastHandle)

        Friend Sub New(ByVal Server As Server)
            oServer = Server
        End Sub

        Public ReadOnly Property Items As Item()
            Get
                Return lItems.ToArray()
            End Get
        End Property

        ''' <summary>
        ''' When the subscription turns active, every item's current value goes out through
        ''' DataChanged, on another thread.
        ''' </summary>
        Public Sub ModifyState(ByVal Masks As SubscriptionStateMask, ByVal State As SubscriptionState)
            If (Masks And SubscriptionStateMask.ClientHandle) <> 0 Then oState.ClientHandle = State.ClientHandle
            If (Masks And SubscriptionStateMask.Active) <> 0 AndAlso State.Active <> oState.Active Then
                oState.Active = State.Active
                Dim Names() As String = lItems.Select(Function(i) i.ItemName).ToArray()
                If State.Active Then ThreadPool.QueueUserWorkItem(Sub(o) Send(Names))
            End If
        End Sub

        Public Function AddItems(ByVal NewItems() As Item) As ItemResult()
            Dim Results As New List(Of ItemResult)
            For Each i As Item In NewItems
                Dim bHeld As Boolean = oServer.Values.ContainsKey(i.ItemName)
                If bHeld Then lItems.Add(New Item With {.ItemName = i.ItemName})
                Results.Add(New ItemResult With {.ItemName = i.ItemName, .ResultID = If(bHeld, ResultID.S_OK, ResultID.E_UNKNOWN_ITEM_NAME)})
            Next
            Return Results.ToArray()
        End Function

        Public Function RemoveItems(ByVal OldItems() As ItemIdentifier) As IdentifiedResult()
            Return OldItems.Select(Function(i) Result(i.ItemName, lItems.RemoveAll(Function(x) x.ItemName = i.ItemName) > 0)).ToArray()
        End Function

        ''' <summary>
        ''' Stores each value and calls Callback. A command written to a block's HART_CMD is then
        ''' answered by its device: HART_COM_STAT goes to 1, HART_RESP takes the reply, and
        ''' HART_COM_STAT goes back to 0, each through DataChanged in that order.
        ''' </summary>
        Public Function Write(ByVal NewValues() As ItemValue, ByVal RequestHandle As Object, ByVal Callback As WriteCompleteEventHandler, ByRef Request As IRequest) As IdentifiedResult()
            Dim Results As New List(Of IdentifiedResult)
            Dim Commands As New List(Of ItemValue)
            For Each v As ItemValue In NewValues
                Dim bHeld As Boolean = lItems.Exists(Function(x) x.ItemName = v.ItemName)
                If bHeld Then oServer.Values(v.ItemName) = v.Value
                If bHeld And v.ItemName.EndsWith(".HART_CMD") Then Commands.Add(v)
                Results.Add(Result(v.ItemName, bHeld))
            Next
            Callback(RequestHandle, Results.ToArray())

            For Each v As ItemValue In Commands
                Dim sBlock As String = v.ItemName.Substring(0, v.ItemName.Length - ".HART_CMD".Length)
                Dim Reply() As Byte = Server.DeviceReply(v.Value)
                ThreadPool.QueueUserWorkItem(Sub(o)
                                                 Update(sBlock & ".HART_COM_STAT", 1)
                                                 Update(sBlock & ".HART_RESP", Reply)
                                                 Update(sBlock & ".HART_COM_STAT", 0)
                                             End Sub)
            Next
            Return Results.ToArray()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            lItems.Clear()
            oState.Active = False
        End Sub

        Private Shared Function Result(ByVal sName As String, ByVal bDone As Boolean) As IdentifiedResult
            Return New IdentifiedResult With {.ItemName = sName, .ResultID = If(bDone, ResultID.S_OK, ResultID.E_UNKNOWN_ITEM_NAME)}
        End Function

        Private Sub Update(ByVal sName As String, ByVal Value As Object)
            oServer.Values(sName) = Value
            Send(sName)
        End Sub

        Private Sub Send(ByVal ParamArray Names() As String)
            RaiseEvent DataChanged(oState.ClientHandle, Nothing, Names.Select(Function(n) New ItemValueResult With {
                .ItemName = n, .Value = oServer.Values(n), .Quality = New Quality With {.QualityBits = qualityBits.good}}).ToArray())
        End Sub
    End Class
End Namespace
