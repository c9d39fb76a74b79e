' Holds the module-wide state of the communication code and the helpers that turn it into frame
' pieces written as uppercase hex text, two digits per byte. Header fields are kept twice, as
' numbers (rh prefix) and as hex strings (th prefix), alongside connection flags, scan-list
' arrays, a timer, a thread handle and state-name strings, all public so every caller shares one
' copy. The builders read that shared state rather than parameters: GetSequenceNumber uses
' lSeqNumber, GetLongTag uses sLongTagDevHART, GetByteCount and GetByteCountAndData use
' sDataDevHART, and BuildLogDataResponse uses rhbytecount, so each must be set before the matching
' call. CalcCheckByte and the padding helpers work only on their arguments.
Imports System.Threading

Module mGeral

    Public sLongaddrDF100(5) As String '  Long Address DF100 (5 Bytes)
    Public sLongaddrDevHART(5) As String '  Long Address Device HART(5 Bytes) 
    Public rhphaddress(5) As Integer ' Auxiliar para PH.ADDRESS DO DF100
    Public thphaddress(5) As String ' Auxiliar para PH.ADDRESS DO DF100
    Public rhversion As Integer ' Auxiliar para RH.VERSION
    Public rhmessagetype As Integer ' Auxiliar para RH.MESSAGETYPE
    Public rhmessageID As Integer ' Auxiliar para RH.MESSAGEID
    Public rhstatus As Integer ' Auxiliar para RH.STATUS
    Public rhsequencenum As Long ' Auxiliar para RH.SEQUENCENUM DF100 (1 Bytes)
    Public rhbytecount As Long ' Auxiliar para RH.BYTECOUNT DF100 (1 Bytes)

    Public rhphdelimiter As Integer ' Auxiliar para PH.DELIMITER
    Public rhphcommand As Integer ' Auxiliar para PH.COMMAND
    Public rhphresponsecode As Integer ' Auxiliar para PH.RESPONSECODE
    Public rhphdevicestatus As Integer ' Auxiliar para PH.DEVICESTATUS
    Public rhphbytecount As Integer ' Auxiliar para PH.BYTECOUNT
    Public rhphdata As Integer ' Auxiliar para PH.DATA
    Public rhphcheckbyte As Integer ' Auxiliar para PH.CHECKBYTE

    Public thversion As String ' Auxiliar para TH.VERSION
    Public thmessagetype As String ' Auxiliar para TH.MESSAGETYPE
    Public thmessageID As String ' Auxiliar para TH.MESSAGEID
    Public thstatus As String ' Auxiliar para TH.STATUS
    Public thsequencenum As String ' Auxiliar para TH.SEQUENCENUM DF100 (1 Bytes)
    Public thbytecount As String ' Auxiliar para TH.BYTECOUNT DF100 (1 Bytes)

    Public thphdelimiter As String ' Auxiliar para PH.DELIMITER
    Public thphcommand As String ' Auxiliar para PH.COMMAND
    Public thphbytecount As String ' Auxiliar para PH.BYTECOUNT
    Public thphdata As String ' Auxiliar para PH.DATA
    Public thphcheckbyte As String ' Auxiliar para PH.CHECKBYTE

    Public bTCPIPConnected As Boolean = False
    'Variable write values
    Public sHdrPassTrough As String
    Public sHdrInitiate As String
    Public sHdrClose As String
    Public sHdrKeepAlive As String
    '
    Public iStatusDevHART As Integer
    Public iResCodeDevHART As Integer
    Public sRespCmdDevHART As String
    Public bConnectedDevHART As Boolean
    Public bTransactionDevHART As Boolean
    Public bFlagTransaction As Boolean
    Public bLiveList As Boolean
    Public bIdleTime As Boolean
    '
    Public sLongTagDevHART As String 'Tag completa Device HART
    Public sCmdDevHART As String 'Command Device HART
    Public sDataDevHART As String 'Data Device HART
    Public sOutValueTr As String 'Valor de Transmissao da PV do Device HART
    Public lSeqNumber As Long 'Guarda o Sequence Number do DF100
    Public sIP As String
    Public lNumDevDetected As Long
    Public lCntDevScan As Long
    '
    Public lScanListManufacturer(200) As Long
    Public lScanListDeviceType(200) As Long
    Public lScanListDeviceID(200) As Long
    Public lScanListUnvCmdRev(200) As Long
    Public sScanListLongTag(200) As String
    '
    Public oTimer As System.Threading.Timer
    '
    Public ThreadComm As Thread
    '
    Public sCOMMState As String 'Sub-Estado da Thread de Comunicação
    Public sCONECTState As String ' Estados do Sub-Estado Conect
    Public sDISCONECTState As String ' Estados do Sub-Estado Disconect
    Public sTRANSACTIONState As String ' Estados do Sub-Estado Transaction
    Public sLIVELISTState As String ' Estados do Sub-Estado LiveList
    '
    Public Function GetSequenceNumber() As String
        Dim sHexa As String, sSeq As String

        sHexa = Hex(lSeqNumber)

        If Len(sHexa) = 1 Then
            sSeq = "000" & sHexa
        ElseIf Len(sHexa) = 2 Then
            sSeq = "00" & sHexa
        ElseIf Len(sHexa) = 3 Then
            sSeq = "0" & sHexa
        Else
            sSeq = sHexa
        End If

        Return sSeq

    End Function
    Public Function GetLongTag() As String
        Dim i As Integer, j As Integer
        Dim sLongTagHex As String

        sLongTagHex = ""

        ' Asc reads only the first of the two characters Mid returns, so each tag character adds
        ' its own code in hex, e.g. "A" adds "41".
        For i = 1 To Len(sLongTagDevHART)
            sLongTagHex = sLongTagHex & Hex(Asc(Mid(sLongTagDevHART, i, 2)))
        Next i

        ' Appends "20" once per missing character up to 32, so a tag "AB" becomes "4142" followed
        ' by thirty "20" pairs; a tag of 32 or more characters gets no padding and is not cut.
        For j = Len(sLongTagDevHART) + 1 To 32
            sLongTagHex = sLongTagHex & "20"
        Next j

        Return sLongTagHex

    End Function
    Public Function GetLongTagString(ByVal bResponse() As Byte)
        Dim i As Integer

        ' An index past the end of bResponse raises an error that this skips, so a short response
        ' yields a shorter string instead of an exception.
        On Error Resume Next

        GetLongTagString = ""

        ' Reads the 32 bytes at indices 30 through 61 and turns each into one character.
        For i = 30 To 61
            GetLongTagString = GetLongTagString + Convert.ToChar(bResponse(i))
        Next i

        Return GetLongTagString

    End Function
    ''' <summary>
    ''' XORs every two-digit hex byte of sData: "0102" gives 01 Xor 02 = 3, padded to "03", and an
    ''' empty string gives "00".
    ''' </summary>
    Public Function CalcCheckByte(ByVal sData As String) As String
        Dim i As Integer, iCheckByte As Integer

        iCheckByte = 0

        For i = 1 To Len(sData) Step 2
            iCheckByte = iCheckByte Xor CLng("&H" & Mid(sData, i, 2))
        Next

        If Len(Hex(iCheckByte)) = 1 Then
            CalcCheckByte = "0" & Hex(iCheckByte)
        Else
            CalcCheckByte = Hex(iCheckByte)
        End If

    End Function
    Public Function GetByteCount(ByVal sType As String) As String
        Dim sHexa As String
        Dim sByteCount As String

        GetByteCount = ""

        ' The "MESSAGE" count is the data length in bytes plus 28, kept at least four hex digits:
        ' data "0102" gives 2 + 28 = 30, "1E", then "001E"; the sum is never below 28, so a
        ' one-digit result cannot occur here.
        If sType = "MESSAGE" Then
            sHexa = Hex(Len(sDataDevHART) / 2 + 28)
            If Len(sHexa) = 2 Then
                sByteCount = "00" & sHexa
            ElseIf Len(sHexa) = 3 Then
                sByteCount = "0" & sHexa
            Else
                sByteCount = sHexa
            End If
            GetByteCount = sByteCount
        ElseIf sType = "CMDHART" Then
            sHexa = Hex(Len(sDataDevHART) / 2 + 11)
            If Len(sHexa) = 1 Then
                sByteCount = "0" & sHexa
            Else
                sByteCount = sHexa
            End If
            GetByteCount = sByteCount
        End If

    End Function
    ''' <summary>
    ''' Prefixes sDataDevHART with its byte count in two hex digits: "0102" gives "02" &amp; "0102"
    ''' = "020102"; empty data gives just "00".
    ''' </summary>
    Public Function GetByteCountAndData() As String
        Dim sHexa As String
        Dim sCountAndData As String

        sHexa = Hex(Len(sDataDevHART) / 2)

        If Len(sHexa) = 1 Then
            sCountAndData = "0" & sHexa
        Else
            sCountAndData = sHexa
        End If

        If sDataDevHART <> "" Then
            sCountAndData = sCountAndData & sDataDevHART
        End If

        Return sCountAndData

    End Function
    ''' <summary>
    ''' Logs the first rhbytecount bytes of bResponse, each as two hex digits, so rhbytecount must
    ''' already hold this response's length and must not exceed the array length, or the indexing
    ''' fails.
    ''' </summary>
    Public Sub BuildLogDataResponse(ByVal bResponse() As Byte)

        Dim sLogLine As String
        Dim i As Integer

        sLogLine = " Response : "

        For i = 0 To rhbytecount - 1
            If Len(Hex(bResponse(i))) = 1 Then
                sLogLine = sLogLine + " 0" + Hex(bResponse(i))
            Else
                sLogLine = sLogLine + " " + Hex(bResponse(i))
            End If
        Next i

        ' The line is stamped with the current time plus its milliseconds, since Now.ToString
        ' alone stops at seconds.
        sr.WriteLine(Now.ToString & ":" & Now.Millisecond.ToString & sLogLine)
        sr.WriteLine("------------------------------------------------------------------------------------------------------------------------------------------------------------------------------")
        sr.WriteLine("------------------------------------------------------------------------------------------------------------------------------------------------------------------------------")
        sr.Flush()

    End Sub

    ''' <summary>
    ''' Pads a single hex digit to two; empty or longer input comes back unchanged.
    ''' </summary>
    Public Function GetByte(ByVal sdata As String) As String
        If Len(sdata) = 1 Then
            GetByte = "0" + sdata
        Else
            GetByte = sdata
        End If
    End Function
    ''' <summary>
    ''' Left-pads to four digits; empty input or input over four characters falls through to the
    ''' "0000" default.
    ''' </summary>
    Public Function GetTwoBytes(ByVal sdata As String) As String

        GetTwoBytes = "0000"

        If Len(sdata) = 1 Then
            GetTwoBytes = "000" + sdata
        ElseIf Len(sdata) = 2 Then
            GetTwoBytes = "00" + sdata
        ElseIf Len(sdata) = 3 Then
            GetTwoBytes = "0" + sdata
        ElseIf Len(sdata) = 4 Then
            GetTwoBytes = sdata
        End If

    End Function
    ''' <summary>
    ''' Left-pads to eight digits; empty input or input over eight characters falls through to the
    ''' "00000000" default.
    ''' </summary>
    Public Function GetFourBytes(ByVal sdata As String) As String

        GetFourBytes = "00000000"

        If Len(sdata) = 1 Then
            GetFourBytes = "0000000" + sdata
        ElseIf Len(sdata) = 2 Then
            GetFourBytes = "000000" + sdata
        ElseIf Len(sdata) = 3 Then
            GetFourBytes = "00000" + sdata
        ElseIf Len(sdata) = 4 Then
            GetFourBytes = "0000" + sdata
        ElseIf Len(sdata) = 5 Then
            GetFourBytes = "000" + sdata
        ElseIf Len(sdata) = 6 Then
            GetFourBytes = "00" + sdata
        ElseIf Len(sdata) = 7 Then
            GetFourBytes = "0" + sdata
        ElseIf Len(sdata) = 8 Then
            GetFourBytes = sdata
        End If

    End Function

End Module
