' Stand-in for the DF100 HART-IP gateway and the HART devices behind it, so that DordeTia
' can run without the device. It answers what DordeTia's state machine sends, and prints one
' line for each message that it handles.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Gateway
    Private Const DelimiterAck As Byte = &H6
    Private Const DelimiterLongAck As Byte = &H86
    Private Const InvalidSelection As Byte = 2
    Private Const DelayedResponse As Byte = &H21
    Private Const NotImplemented As Byte = 64

    Private Class Device
        Public LongTag As String
        Public Manufacturer, DevType, DevID, Revision As Integer
        Public Busy As Boolean
        ' A busy device answered busy to the last request, and gives the real reply next.
        Public Pending As Boolean
    End Class

    ''' <summary>
    ''' Arguments: the address and the port to listen on (127.0.0.1 and 5094 when left out).
    ''' </summary>
    Sub Main(ByVal Args() As String)
        Start(If(Args.Length > 0, Args(0), "127.0.0.1"), If(Args.Length > 1, CInt(Args(1)), 5094))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' The gateway and its devices come from DevicesFile (beside this program unless a full path):
    ''' the gateway first, then its sub-devices.
    ''' </summary>
    Public Sub Start(ByVal Address As String, ByVal Port As Integer, Optional ByVal DevicesFile As String = "DF100Devices.txt")
        Dim Devices As New List(Of Device)
        For Each sLine As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DevicesFile))
            Dim f() As String = sLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If f.Length < 6 OrElse f(0).StartsWith("#") Then Continue For
            Devices.Add(New Device With {.LongTag = f(0), .Manufacturer = CInt("&H" & f(1)), .DevType = CInt("&H" & f(2)),
                                         .DevID = CInt("&H" & f(3)), .Revision = CInt("&H" & f(4)), .Busy = f(5) = "1"})
        Next

        Dim Listener As New TcpListener(IPAddress.Parse(Address), Port)
        Listener.Start()
        Console.WriteLine("DF100 stand-in listening on " & Address & ":" & Port)
        StartThread(Sub()
                        Do
                            Dim Client As TcpClient = Listener.AcceptTcpClient()
                            StartThread(Sub() Session(Client, Devices))
                        Loop
                    End Sub)
    End Sub

    Private Sub StartThread(ByVal Task As ThreadStart)
        Dim t As New Thread(Task)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Session(ByVal Client As TcpClient, ByVal Devices As List(Of Device))
        Dim Stream As NetworkStream = Client.GetStream()
        Dim sName As String = Client.Client.RemoteEndPoint.ToString()
        Try
            Do
                Dim Header() As Byte = ReadBytes(Stream, 8)
                Dim Body() As Byte = ReadBytes(Stream, Header(6) * 256 + Header(7) - 8)
                Dim Reply() As Byte = {}
                Dim sLine As String = sName & " seq " & (Header(4) * 256 + Header(5)) & ": "
                Select Case Header(2)
                    Case 0
                        ' Closes the session once this many ms pass with no message.
                        Client.ReceiveTimeout = (CInt(Body(1)) << 24) Or (CInt(Body(2)) << 16) Or (CInt(Body(3)) << 8) Or Body(4)
                        Reply = Body
                        sLine &= "session initiate, inactivity " & Client.ReceiveTimeout & " ms"
                    Case 1
                        sLine &= "session close"
                    Case 2
                        sLine &= "keep-alive"
                    Case 3
                        Reply = PassThrough(Body, sLine, Devices)
                End Select
                Console.WriteLine(sLine)

                If Reply IsNot Nothing Then
                    Dim Message() As Byte = {1, 1, Header(2), 0, Header(4), Header(5), CByte((Reply.Length + 8) >> 8), CByte((Reply.Length + 8) And 255)}
                    Message = Message.Concat(Reply).ToArray()
                    Stream.Write(Message, 0, Message.Length)
                End If
                If Header(2) = 1 Then Exit Do
            Loop
        Catch ex As IOException
            Console.WriteLine(sName & ": session ended: " & ex.Message)
        End Try
        Client.Close()
    End Sub

    Private Function ReadBytes(ByVal Stream As NetworkStream, ByVal iCount As Integer) As Byte()
        Dim bData(Math.Max(iCount, 0) - 1) As Byte
        Dim iOffset As Integer = 0
        Do While iOffset < bData.Length
            Dim iRead As Integer = Stream.Read(bData, iOffset, bData.Length - iOffset)
            If iRead = 0 Then Throw New IOException("the client closed the connection")
            iOffset += iRead
        Loop
        Return bData
    End Function

    ''' <summary>
    ''' Answers a HART frame, and returns the reply frame with its check byte, or Nothing where no
    ''' device would answer.
    ''' </summary>
    Private Function PassThrough(ByVal Frame() As Byte, ByRef sLine As String, ByVal Devices As List(Of Device)) As Byte()
        If Frame.Aggregate(0, Function(a, b) a Xor b) <> 0 Then
            sLine &= "pass-through with a wrong check byte, not answered"
            Return Nothing
        End If

        Dim Reply() As Byte
        If Frame(0) = 2 Then
            ' Short frame: only the gateway, at polling address 0, answers.
            sLine &= "pass-through command " & Frame(2)
            If (Frame(1) And &H3F) <> 0 Then Return Nothing
            Reply = Response(DelimiterAck, {Frame(1)}, Frame(2), If(Frame(2) = 0, 0, NotImplemented), If(Frame(2) = 0, Identity(Devices(0)), {}))
        Else
            Dim Addr() As Byte = Frame.Skip(1).Take(5).ToArray()
            Dim Cmd As Byte = Frame(6)
            Dim Data() As Byte = Frame.Skip(8).Take(Frame(7)).ToArray()
            sLine &= "pass-through command " & Cmd
            If Not IsAddressOf(Devices(0), Addr) Then Return Nothing

            Select Case Cmd
                Case 74
                    ' I/O system: 1 card, 1 channel, all sub-devices on it; the gateway is counted.
                    Reply = Response(DelimiterLongAck, Addr, Cmd, 0, {1, 1, CByte(Devices.Count - 1), CByte(Devices.Count >> 8), CByte(Devices.Count And 255), 1, 1, 3})
                Case 84
                    Dim Index As Integer = Data(0) * 256 + Data(1)
                    If Index >= Devices.Count Then
                        Reply = Response(DelimiterLongAck, Addr, Cmd, InvalidSelection, {})
                    Else
                        Dim d As Device = Devices(Index)
                        Reply = Response(DelimiterLongAck, Addr, Cmd, 0, New Byte() {Data(0), Data(1), 0, 0, CByte(d.Manufacturer >> 8), CByte(d.Manufacturer And 255),
                                         CByte(d.DevType >> 8), CByte(d.DevType And 255)}.Concat(LongAddress(d).Skip(2)).Concat({CByte(d.Revision)}).Concat(TagBytes(d.LongTag)).ToArray())
                    End If
                Case 77
                    Reply = Wrapped(Addr, Data, sLine, Devices)
                Case Else
                    Reply = Response(DelimiterLongAck, Addr, Cmd, NotImplemented, {})
            End Select
        End If

        Return Reply.Concat({CByte(Reply.Aggregate(0, Function(a, b) a Xor b))}).ToArray()
    End Function

    ''' <summary>
    ''' Command 77: card, channel, preamble count, then the embedded frame (no check byte), sent on
    ''' to the device that it names. The reply wraps the device's answer after card and channel.
    ''' </summary>
    Private Function Wrapped(ByVal Addr() As Byte, ByVal Data() As Byte, ByRef sLine As String, ByVal Devices As List(Of Device)) As Byte()
        Dim EmbAddr() As Byte = Data.Skip(4).Take(5).ToArray()
        Dim Cmd As Byte = Data(9)
        Dim EmbData() As Byte = Data.Skip(11).Take(Data(10)).ToArray()
        Dim Answer() As Byte = Nothing
        sLine &= ", embedded command " & Cmd

        If Cmd = 21 Then
            Dim sTag As String = System.Text.Encoding.ASCII.GetString(EmbData).TrimEnd()
            sLine &= " for long tag " & sTag
            Dim d As Device = Devices.Find(Function(x) x.LongTag = sTag)
            If d IsNot Nothing Then Answer = Response(DelimiterLongAck, LongAddress(d), Cmd, 0, Identity(d))
        Else
            Dim d As Device = Devices.Skip(1).FirstOrDefault(Function(x) IsAddressOf(x, EmbAddr))
            If d IsNot Nothing Then
                sLine &= " to " & d.LongTag
                d.Pending = d.Busy And Not d.Pending
                If d.Pending Then
                    sLine &= ", answered busy"
                    Return Response(DelimiterLongAck, Addr, 77, DelayedResponse, {})
                End If
                Answer = Response(DelimiterLongAck, LongAddress(d), Cmd, 0, EmbData)
            End If
        End If

        If Answer Is Nothing Then
            sLine &= ", no such device"
            Return Response(DelimiterLongAck, Addr, 77, InvalidSelection, {})
        End If
        Return Response(DelimiterLongAck, Addr, 77, 0, {Data(0), Data(1)}.Concat(Answer).ToArray())
    End Function

    ''' <summary>
    ''' A reply frame without its check byte: delimiter, address, command, byte count, response
    ''' code, device status, data.
    ''' </summary>
    Private Function Response(ByVal Delimiter As Byte, ByVal Addr() As Byte, ByVal Cmd As Byte, ByVal ResCode As Byte, ByVal Data() As Byte) As Byte()
        Return {Delimiter}.Concat(Addr).Concat({Cmd, CByte(Data.Length + 2), ResCode, 0}).Concat(Data).ToArray()
    End Function

    ''' <summary>
    ''' The identity that commands 0 and 21 give (22 bytes).
    ''' </summary>
    Private Function Identity(ByVal d As Device) As Byte()
        Dim Addr() As Byte = LongAddress(d)
        Return {254, CByte(d.DevType >> 8), CByte(d.DevType And 255), 5, CByte(d.Revision), 1, 1, 0, 0, Addr(2), Addr(3), Addr(4),
                5, 0, 0, 0, 0, CByte(d.Manufacturer >> 8), CByte(d.Manufacturer And 255), 0, 0, 0}
    End Function

    ''' <summary>
    ''' Primary master bit, the expanded device type's low 14 bits, then the 3-byte device ID.
    ''' </summary>
    Private Function LongAddress(ByVal d As Device) As Byte()
        Return {CByte(&H80 Or ((d.DevType >> 8) And &H3F)), CByte(d.DevType And 255), CByte(d.DevID >> 16), CByte((d.DevID >> 8) And 255), CByte(d.DevID And 255)}
    End Function

    Private Function IsAddressOf(ByVal d As Device, ByVal Addr() As Byte) As Boolean
        Return LongAddress(d).Skip(1).SequenceEqual(Addr.Skip(1)) And ((Addr(0) Xor LongAddress(d)(0)) And &H3F) = 0
    End Function

    Private Function TagBytes(ByVal sTag As String) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(sTag.PadRight(32).Substring(0, 32))
    End Function
End Module
