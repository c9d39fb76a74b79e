Imports System.Net.Sockets

''' <summary>
''' TCP layer of the HART-IP session with the DF100. SendData and ReadData each advance
''' lSeqNumber by one, so once a message is sent and its reply read, lSeqNumber stands two
''' past the number sent.
''' </summary>
Friend Class cTcpIP
    Private Const HartIPPort As Integer = 5094

    Private oClient As TcpClient
    Private oStream As NetworkStream

    ''' <summary>
    ''' Raises when the DF100 can't be reached; ThreadTask's handler reports it.
    ''' </summary>
    Public Sub ConnectTcpIP()
        oClient = New TcpClient(sIP, HartIPPort)
        oStream = oClient.GetStream()
        bTCPIPConnected = True
    End Sub

    ''' <summary>
    ''' sData is hex text, two digits per byte.
    ''' </summary>
    Public Sub SendData(ByVal sData As String)
        Dim bData(Len(sData) \ 2 - 1) As Byte

        For i As Integer = 0 To UBound(bData)
            bData(i) = Convert.ToByte(Mid(sData, 2 * i + 1, 2), 16)
        Next

        oStream.Write(bData, 0, bData.Length)
        lSeqNumber = lSeqNumber + 1
    End Sub

    ''' <summary>
    ''' One whole HART-IP message: the 8-byte header, then the rest up to the header's byte count.
    ''' </summary>
    Public Function ReadData() As Byte()
        Dim bData(7) As Byte

        ReadBytes(bData, 0, 8)
        ReDim Preserve bData(bData(6) * 256 + bData(7) - 1)
        ReadBytes(bData, 8, bData.Length - 8)
        lSeqNumber = lSeqNumber + 1

        Return bData
    End Function

    Private Sub ReadBytes(ByVal bData() As Byte, ByVal iOffset As Integer, ByVal iCount As Integer)
        Dim iRead As Integer

        Do While iCount > 0
            iRead = oStream.Read(bData, iOffset, iCount)
            If iRead = 0 Then Throw New System.IO.IOException("The DF100 closed the connection.")
            iOffset = iOffset + iRead
            iCount = iCount - iRead
        Loop
    End Sub

    ''' <summary>
    ''' Closes the socket; ThreadTask then leaves its loop and ends the communication thread.
    ''' </summary>
    Public Sub DisconnectTcpIP()
        oClient.Close()
        bTCPIPConnected = False
    End Sub
End Class
