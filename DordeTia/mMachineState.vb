''' <summary>
''' Runs a HART-IP conversation with a DF100 unit as a polling state machine. ThreadTask loops while
''' bTCPIPConnected is True and, from sCOMMState and its sub-state, calls HartIP_SendMessage or
''' HartIP_WaitResponse. A request state sends a hex message through o_TcpIP and moves to its paired
''' response state. A response state reads one reply, lets TreatResponse decode it into shared
''' variables, then checks those values to choose the next state or report through o_Interface.
''' InitVariables must run first because it opens the connection, seeds the sub-states and creates
''' o_Interface.
''' </summary>
Module mMachineState
    Dim o_Interface As cInterface

    Public o_TcpIP As New cTcpIP
    Public PathFile = (My.Application.Info.DirectoryPath & "\DF100Comm.log")
    ''' <summary>
    ''' FileMode.Create truncates any existing log at this path when the module's fields are first
    ''' initialized.
    ''' </summary>
    Public fs As System.IO.FileStream = System.IO.File.Open(PathFile,
    System.IO.FileMode.Create, System.IO.FileAccess.Write)
    Public sr As New System.IO.StreamWriter(fs)
    ''' <summary>
    ''' Started in InitVariables and reset through ChangeIdleTime each time a keep-alive goes out.
    ''' </summary>
    Dim o_Time As New cTime

    ''' <summary>
    ''' Each pass through StartThread performs one send or one receive step for the current state
    ''' and jumps back. Progress therefore depends on those steps rewriting the state strings. A
    ''' runtime error goes to Err_Handler.
    ''' </summary>
    Public Sub ThreadTask()
        On Error GoTo Err_Handler
        InitVariables()

        ' Enquanto estiver conetado ao DF100
StartThread:
        ' InitVariables clears this flag before calling ConnectTcpIP, so the loop runs only if it
        ' is True again by the time it is tested here. Once it reads False, control falls through
        ' to the closing step.
        If (bTCPIPConnected = True) Then

            ' Comunicação com o DF100
            Select Case sCOMMState
                Case "CONECT"
                    Select Case sCONECTState
                        ' Request states send and advance to their response state; response states
                        ' read one reply.
                        Case "INITIATE_REQUEST", "REQ_IDENTIFY_DF100", "REQ_IDENTIFY_DEVICE_HART"
                            Call HartIP_SendMessage()
                        Case "INITIATE_RESPONSE", "RESP_IDENTIFY_DF100", "RESP_IDENTIFY_DEVICE_HART"
                            Call HartIP_WaitResponse()
                    End Select
                Case "DISCONECT"
                    Select Case sDISCONECTState
                        Case "REQ_DISCONECT"
                            Call HartIP_SendMessage()
                        Case "RESP_DISCONECT"
                            Call HartIP_WaitResponse()
                    End Select
                Case "TRANSACTION"
                    Select Case sTRANSACTIONState
                        Case "REQ_PASSTROUGH"
                            ' Without a pending transaction the state switches to the keep-alive
                            ' path. HartIP_SendMessage switches it back unless bIdleTime is set,
                            ' so the two states alternate until bFlagTransaction or bIdleTime
                            ' becomes True.
                            If (bFlagTransaction = True) Then
                                Call HartIP_SendMessage()
                            Else
                                sTRANSACTIONState = "REQ_IDLE_COMM"
                            End If
                        ' FINISH_TRANSACTION needs no case here because it is set and consumed
                        ' within a single HartIP_WaitResponse call.
                        Case "RESP_PASSTROUGH", "RESP_IDLE_COMM"
                            Call HartIP_WaitResponse()
                        Case "REQ_IDLE_COMM"
                            Call HartIP_SendMessage()
                    End Select
                Case "LIVE_LIST"
                    Select Case sLIVELISTState
                        Case "INITIATE_REQUEST", "REQ_IDENTIFY_DF100", "REQ_READ_IO_SYSTEM", "REQ_IDENTIFY_SUBDEVICES"
                            Call HartIP_SendMessage()
                        Case "INITIATE_RESPONSE", "RESP_IDENTIFY_DF100", "RESP_READ_IO_SYSTEM", "RESP_IDENTIFY_SUBDEVICES"
                            Call HartIP_WaitResponse()
                    End Select
            End Select

            GoTo StartThread ' Reset method
        End If

        ' Thread Closing
        On Error GoTo 0
        ' Error handling is switched off first, so whatever Abort raises propagates instead of
        ' reaching Err_Handler.
        ThreadComm.Abort()

        Exit Sub

' Shows the error text and returns, which ends the loop without the abort step above.
Err_Handler:

        MsgBox(Err.Description, vbCritical, "Message Error - Method: ThreadTask")
    End Sub

    ''' <summary>
    ''' Each message is a hex string made of these parts in order: a four-byte header whose third
    ''' byte is the message ID, the sequence number from GetSequenceNumber, a two-byte byte-count
    ''' field, and any HART frame followed by its check byte. After sending, the sub-state moves
    ''' straight to its response counterpart.
    ''' </summary>
    Private Sub HartIP_SendMessage()
        On Error GoTo Err_Handler
        Dim sCheckByte As String

        Select Case sCOMMState
            Case "CONECT" ' ************************************ CONNECTION *********************************************

                Select Case sCONECTState
                    Case "INITIATE_REQUEST"
                        o_TcpIP.SendData(sHdrInitiate & GetSequenceNumber() & "000d010002bf20")

                        sCONECTState = "INITIATE_RESPONSE"

                    Case "REQ_IDENTIFY_DF100"
                        ' The check byte covers only the frame text after the count field, here
                        ' the same literal that is sent.
                        o_TcpIP.SendData(sHdrPassTrough & GetSequenceNumber() & "000d02800000" & CalcCheckByte("02800000"))

                        sCONECTState = "RESP_IDENTIFY_DF100"

                    Case "REQ_IDENTIFY_DEVICE_HART"
                        ' The check byte is computed over exactly the text sent after the count
                        ' field on the next line, so both strings must change together. Command 4d
                        ' is 77, the value the reply check expects. The address is the one
                        ' captured from the DF100 identify reply.
                        sCheckByte = CalcCheckByte(thphdelimiter & sLongaddrDF100(1) & sLongaddrDF100(2) & sLongaddrDF100(3) & sLongaddrDF100(4) & sLongaddrDF100(5) & "4d2b00000f8280000000001520" & GetLongTag())
                        o_TcpIP.SendData(sHdrPassTrough & GetSequenceNumber() & "003c" & thphdelimiter & sLongaddrDF100(1) & sLongaddrDF100(2) & sLongaddrDF100(3) & sLongaddrDF100(4) & sLongaddrDF100(5) & "4d2b00000f8280000000001520" & GetLongTag() & sCheckByte)

                        sCONECTState = "RESP_IDENTIFY_DEVICE_HART"
                End Select

            Case "DISCONECT" ' ************************************ DISCONNECT *********************************************

                Select Case sDISCONECTState
                    Case "REQ_DISCONECT"
                        ' HartIP_WaitResponse closes the socket only when the reply carries
                        ' message ID 1.
                        o_TcpIP.SendData(sHdrClose & GetSequenceNumber() & "0008")

                        sDISCONECTState = "RESP_DISCONECT"
                End Select

            Case "TRANSACTION" ' ************************************ TRANSACTION *********************************************

                Select Case sTRANSACTIONState
                    Case "REQ_PASSTROUGH" ' SEND PASSTROUGH with command DEVICE HART

                        ' The target address sLongaddrDevHART is filled only by the connect
                        ' sequence's device identify reply, so a transaction relies on a completed
                        ' connect.
                        sCheckByte = CalcCheckByte(thphdelimiter & sLongaddrDF100(1) & sLongaddrDF100(2) & sLongaddrDF100(3) & sLongaddrDF100(4) & sLongaddrDF100(5) &
                                                   "4d" &
                                                   GetByteCount("CMDHART") &
                                                   "00001482" &
                                                   sLongaddrDevHART(1) & sLongaddrDevHART(2) & sLongaddrDevHART(3) & sLongaddrDevHART(4) & sLongaddrDevHART(5) &
                                                   sCmdDevHART & GetByteCountAndData())

                        ' This must join the same pieces in the same order as sCheckByte above.
                        ' GetByteCount("MESSAGE") supplies the count field that the fixed messages
                        ' give as a literal.
                        o_TcpIP.SendData(sHdrPassTrough & GetSequenceNumber() & GetByteCount("MESSAGE") &
                                         thphdelimiter & sLongaddrDF100(1) & sLongaddrDF100(2) & sLongaddrDF100(3) & sLongaddrDF100(4) & sLongaddrDF100(5) &
                                         "4d" &
                                         GetByteCount("CMDHART") &
                                         "00001482" &
                                         sLongaddrDevHART(1) & sLongaddrDevHART(2) & sLongaddrDevHART(3) & sLongaddrDevHART(4) & sLongaddrDevHART(5) &
                                         sCmdDevHART & GetByteCountAndData() & sCheckByte)

                        sTRANSACTIONState = "RESP_PASSTROUGH"

                    Case "REQ_IDLE_COMM" ' SEND KEEP ALIVE TO DF100

                        ' A keep-alive goes out only when no transaction is pending and bIdleTime
                        ' is True. This module clears bIdleTime in InitVariables and never sets
                        ' it.
                        If (bFlagTransaction = False And bIdleTime = True) Then
                            o_Time.ChangeIdleTime()
                            o_TcpIP.SendData(sHdrKeepAlive & GetSequenceNumber() & "0008")
                            sTRANSACTIONState = "RESP_IDLE_COMM"
                        Else
                            sTRANSACTIONState = "REQ_PASSTROUGH"
                        End If
                End Select

            Case "LIVE_LIST" ' ************************************ LIVE_LIST *********************************************

                Select Case sLIVELISTState
                    Case "INITIATE_REQUEST"
                        o_TcpIP.SendData(sHdrInitiate & GetSequenceNumber() & "000d010002bf20")
                        sLIVELISTState = "INITIATE_RESPONSE"
                    Case "REQ_IDENTIFY_DF100"
                        o_TcpIP.SendData(sHdrPassTrough & GetSequenceNumber() & "000d02800000" & CalcCheckByte("02800000"))
                        sLIVELISTState = "RESP_IDENTIFY_DF100"
                    Case "REQ_READ_IO_SYSTEM"
                        sCheckByte = CalcCheckByte(thphdelimiter & sLongaddrDF100(1) & sLongaddrDF100(2) & sLongaddrDF100(3) & sLongaddrDF100(4) & sLongaddrDF100(5) & "4a00")
                        o_TcpIP.SendData(sHdrPassTrough & GetSequenceNumber() & "0011" & thphdelimiter & sLongaddrDF100(1) & sLongaddrDF100(2) & sLongaddrDF100(3) & sLongaddrDF100(4) & sLongaddrDF100(5) & "4a00" & sCheckByte)
                        sLIVELISTState = "RESP_READ_IO_SYSTEM"
                    Case "REQ_IDENTIFY_SUBDEVICES"
                        ' lCntDevScan starts at 1 after the I/O system read and is incremented
                        ' after each send. With lNumDevDetected = 3, indexes 1 and 2 are queried.
                        If (lNumDevDetected > lCntDevScan) Then
                            sCheckByte = CalcCheckByte(thphdelimiter & sLongaddrDF100(1) & sLongaddrDF100(2) & sLongaddrDF100(3) & sLongaddrDF100(4) & sLongaddrDF100(5) & "5402" & GetTwoBytes(Hex(lCntDevScan)))
                            o_TcpIP.SendData(sHdrPassTrough & GetSequenceNumber() & "0013" & thphdelimiter & sLongaddrDF100(1) & sLongaddrDF100(2) & sLongaddrDF100(3) & sLongaddrDF100(4) & sLongaddrDF100(5) & "5402" & GetTwoBytes(Hex(lCntDevScan)) & sCheckByte)
                            sLIVELISTState = "RESP_IDENTIFY_SUBDEVICES"
                            lCntDevScan = lCntDevScan + 1
                        Else
                            ' This branch is reached only when lNumDevDetected is 0 or 1 right
                            ' after the I/O system read; later completions happen in
                            ' HartIP_WaitResponse. The state goes directly to RESP_DISCONECT, so
                            ' REQ_DISCONECT's close request is not sent.
                            bLiveList = True
                            sCOMMState = "DISCONECT"
                            sDISCONECTState = "RESP_DISCONECT"
                            o_Interface.EventLiveList()
                        End If
                End Select
        End Select

        Exit Sub

Err_Handler:

        MsgBox(Err.Description, vbCritical, "Message Error - Method: SendMessage")
    End Sub

    ''' <summary>
    ''' TreatResponse runs before the Select and may rewrite the sub-state. This is how
    ''' RESP_PASSTROUGH becomes FINISH_TRANSACTION and is handled in the same call. Accepted replies
    ''' need message type 1, status 0 and the request's message ID: 0 for initiate, 1 for close, 2
    ''' for keep-alive, 3 for pass-through.
    ''' </summary>
    Private Sub HartIP_WaitResponse()
        On Error GoTo Err_Handler

        TreatResponse(o_TcpIP.ReadData())

        Select Case sCOMMState
            Case "CONECT" ' Connection

                Select Case sCONECTState
                    Case "INITIATE_RESPONSE"
                        ' The reply's sequence number must equal lSeqNumber minus 2. On failure
                        ' the sub-state stays INITIATE_RESPONSE, so the next pass reads another
                        ' reply after EventConnect fires.
                        If (rhmessagetype = 1 And rhmessageID = 0 And rhstatus = 0 And rhsequencenum = lSeqNumber - 2) Then
                            sCONECTState = "REQ_IDENTIFY_DF100"
                        Else
                            bConnectedDevHART = False
                            o_Interface.EventConnect()
                        End If
                        Exit Select
                    Case "RESP_IDENTIFY_DF100"
                        If (rhmessagetype = 1 And rhmessageID = 3 And rhstatus = 0 And rhphdelimiter = 6 And rhphcommand = 0 And rhphbytecount = 24) Then
                            sCONECTState = "REQ_IDENTIFY_DEVICE_HART"
                        Else
                            bConnectedDevHART = False
                            o_Interface.EventConnect()
                        End If
                        Exit Select
                    Case "RESP_IDENTIFY_DEVICE_HART"
                        ' 77 matches the 4d command that was sent. Delimiter 134 replies place the
                        ' command at offset 14, as decoded in TreatResponse.
                        If (rhmessagetype = 1 And rhmessageID = 3 And rhstatus = 0 And rhphdelimiter = 134 And rhphcommand = 77 And rhphbytecount = 36) Then
                            ' Equal addresses mean the identified device is the DF100 itself, so
                            ' bConnectedDevHART stays False even on success.
                            If (sLongaddrDF100(1) = sLongaddrDevHART(1) And sLongaddrDF100(2) = sLongaddrDevHART(2) And sLongaddrDF100(3) = sLongaddrDevHART(3) And sLongaddrDF100(4) = sLongaddrDevHART(4) And sLongaddrDF100(5) = sLongaddrDevHART(5)) Then
                                bConnectedDevHART = False ' CONNECTED TO DF100
                            Else
                                bConnectedDevHART = True 'CONNECTED TO Device HART
                            End If

                            sCOMMState = "TRANSACTION"
                            ' Resetting the sub-state lets a later CONECT run start again from the
                            ' initiate request.
                            sCONECTState = "INITIATE_REQUEST"
                            o_Interface.EventConnect()
                        Else
                            ' Disconnect Communication
                            bConnectedDevHART = False
                            o_Interface.EventConnect()
                        End If
                End Select

            Case "DISCONECT" ' Disconnect

                Select Case sDISCONECTState
                    Case "RESP_DISCONECT"
                        ' On any other reply the state stays RESP_DISCONECT and the loop keeps
                        ' reading.
                        If (rhmessagetype = 1 And rhmessageID = 1 And rhstatus = 0) Then
                            o_TcpIP.DisconnectTcpIP()
                        End If
                End Select

            Case "TRANSACTION" ' ************************************ TRANSACTION *********************************************

                Select Case sTRANSACTIONState
                    Case "FINISH_TRANSACTION" ' Transaction Finish

                        ' Success also needs the echoed command, taken from byte 26 in
                        ' TreatResponse, to equal sCmdDevHART. In both outcomes bFlagTransaction
                        ' is cleared and EventTransaction fires, so callers read the result from
                        ' bTransactionDevHART.
                        If (rhmessagetype = 1 And rhmessageID = 3 And rhstatus = 0 And rhphdelimiter = 134 And rhphcommand = 77 And
                           rhphresponsecode = 0 And sRespCmdDevHART = sCmdDevHART) Then
                            bTransactionDevHART = True
                        Else
                            bTransactionDevHART = False
                        End If

                        bFlagTransaction = False
                        o_Interface.EventTransaction()
                        sTRANSACTIONState = "REQ_PASSTROUGH"

                    Case "RESP_IDLE_COMM"
                        ' A rejected keep-alive reply returns to REQ_IDLE_COMM, which resends only
                        ' while bIdleTime is True and otherwise goes back to REQ_PASSTROUGH.
                        If (rhmessagetype = 1 And rhmessageID = 2 And rhstatus = 0) Then
                            sTRANSACTIONState = "REQ_PASSTROUGH"
                        Else
                            sTRANSACTIONState = "REQ_IDLE_COMM"
                        End If
                End Select

            Case "LIVE_LIST" ' ************************************ LIVE LIST *********************************************

                Select Case sLIVELISTState
                    Case "INITIATE_RESPONSE"
                        ' Every live-list failure reports bLiveList False and moves to
                        ' RESP_DISCONECT.
                        If (rhmessagetype = 1 And rhmessageID = 0 And rhstatus = 0 And rhsequencenum = lSeqNumber - 2) Then
                            sLIVELISTState = "REQ_IDENTIFY_DF100"
                        Else
                            bLiveList = False
                            o_Interface.EventLiveList()
                            sCOMMState = "DISCONECT"
                            sDISCONECTState = "RESP_DISCONECT"
                        End If
                    Case "RESP_IDENTIFY_DF100"
                        If (rhmessagetype = 1 And rhmessageID = 3 And rhstatus = 0 And rhphdelimiter = 6 And rhphcommand = 0 And rhphbytecount = 24) Then
                            sLIVELISTState = "REQ_READ_IO_SYSTEM"
                        Else
                            bLiveList = False
                            o_Interface.EventLiveList()
                            sCOMMState = "DISCONECT"
                            sDISCONECTState = "RESP_DISCONECT"
                        End If
                    Case "RESP_READ_IO_SYSTEM"
                        ' 74 matches the 4a command sent for the I/O system read.
                        If (rhmessagetype = 1 And rhmessageID = 3 And rhstatus = 0 And rhphdelimiter = 134 And rhphcommand = 74 And rhphresponsecode = 0) Then
                            lCntDevScan = 1
                            sLIVELISTState = "REQ_IDENTIFY_SUBDEVICES"
                        Else
                            bLiveList = False
                            o_Interface.EventLiveList()
                            sCOMMState = "DISCONECT"
                            sDISCONECTState = "RESP_DISCONECT"
                        End If
                    Case "RESP_IDENTIFY_SUBDEVICES"
                        ' lCntDevScan was incremented when the request went out. With
                        ' lNumDevDetected = 3, the reply to index 1 is checked here (3 > 2). The
                        ' reply to index 2 arrives with lCntDevScan = 3 and takes the completion
                        ' branch without a header check.
                        If (lNumDevDetected > lCntDevScan) Then
                            If (rhmessagetype = 1 And rhmessageID = 3 And rhstatus = 0 And rhphdelimiter = 134 And rhphcommand = 84 And rhphresponsecode = 0 And rhphbytecount = 46) Then
                                sLIVELISTState = "REQ_IDENTIFY_SUBDEVICES"
                            Else
                                bLiveList = False
                                o_Interface.EventLiveList()
                                sCOMMState = "DISCONECT"
                                sDISCONECTState = "RESP_DISCONECT"
                            End If
                        Else
                            bLiveList = True
                            o_Interface.EventLiveList()
                            sCOMMState = "DISCONECT"
                            sDISCONECTState = "RESP_DISCONECT"
                        End If
                End Select
        End Select

        Exit Sub

Err_Handler:

        MsgBox(Err.Description, vbCritical, "Message Error - Method: SendInitiate")
    End Sub

    ''' <summary>
    ''' Fills the shared rh* fields and, depending on the current state, the addresses, transaction
    ''' results or scan-list entries. Offsets are fixed; only the subdevice branch and the data loop
    ''' compare them with the array length. A shorter reply raises an index error, which reaches the
    ''' caller's Err_Handler.
    ''' </summary>
    Public Sub TreatResponse(ByVal bResponse() As Byte)
        Dim iIndex As Integer

        ' Response: Header
        rhversion = bResponse(0)
        rhmessagetype = bResponse(1)
        rhmessageID = bResponse(2)
        rhstatus = bResponse(3)
        ' Big-endian: bytes 00 05 give 5, and 01 02 give 258.
        rhsequencenum = bResponse(4) * 256 + bResponse(5)
        rhbytecount = bResponse(6) * 256 + bResponse(7)
        BuildLogDataResponse(bResponse)

        Select Case sCOMMState
            Case "CONECT"
                Select Case sCONECTState
                    Case "RESP_IDENTIFY_DF100"
                        rhphdelimiter = bResponse(8)
                        ' In this delimiter 6 reply the command and count sit at 10 and 11; the
                        ' long-address replies below shift them to 14 and 15.
                        rhphcommand = bResponse(10)
                        rhphbytecount = bResponse(11)
                        ' The top bit of the first address byte is forced on, so 1A becomes 9A.
                        ' The other bytes come from offsets 16 and 23 to 25.
                        sLongaddrDF100(1) = Hex(128 Or bResponse(15))
                        sLongaddrDF100(2) = Hex(bResponse(16))
                        sLongaddrDF100(3) = Hex(bResponse(23))
                        sLongaddrDF100(4) = Hex(bResponse(24))
                        sLongaddrDF100(5) = Hex(bResponse(25))
                        For iIndex = 1 To 5
                            sLongaddrDF100(iIndex) = GetByte(sLongaddrDF100(iIndex))
                        Next
                    Case "RESP_IDENTIFY_DEVICE_HART"
                        rhphdelimiter = bResponse(8)
                        rhphcommand = bResponse(14)
                        rhphbytecount = bResponse(15)
                        sLongaddrDevHART(1) = Hex(128 Or bResponse(31))
                        sLongaddrDevHART(2) = Hex(bResponse(32))
                        sLongaddrDevHART(3) = Hex(bResponse(39))
                        sLongaddrDevHART(4) = Hex(bResponse(40))
                        sLongaddrDevHART(5) = Hex(bResponse(41))
                        For iIndex = 1 To 5
                            sLongaddrDevHART(iIndex) = GetByte(sLongaddrDevHART(iIndex))
                        Next
                End Select
            Case "TRANSACTION"
                Select Case sTRANSACTIONState
                    Case "RESP_PASSTROUGH"
                        rhphdelimiter = bResponse(8)
                        rhphcommand = bResponse(14)
                        rhphresponsecode = bResponse(16)

                        ' Codes 20h to 22h repeat the request: the state returns to REQ_PASSTROUGH
                        ' after a one-second sleep while bFlagTransaction stays set.
                        ' HartIP_WaitResponse then finds no matching case.
                        If (rhphresponsecode = &H20 Or rhphresponsecode = &H21 Or rhphresponsecode = &H22) Then
                            sTRANSACTIONState = "REQ_PASSTROUGH"
                            Threading.Thread.Sleep(1000)
                        Else
                            ' Other nonzero codes still finish the transaction and leave the
                            ' earlier device results as they were, so the command comparison in
                            ' HartIP_WaitResponse fails.
                            If (rhphresponsecode = 0) Then
                                sRespCmdDevHART = GetByte(Hex(bResponse(26)))
                                iStatusDevHART = bResponse(28)
                                iResCodeDevHART = bResponse(29)

                                sOutValueTr = ""
                                ' Byte 27 is reduced by 2 for the status and code bytes read
                                ' above, and copying starts at byte 30 capped by the array end.
                                ' Example: count 6 with a 40-byte reply copies Min(4, 10) = 4
                                ' bytes, 30 to 33. A count below 3 leaves sOutValueTr empty.
                                For iIndex = 1 To Math.Min(bResponse(27) - 2, UBound(bResponse) - 29)
                                    sOutValueTr = sOutValueTr & GetByte(Hex(bResponse(29 + iIndex)))
                                Next
                            End If

                            sTRANSACTIONState = "FINISH_TRANSACTION"
                        End If

                    ' Keep-alive replies need only the header fields already read.
                    Case "RESP_IDLE_COMM"
                End Select
            Case "LIVE_LIST"
                Select Case sLIVELISTState
                    Case "RESP_IDENTIFY_DF100"
                        rhphdelimiter = bResponse(8)
                        rhphcommand = bResponse(10)
                        rhphbytecount = bResponse(11)
                        sLongaddrDF100(1) = Hex(128 Or bResponse(15))
                        sLongaddrDF100(2) = Hex(bResponse(16))
                        sLongaddrDF100(3) = Hex(bResponse(23))
                        sLongaddrDF100(4) = Hex(bResponse(24))
                        sLongaddrDF100(5) = Hex(bResponse(25))
                        For iIndex = 1 To 5
                            sLongaddrDF100(iIndex) = GetByte(sLongaddrDF100(iIndex))
                        Next
                    Case "RESP_READ_IO_SYSTEM"
                        rhphdelimiter = bResponse(8)
                        rhphcommand = bResponse(14)
                        rhphresponsecode = bResponse(16)
                        If (rhphresponsecode = 0) Then
                            ' Big-endian from bytes 21 and 22; on a nonzero code the value stays
                            ' as before, which is 0 after InitVariables.
                            lNumDevDetected = bResponse(21) * 256 + bResponse(22)
                        End If
                    Case "RESP_IDENTIFY_SUBDEVICES"
                        rhphdelimiter = bResponse(8)
                        rhphcommand = bResponse(14)
                        rhphbytecount = bResponse(15)
                        rhphresponsecode = bResponse(16)

                        ' An entry is stored only when the count is 46, the reply reaches offset
                        ' 16 plus that count, and lCntDevScan - 1 is a valid index in every
                        ' scan-list array. Otherwise nothing is written.
                        If (rhphbytecount = 46 And bResponse.Length >= 16 + rhphbytecount And lCntDevScan >= 1 And
                            lCntDevScan - 1 <= UBound(lScanListManufacturer) And lCntDevScan - 1 <= UBound(lScanListDeviceType) And
                            lCntDevScan - 1 <= UBound(lScanListDeviceID) And lCntDevScan - 1 <= UBound(lScanListUnvCmdRev) And
                            lCntDevScan - 1 <= UBound(sScanListLongTag)) Then
                            ' Slot lCntDevScan - 1 is the index that was sent, because the counter
                            ' was incremented after sending.
                            lScanListManufacturer(lCntDevScan - 1) = bResponse(23)
                            lScanListDeviceType(lCntDevScan - 1) = bResponse(25)
                            ' Three-byte big-endian ID: 01 02 03 gives 65536 + 512 + 3 = 66051.
                            lScanListDeviceID(lCntDevScan - 1) = bResponse(26) * 256 * 256 + bResponse(27) * 256 + bResponse(28)
                            lScanListUnvCmdRev(lCntDevScan - 1) = bResponse(29)
                            sScanListLongTag(lCntDevScan - 1) = GetLongTagString(bResponse)
                        End If
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' ThreadTask calls this once before looping. It seeds the connect, transaction and live-list
    ''' sub-states but sets neither sCOMMState nor sDISCONECTState, so other code chooses those.
    ''' </summary>
    Private Sub InitVariables()
        bTCPIPConnected = False

        ' Initialization TCPIP
        o_TcpIP.ConnectTcpIP()

        sCONECTState = "INITIATE_REQUEST"
        sTRANSACTIONState = "REQ_PASSTROUGH"
        sLIVELISTState = "INITIATE_REQUEST"

        ' MESSAGE HEADER
        sHdrInitiate = "01000000"
        ' Each header is version 01, message type 00, message ID and status 00. The IDs 00, 01, 02
        ' and 03 are the ones HartIP_WaitResponse matches in replies.
        sHdrClose = "01000100"
        sHdrKeepAlive = "01000200"
        sHdrPassTrough = "01000300"

        ' PACKET HART PROTOCOL
        thphdelimiter = "82"

        bConnectedDevHART = False
        bFlagTransaction = False
        lNumDevDetected = 0
        ' Numbering restarts at 1 on each call, and the initiate reply check compares against
        ' lSeqNumber - 2.
        lSeqNumber = 1
        bIdleTime = False

        ' Created here and not at declaration, so the event calls in HartIP_SendMessage and
        ' HartIP_WaitResponse work only after this line runs.
        o_Interface = New cInterface()
        o_Time.StartIdleTime()
    End Sub
End Module
