Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports WindowsApplication1
Imports Xunit

' Drives Form1 as a user does, with TcpClients on 127.0.0.1:5005 as trackers (jobs of ../shared/jobs.md).
Public Class JobTests
    Implements IDisposable

    Private Const RouteFile As String = "c:\МаршрутГлонас.gps"
    Private ReadOnly form As New Form1()
    Private ReadOnly trackers As New List(Of TcpClient)

    Public Sub New()
        ' Removing the route file first lets each test check exactly what one run wrote, and lets
        ' Job5 assert that no file was created at all.
        File.Delete(RouteFile)
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A disabled Button1 means the server is still running, so Dispose stops it and waits for
        ' the stop message before closing the test's own sockets.
        If Not form.IsDisposed AndAlso Not form.Controls("Button1").Enabled Then
            Click("Button2")
            Pump(Function() Log.Contains("остановлен"))
        End If
        For Each tracker In trackers
            tracker.Close()
        Next
        form.Dispose()
    End Sub

    Private ReadOnly Property Log As String
        Get
            Return form.Controls("TextBox1").Text
        End Get
    End Property

    Private Sub Click(button As String)
        CType(form.Controls(button), Button).PerformClick()
    End Sub

    ''' <summary>
    ''' Waits on the test thread while still running the form's message loop, so the log text box
    ''' and button states can change during the wait. The final call to done() means a condition
    ''' that becomes true right at the deadline still counts.
    ''' </summary>
    Private Function Pump(done As Func(Of Boolean), Optional milliseconds As Integer = 10000) As Boolean
        Dim until = DateTime.Now.AddMilliseconds(milliseconds)
        Do Until done() OrElse DateTime.Now > until
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return done()
    End Function

    Private Sub StartServer()
        Click("Button1")
        Assert.True(Pump(Function() Log.Contains("=========Сервер Глонас запущен...=========")))
    End Sub

    Private Function Connect() As TcpClient
        Dim tracker As New TcpClient("127.0.0.1", 5005)
        trackers.Add(tracker)
        Return tracker
    End Function

    Private Function Receive(tracker As TcpClient, count As Integer) As Byte()
        ' Waits until the whole reply is buffered before the single Read, so a 3-byte
        ' acknowledgement is not read in pieces.
        Assert.True(Pump(Function() tracker.Available >= count))
        Dim data(count - 1) As Byte
        tracker.GetStream().Read(data, 0, count)
        Return data
    End Function

    Private Shared Sub Send(tracker As TcpClient, data As Byte())
        tracker.GetStream().Write(data, 0, data.Length)
    End Sub

    ' 01, length (low byte first, 32768 added for the flag bit), payload, CRC-16/MODBUS low byte first.
    Private Shared Function Packet(payload As String, Optional flagBit As Boolean = False) As Byte()
        Dim body = Encoding.ASCII.GetBytes(payload)
        ' The flag shares the high length byte, so "third point" (11 bytes) gives 32779, sent as
        ' 0B 80.
        Dim length = body.Length + If(flagBit, 32768, 0)
        Dim result = New Byte() {1, CByte(length And &HFF), CByte(length >> 8)}.Concat(body).ToArray()
        ' CRC-16/MODBUS runs over the start byte, both length bytes and the payload, with initial
        ' value FFFF and reflected polynomial A001.
        Dim crc = &HFFFF
        For Each b In result
            crc = crc Xor b
            For bit = 1 To 8
                crc = If((crc And 1) = 1, (crc >> 1) Xor &HA001, crc >> 1)
            Next
        Next
        Return result.Concat({CByte(crc And &HFF), CByte(crc >> 8)}).ToArray()
    End Function

    Private Shared Function Ack(packet As Byte()) As Byte()
        ' An acknowledgement is 02 followed by the packet's two CRC bytes, in the order they were
        ' sent.
        Return {CByte(2), packet(packet.Length - 2), packet(packet.Length - 1)}
    End Function

    <Fact>
    Public Sub Job1_WindowOpens()
        Assert.Equal("Запись маршрута", form.Text)
        Assert.Equal("Запустить", form.Controls("Button1").Text)
        Assert.Equal("Остановка", form.Controls("Button2").Text)
        Assert.True(form.Controls("TextBox1").Visible)
    End Sub

    <Fact>
    Public Sub Job2_StartListensOn5005()
        ' StartServer already waits for the start message, so the button states and the connection
        ' check below see a running server.
        StartServer()
        Assert.False(form.Controls("Button1").Enabled)
        Assert.True(form.Controls("Button2").Enabled)
        Assert.True(Connect().Connected)
    End Sub

    <Fact>
    Public Sub Job3_TrackersAreNumbered()
        StartServer()
        Dim first = Connect()
        ' The server logs the tracker's address with its port, which is why the client's
        ' LocalEndPoint must match exactly.
        Assert.True(Pump(Function() Log.Contains("Клиент №1 подключен. IP:" & first.Client.LocalEndPoint.ToString())))
        Dim second = Connect()
        Assert.True(Pump(Function() Log.Contains("Клиент №2 подключен. IP:" & second.Client.LocalEndPoint.ToString())))
    End Sub

    <Fact>
    Public Sub Job4_GoodPacketIsAckedWrittenAndLogged()
        StartServer()
        Dim tracker = Connect()
        Dim first = Packet("second point 55.76N 37.62E")
        Dim flagged = Packet("third point", True)
        Send(tracker, first)
        ' This payload's CRC is sent as 01 80, so the acknowledgement is 02 01 80.
        Assert.Equal({CByte(2), CByte(1), CByte(&H80)}, Receive(tracker, 3))
        ' Fails if a second reply arrives within 300 ms, so one packet gets exactly one
        ' acknowledgement.
        Assert.False(Pump(Function() tracker.Available > 0, 300))
        ' 31 is the whole packet: 3 header bytes, the 26-byte payload and 2 CRC bytes.
        Assert.True(Pump(Function() Log.Contains("Получено  31  Байт  Контрольная сумма  1 80")))
        Send(tracker, flagged)
        Assert.Equal(Ack(flagged), Receive(tracker, 3))
        Assert.True(Pump(Function() Log.Contains("Получено  16  Байт")))
        ' The file holds both packets unchanged, with header and CRC, including the flag bit in
        ' the length.
        Assert.Equal(first.Concat(flagged), File.ReadAllBytes(RouteFile))
    End Sub

    <Fact>
    Public Sub Job4_PacketSentOnConnectIsAcked()
        StartServer()
        ' Each tracker sends as soon as it connects, without waiting for the connect log entry.
        For n = 1 To 10
            Dim tracker = Connect()
            Dim data = Packet("point " & n)
            Send(tracker, data)
            Assert.Equal(Ack(data), Receive(tracker, 3))
        Next
    End Sub

    <Fact>
    Public Sub Job5_WrongCrcIsAckedButNotWritten()
        StartServer()
        Dim tracker = Connect()
        For Each crcByte In {1, 2}
            Dim data = Packet("point")
            ' The expected reply is taken before the corruption, so the server must answer with
            ' the CRC of the intact packet and not echo the received bytes.
            Dim expected = Ack(data)
            ' The first pass corrupts the high CRC byte and the second pass the low one.
            data(data.Length - crcByte) = data(data.Length - crcByte) Xor CByte(&HFF)
            Send(tracker, data)
            Assert.Equal(expected, Receive(tracker, 3))
        Next
        ' Splitting on the error text gives 3 pieces only when the text appears exactly twice,
        ' once per corrupted packet.
        Assert.True(Pump(Function() Log.Split({"Неправильная контрольная сумма"}, StringSplitOptions.None).Length = 3))
        Assert.False(File.Exists(RouteFile))
    End Sub

    <Fact>
    Public Sub Job6_SplitPacketThenWholePacket()
        StartServer()
        Dim tracker = Connect()
        Dim split = Packet("first point 55.75N 37.61E")
        Dim whole = Packet("second point 55.76N 37.62E")
        ' The 9 bytes cover the header and the first 6 payload bytes, and the pause lets them
        ' arrive as a separate read.
        Send(tracker, split.Take(9).ToArray())
        Thread.Sleep(300)
        Send(tracker, split.Skip(9).ToArray())
        Assert.Equal(Ack(split), Receive(tracker, 3))
        Send(tracker, whole)
        Assert.Equal(Ack(whole), Receive(tracker, 3))
        ' 60 repeats of a 25-character string give a 1500-byte payload and a 1505-byte packet,
        ' sent as 9, 1200 and 296 bytes.
        Dim longPacket = Packet(String.Concat(Enumerable.Repeat("next point 55.77N 37.63E ", 60)))
        For Each part In {longPacket.Take(9), longPacket.Skip(9).Take(1200), longPacket.Skip(1209)}
            Send(tracker, part.ToArray())
            ' Pumping for 300 ms with a condition that is never true just spaces the chunks out,
            ' so they arrive as separate reads.
            Pump(Function() False, 300)
        Next
        Assert.Equal(Ack(longPacket), Receive(tracker, 3))
        ' This log entry comes from the first split packet, whose payload gives the same CRC bytes
        ' as in Job4.
        Assert.True(Pump(Function() Log.Contains("Контрольная сумма  1 80")))
        Assert.Equal(split.Concat(whole).Concat(longPacket), File.ReadAllBytes(RouteFile))
    End Sub

    <Fact>
    Public Sub Job7_DisconnectAndBrokenConnection()
        StartServer()
        Dim tracker = Connect()
        Assert.True(Pump(Function() form.SERVER.User_List.Count = 1))
        tracker.Close()
        Assert.True(Pump(Function() Log.Contains("Клиент №1 отключен. Причина: Клиент решил отключиться от сервера.")))
        Assert.Equal(0, form.SERVER.User_List.Count)
        Dim broken = Connect()
        Assert.True(Pump(Function() Log.Contains("Клиент №2 подключен")))
        ' With linger on and a timeout of zero, Close resets the connection instead of closing it
        ' in order, so the server sees an error rather than an orderly disconnect.
        broken.Client.LingerState = New LingerOption(True, 0)
        broken.Client.Close()
        Assert.True(Pump(Function() Log.Contains("Клиент №2 отключен. Причина: Проблема соединения: ")))
    End Sub

    <Fact>
    Public Sub Job8_StopClosesEveryTrackerAndStartServesAgain()
        StartServer()
        Dim connected = {Connect(), Connect(), Connect()}
        Assert.True(Pump(Function() form.SERVER.User_List.Count = 3))
        Click("Button2")
        For Each tracker In connected
            ' Read blocks until the server closes its side, and a return of 0 is that orderly
            ' close.
            Assert.Equal(0, tracker.GetStream().Read(New Byte(0) {}, 0, 1))
        Next
        ' The three disconnect messages are checked with AndAlso and not in any order.
        Assert.True(Pump(Function() Log.Contains("Клиент №3 отключен") AndAlso Log.Contains("Клиент №2 отключен") AndAlso
                                   Log.Contains("Клиент №1 отключен") AndAlso Log.Contains("=========Сервер Глонас остановлен!=========")))
        Assert.True(form.Controls("Button1").Enabled)
        ' Starting again must work on the same port after a stop, with a fresh tracker getting an
        ' acknowledgement.
        StartServer()
        Dim again = Connect()
        Dim data = Packet("point")
        Send(again, data)
        Assert.Equal(Ack(data), Receive(again, 3))
    End Sub

    <Fact>
    Public Sub Job9_ClosingWindowStopsServer()
        StartServer()
        Dim tracker = Connect()
        Assert.True(Pump(Function() form.SERVER.User_List.Count = 1))
        form.Close()
        Assert.Equal(0, tracker.GetStream().Read(New Byte(0) {}, 0, 1))
        ' Once the window is closed, the port no longer accepts connections, so a new connect is
        ' refused.
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", 5005))
    End Sub

    <Fact>
    Public Sub Job10_SendUserSendAllUserList()
        StartServer()
        Dim first = Connect()
        Dim second = Connect()
        Assert.True(Pump(Function() form.SERVER.User_List.Count = 2))
        ' Connections are matched by the tracker's local endpoint, because the server stores that
        ' address and port as the client's IP.
        Dim firstClient = form.SERVER.User_List.Values.Cast(Of Class_Server.handleClinet)().
            Single(Function(c) c.IP = first.Client.LocalEndPoint.ToString())
        form.SERVER.Send_user(firstClient, "one")
        Assert.Equal("one", Encoding.ASCII.GetString(Receive(first, 3)))
        form.SERVER.Send_all("all")
        Assert.Equal("all", Encoding.ASCII.GetString(Receive(first, 3)))
        Assert.Equal("all", Encoding.ASCII.GetString(Receive(second, 3)))
    End Sub

End Class
