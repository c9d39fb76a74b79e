' Drives HART command and response exchanges with a field device through an OPC DA 2.0 server.
' Connect finds the server, subscribes to the block's HART_CMD, HART_RESP, HART_COM_STAT,
' manufacturer and device-type items, and copies the identifiers that DataChanged fills in back to
' the caller. Transaction writes command bytes to HART_CMD and blocks on semaphores that
' objSubscription_DataChanged releases: SmpTransaction when HART_COM_STAT returns to 0, and
' SmpWaitData when a new HART_RESP arrives. The flags bFlagEvent and bFlagWaitData are shared
' between the caller's thread and the callback, and they decide which release happens. Connect
' must run before Transaction and Disconnect.
Imports System
Imports System.Runtime.InteropServices
Imports Opc
Imports Opc.Da
Imports System.Threading

''' <summary>
''' ComSourceInterfaces binds the public TheEvent event to _DEventInterface so COM clients can sink
''' it, and AutoDual exposes the public members to COM through a dual interface.
''' </summary>
<Guid("BFA2B6BD-8FEA-47a2-B91A-5B77C7197293")> _
<ComSourceInterfaces(GetType(_DEventInterface))> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class VbDotNetEventSender


    Public Enum enumOPCQuality
        none = 0
        bad = 1
        good = 2
    End Enum
    Public Event TheEvent(ByVal msg As String)

    Private m_OPCServer As Opc.Da.Server
    Private objState As New Opc.Da.SubscriptionState
    Private ItemIdentifier As Opc.ItemIdentifier
    Private arrTags() As String
    Private WithEvents objSubscription As Da.Subscription

    'Variables para almacenar data de valores
    Private OPC_HART_CMD_Value As Da.ItemValue = Nothing
    Private OPC_HART_RESP_Value As Da.ItemValue = Nothing
    Private OPC_HART_IND_Value As Da.ItemValue = Nothing
    Private m_Values As New Dictionary(Of String, Da.ItemValueResult)

    ' Esta bandera controla si espero por la respuesta desde el servidor.
    Private bFlagEvent As Boolean
    Private sHartResp As String
    ''' <summary>
    ''' Holds the most recent HART_RESP hex string, so a COM_STAT completion can publish the
    ''' response that arrived before it.
    ''' </summary>
    Private sLastHartResp As String
    ''' <summary>
    ''' Each Connect replaces them. Each starts at count 0 and allows at most 3, so a fourth
    ''' pending Release throws SemaphoreFullException.
    ''' </summary>
    Private SmpTransaction As Semaphore
    Private SmpWaitData As Semaphore
    Private SmpConnect As Semaphore

    Private iManufacturer As Integer
    Private iDevType As Integer
    Private iDevID As Integer

    ''' <summary>
    ''' DataChanged compares incoming item names against this prefix, so changing it after Connect
    ''' stops items from matching.
    ''' </summary>
    Public sHARTTag As String

    ''' <summary>
    ''' When true, each HART_RESP update releases SmpWaitData.
    ''' </summary>
    Public bFlagWaitData As Boolean

    Public PathFile = My.Application.Info.DirectoryPath & "\ComOPCHart.log"

    ''' <summary>
    ''' Resets per-connection state; sHartResp starts as "Timeout", the value Transaction reads as
    ''' no response.
    ''' </summary>
    Private Sub Initialize()
        bFlagEvent = False
        iManufacturer = 0
        iDevType = 0
        iDevID = 0
        sHartResp = "Timeout"
        bFlagWaitData = True

        ' Fresh semaphores drop any releases left over from an earlier connection.
        SmpConnect = New Semaphore(0, 3)
        SmpTransaction = New Semaphore(0, 3)
        SmpWaitData = New Semaphore(0, 3)
    End Sub

    ''' <summary>
    ''' Always returns True; when the server is absent it shows a message box, and the ByRef outputs
    ''' get the zeros set by Initialize.
    ''' </summary>
    Function Connect(ByVal sHARTTagBlock As String, ByRef Manufacturer As Integer, ByRef DevType As Integer, ByRef DevID As Integer) As Boolean
        sHARTTag = sHARTTagBlock
        Initialize()

        Dim discovery As OpcCom.ServerEnumerator = New OpcCom.ServerEnumerator
        Dim servers As ArrayList = New ArrayList
        servers.AddRange(discovery.GetAvailableServers(Opc.Specification.COM_DA_20))

        Dim bSmarDIServerIsInstalled As Boolean = False
        Dim TheOPCServer As Opc.Da.Server
        ' Chequeo si la libreria OPC de Smar esta instalada en el PC.
        For Each TheOPCServer In servers
            ' If several entries match, the last one is kept.
            If TheOPCServer.Name = "Smar.hseoleserver.0" Then
                bSmarDIServerIsInstalled = True
                Me.m_OPCServer = TheOPCServer
            End If
        Next

        servers.Clear()
        servers = Nothing

        If bSmarDIServerIsInstalled = True Then
            '//Connect to the given OPC server.
            Me.m_OPCServer.Connect()
            Me.arrTags = New String() {Me.sHARTTag & ".HART_CMD", Me.sHARTTag & ".HART_RESP", Me.sHARTTag & ".HART_COM_STAT", _
                                        Me.sHARTTag & ".HART_ACTL_DEV_INFO.HART_MANUFACTURER_ID", Me.sHARTTag & ".HART_ACTL_DEV_INFO.HART_DEVICE_TYPE"}
            startMonitoring(Me.arrTags)

            ' Blocks for up to 15 s; during this wait DataChanged can store the manufacturer and
            ' device type that are copied out below.
            SmpConnect.WaitOne(15000)
        Else

            MsgBox("The given OPC server progId isn't installed.", MsgBoxStyle.OkOnly, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        End If

        Manufacturer = iManufacturer
        DevType = iDevType
        ' iDevID is only ever set to 0 in Initialize, so DevID is returned as 0.
        DevID = iDevID
        Return True
    End Function

    ''' <summary>
    ''' Needs a prior Connect that found the server, since it uses arrTags, objSubscription and
    ''' m_OPCServer; items are removed by name before the subscription is disposed and the server
    ''' disconnected.
    ''' </summary>
    Function Disconnect() As Boolean
        Dim Items As New System.Collections.ArrayList
        For Each strTag As String In Me.arrTags
            Dim item As New Da.Item()
            item.ItemName = strTag
            Items.Add(item)
        Next

        'Remov saved subscription items.
        If Items.Count > 0 Then
            objSubscription.RemoveItems(CType(Items.ToArray(GetType(Da.Item)), Da.Item()))

        End If

        objSubscription.Dispose()
        Me.m_OPCServer.Disconnect()

        Return True
    End Function

    ''' <summary>
    ''' Creates the subscription inactive with a 50 ms update rate, adds the items, and only then
    ''' sets it active.
    ''' </summary>
    Sub startMonitoring(ByRef arrParameters() As String)

        Me.objState.Active = False
        Me.objState.UpdateRate = 50
        Me.objSubscription = Me.m_OPCServer.CreateSubscription(objState)
        ' The subscription's own server handle is reused as its client handle.
        Me.objState.ClientHandle = objSubscription.ServerHandle
        objSubscription.ModifyState(Da.SubscriptionStateMask.ClientHandle, objState)

        Dim Items As New System.Collections.ArrayList
        For Each strTag As String In arrParameters
            Dim item As New Da.Item()
            item.ItemName = strTag
            Items.Add(item)
        Next

        ' add the item to the subscription.
        If Items.Count > 0 Then
            Dim results As Da.ItemResult() = Me.objSubscription.AddItems(CType(Items.ToArray(GetType(Da.Item)), Da.Item()))

            ' check for errors.
            Dim bAddPar As Boolean = True
            Dim strAddError As String
            If Not IsNothing(results) Then
                For Each result As Da.ItemResult In results
                    ' Each failure overwrites strAddError, so only the last failing item is
                    ' reported, and activation still goes ahead.
                    If result.ResultID.Code <> 0 Then
                        strAddError = "Error adding parameter " & result.ItemName & " to DA Server. (ERROR:" & result.ResultID.Name.Name & "). Check if tags were exported properly."
                        bAddPar = False
                    End If
                Next
            End If
            If Not bAddPar Then MsgBox(strAddError, MsgBoxStyle.OkOnly, System.Reflection.MethodInfo.GetCurrentMethod.Name)

            Me.objState.Active = True
            objSubscription.ModifyState(Opc.Da.SubscriptionStateMask.Active, objState)

        End If

    End Sub

    ''' <summary>
    ''' Callback passed to Write; it does nothing, so write outcomes are read from Write's return
    ''' value instead.
    ''' </summary>
    Private Sub OnWriteComplete(ByVal clientHandle As Object, ByVal results As Opc.IdentifiedResult())

    End Sub

    ''' <summary>
    ''' Runs on the OPC callback thread; it stores device identifiers, rebuilds the response string,
    ''' and releases the semaphores that Transaction waits on.
    ''' </summary>
    Private Sub objSubscription_DataChanged(ByVal subscriptionHandle As Object, ByVal requestHandle As Object, ByVal values() As Da.ItemValueResult) Handles objSubscription.DataChanged
        ' Map the data values to the display.
        Dim quality As enumOPCQuality

        For Each itemValue As Da.ItemValueResult In values
            quality = IIf((itemValue.Quality.QualityBits And Opc.Da.qualityBits.good) = Opc.Da.qualityBits.good, enumOPCQuality.good, enumOPCQuality.bad)

            If itemValue.ItemName = Me.sHARTTag & ".HART_ACTL_DEV_INFO.HART_MANUFACTURER_ID" Then
                Me.iManufacturer = itemValue.Value
            ElseIf itemValue.ItemName = Me.sHARTTag & ".HART_ACTL_DEV_INFO.HART_DEVICE_TYPE" Then
                Me.iDevType = itemValue.Value
            ElseIf itemValue.ItemName = Me.sHARTTag & ".HART_CMD" Then
                OPC_HART_CMD_Value = itemValue
            ElseIf itemValue.ItemName = Me.sHARTTag & ".HART_RESP" Then
                OPC_HART_RESP_Value = itemValue
                Me.sHartResp = ""
                ' Formats elements 0 through 50 (51 bytes) as two hex digits each, padding
                ' one-digit values: bytes 5 and 171 become "05" and "AB", which gives a
                ' 102-character string.
                For i As Integer = 0 To 50

                    If Len(Hex(itemValue.Value(i))) = 1 Then
                        Me.sHartResp = sHartResp & "0" & Hex(itemValue.Value(i))
                    Else
                        Me.sHartResp = sHartResp & Hex(itemValue.Value(i))
                    End If

                Next

                Me.sLastHartResp = Me.sHartResp

                ' False while a transaction waits on HART_COM_STAT, so response updates then do
                ' not count toward SmpWaitData. A full SmpWaitData already tells of a response.
                If Me.bFlagWaitData Then
                    Try
                        SmpWaitData.Release()
                    Catch ex As SemaphoreFullException
                    End Try
                End If

            ElseIf itemValue.ItemName = Me.sHARTTag & ".HART_COM_STAT" Then

                ' A COM_STAT of 0 ends a pending transaction: the last response is published and
                ' Transaction's 20 s wait is released. Updates that arrive with no pending
                ' transaction are ignored.
                If Me.bFlagEvent = True Then
                    If itemValue.Value = 0 Then
                        Me.bFlagEvent = False
                        Me.sHartResp = Me.sLastHartResp
                        SmpTransaction.Release()
                    End If
                End If


            End If

        Next


    End Sub

    ''' <summary>
    ''' sValue is hex text, two digits per byte. Returns 0 on a reply, and -1 on "Timeout" or a
    ''' rejected write. Any exception shows a message box and returns -1 with sOutValue unchanged.
    ''' </summary>
    Public Function Transaction(ByVal sValue As String, ByRef sOutValue As String) As Integer

        Try
            Dim itemHart As String
            Dim ItemValue As Da.Item = Me.findCurrentItem(itemHart)
            ' Starts from the last HART_CMD value that DataChanged stored; its Value array
            ' receives the command bytes.
            Dim value As New Da.ItemValue(OPC_HART_CMD_Value)

            ' Comando para lee Exadecimal
            itemHart = Me.sHARTTag & ".HART_CMD"

            ' HART Tranaction
            Me.sHartResp = "Timeout"
            Dim iRc As Integer = -1


            ' Set before the write so the COM_STAT and HART_RESP updates it triggers go to
            ' SmpTransaction rather than SmpWaitData.
            Me.bFlagEvent = True
            Me.bFlagWaitData = False

            ' Only the value is written, without quality or timestamp.
            value.QualitySpecified = False
            value.TimestampSpecified = False

            ' Set the value to write.
            Dim x As Integer = 0
            ' Byte i is read from character position 2i-1 (i + x, where x = i-1): for "0A1B", "0A"
            ' gives 10 and "1B" gives 27.
            For i As Integer = 1 To Len(sValue) / 2
                value.Value(i - 1) = Convert.ToByte(Mid(sValue, i + x, 2), 16)
                x = x + 1
            Next

            ' write the new item value.
            Dim errors As Opc.IdentifiedResult() = Nothing
            Dim mIRequest As Opc.IRequest = Nothing
            Dim mTransactionID As Integer = 0

            errors = Me.objSubscription.Write(New Da.ItemValue() {value},
             mTransactionID, New Da.WriteCompleteEventHandler(AddressOf OnWriteComplete), mIRequest)

            ' Waits up to 20 s for DataChanged to see HART_COM_STAT return to 0; on timeout
            ' sHartResp is still "Timeout".
            SmpTransaction.WaitOne(20000)
            Me.bFlagEvent = False

            ' Se chequean respuestas
            If (Mid(sValue, 3, 2) <> Mid(sHartResp, 3, 2)) Then


                ' Characters 3-4 hold the second byte. If the response's second byte differs from
                ' the command's, or the response is "Timeout", the response is discarded and the
                ' code waits up to 5 s for the next HART_RESP update, which overwrites sHartResp.
                Me.sHartResp = "Timeout"
                Me.bFlagWaitData = True
                SmpWaitData.WaitOne(5000)


            End If

            Dim result As Boolean = True
            Dim message As String = ""

            ' check for errors.

            For Each e As Opc.IdentifiedResult In errors
                ' Write results are checked only after the response waits, and only the last
                ' failing item's message is shown.
                If e.ResultID.Code <> 0 Then
                    message = "[FAIL] Error writing to parameter " & e.ItemName & " to DA Server. (ERROR:" & e.ResultID.Name.Name & " Code : )" & e.ResultID.Code & "."
                    result = False
                Else
                    Console.WriteLine("Success!")
                End If
            Next
            If Not result Then MsgBox(message)

            sOutValue = Me.sHartResp

            iRc = 0
            ' Returns 0 only when a response was captured and every write result had code 0.
            If (sHartResp = "Timeout" Or Not result) Then
                iRc = -1

            End If

            Transaction = iRc

            Exit Function
        Catch ex As Exception
            MsgBox(ex.Message)
            Transaction = -1
        End Try

    End Function

    ''' <summary>
    ''' Returns the subscription item whose name matches exactly, or Nothing.
    ''' </summary>
    Private Function findCurrentItem(ByVal strItemValue As String) As Da.Item

        For Each item As Da.Item In objSubscription.Items
            If item.ItemName = strItemValue Then
                Return item
            End If
        Next

        Return Nothing

    End Function
    ''' <summary>
    ''' Parameterless constructor, as COM creation needs; all state is set up by Connect.
    ''' </summary>
    Sub New()
    End Sub

End Class
