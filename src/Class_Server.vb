Imports System.Text
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.IO

Public Class Class_Server

    Private port As Integer = 5005
    Private server_name As String
    Private flag As Byte

    Private ip As IPAddress
    Private server_Listener As TcpListener
    ''' <summary>
    ''' Maps each client's ID string to its handleClinet. It is synchronized because the accept
    ''' thread adds entries while client threads remove them on disconnect.
    ''' </summary>
    Public clientsList As Hashtable = Hashtable.Synchronized(New Hashtable)

    '====================== Описание событий
    ' Тот, который отправил строку мне никогда не нужен - так как он мне расскажет это сам в OnReadEvent
    Public Delegate Sub OnReadEventHandler(ByVal _client As handleClinet, ByVal _data As String)
    Public Event OnRead As OnReadEventHandler
    ' Подключение клиента
    Public Delegate Sub ConnectEventHandler(ByVal _client As handleClinet)
    Public Event Connect As ConnectEventHandler
    ' Отключение клиента
    Public Delegate Sub DisconnectEventHandler(ByVal _client As handleClinet, ByVal _reson As String)
    Public Event Disconnect As DisconnectEventHandler
    ' Сообщение из нашего класса в форму
    Public Delegate Sub messegeEventHandler(ByVal text As String)
    Public Event messege As messegeEventHandler


    Public Delegate Sub StatusInvoker(ByVal t As String)

    Public Sub New(ByVal _Port As Integer, ByVal _Name As String, ByVal _Flag As Byte)
        port = _Port
        server_name = _Name
        flag = _Flag

    End Sub

    ''' <summary>
    ''' Returns at once, because accepting runs on its own thread in startServ, so the calling
    ''' thread is never blocked by AcceptTcpClient.
    ''' </summary>
    Public Sub start()

        Dim ServerListenerThread As Thread = New Thread(AddressOf startServ)
        ServerListenerThread.Start()

    End Sub

    ''' <summary>
    ''' Iterates a clone because closing a client makes its listen thread raise Disconnect, and
    ''' Client_Disconnect then removes that entry from clientsList while this loop is still running.
    ''' </summary>
    Public Sub stop_server()

        For Each singleClient As DictionaryEntry In CType(clientsList.Clone(), Hashtable)
            CType(singleClient.Value, handleClinet).closeClient()
        Next


        ' Stopping the listener makes the pending AcceptTcpClient throw, which ends startServ
        ' through its Catch, so both the error message and the stopped message are reported.
        server_Listener.Stop()

    End Sub

    Public ReadOnly Property User_List() As Hashtable

        Get
            Return clientsList
        End Get

    End Property

    Private Sub Client_OnRead(ByVal client As handleClinet, ByVal data As String)
        RaiseEvent OnRead(client, data)
    End Sub

    ''' <summary>
    ''' Runs on the disconnecting client's own thread. The entry is removed before handlers see the
    ''' event, so User_List no longer contains the client by then.
    ''' </summary>
    Private Sub Client_Disconnect(ByVal client As handleClinet, ByVal reson As String)
        clientsList.Remove(client.ID)
        RaiseEvent Disconnect(client, reson)
    End Sub



    ''' <summary>
    ''' Writes synchronously on whatever thread calls it; in this program that is the client's
    ''' listen thread, through the OnRead handler.
    ''' </summary>
    Public Sub Send_user(ByVal client As handleClinet, ByVal data As String)

        Dim clientSocket As TcpClient = client.TCP

        Dim networkStream = clientSocket.GetStream()

        ' Encodes with the ANSI code page of the current culture, so the bytes sent depend on the
        ' machine's regional settings.
        Dim outStream As Byte() = System.Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetBytes(data)
        networkStream.Write(outStream, 0, outStream.Length)
        networkStream.Flush()

    End Sub

    ''' <summary>
    ''' Iterates a clone so clients that connect or disconnect during the broadcast do not disturb
    ''' the enumeration.
    ''' </summary>
    Public Sub Send_all(ByVal data As String)

        For Each singleClient As DictionaryEntry In CType(clientsList.Clone(), Hashtable)
            Send_user(CType(singleClient.Value, handleClinet), data)
        Next

    End Sub

    Private Sub startServ()

        ' Gives each client its display number: the first accepted connection gets 1, the next
        ' gets 2, and so on. Numbers are not reused when clients leave.
        Dim counter = 0
        Dim clientSocket As TcpClient

        ' -- стартуем, запускаем первый раз слушатель 
        Try
            ' This constructor listens on every local IPv4 address at the configured port.
            server_Listener = New TcpListener(port)
            server_Listener.Start()
            msg("=========Сервер " & server_name & " запущен...=========")

            Do While (True)
                counter += 1
                ' Blocks until a client connects. It throws once stop_server stops the listener,
                ' and that is the loop's only exit.
                clientSocket = server_Listener.AcceptTcpClient()

                Dim newClient As handleClinet = New handleClinet(clientSocket, counter)

                ' Keyed by a freshly generated GUID string, so keys do not collide.
                clientsList.Add(newClient.ID, newClient)

                ' Raised before startClient, so Connect handlers run before any data from this
                ' client can be read or reported.
                RaiseEvent Connect(newClient)

                ' -- стартуем, запускаем первый раз  клиента 
                newClient.startClient(Me)

            Loop

        Catch MyError As Exception
            msg("=========Ошибка сервера " & server_name & ". Причина: " & MyError.Message)
        End Try

        msg("=========Сервер " & server_name & " остановлен!=========")

    End Sub
    ''' <summary>
    ''' Called from the listener thread and, through handleClinet.messege, from client threads.
    ''' Handlers must marshal to the UI themselves, and any exception they throw is shown in a
    ''' message box instead of ending the caller's thread.
    ''' </summary>
    Sub msg(ByVal t As String)
        Try
            RaiseEvent messege(t)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Msg Сервера")
        End Try
    End Sub

    ''' <summary>
    ''' Represents one connected client. It owns the client's socket, reads on a dedicated thread,
    ''' reassembles framed packets, checks their CRC-16 and appends accepted ones to a file. It
    ''' reports through events that the server hooks up in startClient.
    ''' </summary>
    Public Class handleClinet

        ''' <summary>
        ''' Generated per instance at construction; ID exposes it as the server's dictionary key.
        ''' </summary>
        Dim myID As Guid = Guid.NewGuid()

        Dim clientSocket As TcpClient
        Dim stream As NetworkStream

        Dim clNo As String
        Dim myIP As String


        Public Event messege(ByVal text As String)

        ''' <summary>
        ''' Filled by CRC_16: index 1 holds the low CRC byte and index 2 the high byte. doListen
        ''' compares these with the packet's last two bytes.
        ''' </summary>
        Public CRCdata(2) As Byte

        ''' <summary>
        ''' Holds the bytes of a packet that has not fully arrived yet, across successive reads;
        ''' bufferedCount says how many of them are valid.
        ''' </summary>
        Public Fbytes(131071) As Byte
        Public bufferedCount As Integer
        ''' <summary>
        ''' Shared by every client so that concurrent client threads append to the single route file
        ''' one at a time.
        ''' </summary>
        Private Shared fileLock As New Object


        ' Тот, который отправил строку мне никогда не нужен - так как он мне расскажет это сам в OnReadEvent
        Public Delegate Sub OnReadEventHandler(ByVal _client As handleClinet, ByVal _data As String)
        Public Event OnRead As OnReadEventHandler

        Public Delegate Sub DisconnectEventHandler(ByVal _client As handleClinet, ByVal _reson As String)
        Public Event Disconnect As DisconnectEventHandler

        Public Sub New(ByVal inClientSocket As TcpClient, ByVal count As Integer)

            clientSocket = inClientSocket
            stream = clientSocket.GetStream()
            clNo = count

        End Sub

        ''' <summary>
        ''' Caches the remote endpoint text on first read, so later reads return the same value even
        ''' after the socket is closed.
        ''' </summary>
        Public ReadOnly Property IP() As String
            Get
                If myIP = "" Then myIP = clientSocket.Client.RemoteEndPoint.ToString()
                Return myIP
            End Get
        End Property


        Public ReadOnly Property ID() As String
            Get
                Return myID.ToString()
            End Get
        End Property

        Public ReadOnly Property Number() As String
            Get
                Return clNo
            End Get
        End Property

        Public ReadOnly Property TCP() As TcpClient
            Get
                Return clientSocket
            End Get

        End Property


        Public Sub closeClient()
            stream.Close()
            clientSocket.Close()
        End Sub

        ''' <summary>
        ''' Handlers are attached before the thread starts, so no event raised by doListen is
        ''' missed.
        ''' </summary>
        Public Sub startClient(ByVal _serv As Class_Server)

            AddHandler OnRead, AddressOf _serv.Client_OnRead
            AddHandler Disconnect, AddressOf _serv.Client_Disconnect
            AddHandler messege, AddressOf _serv.msg

            Dim clientThread As Thread = New Thread(AddressOf doListen)
            clientThread.Start()

        End Sub

        ''' <summary>
        ''' Reads frames laid out as follows: byte 0 is &amp;H1, bytes 1 and 2 give the payload
        ''' length (low byte, then high byte), then comes the payload, then a 2-byte CRC with the
        ''' low byte first. A complete frame is therefore payload + 5 bytes long.
        ''' </summary>
        Private Sub doListen()

            Dim bytesFromSocket(32767) As Byte
            Dim readCount As Integer
            Dim OutputString As String
            Dim payloadLength As Integer
            Dim j, i As Integer

            Try

                ' A read of zero bytes means the peer closed the connection, which ends the loop.
                readCount = stream.Read(bytesFromSocket, 0, bytesFromSocket.Length)

                Do While readCount <> 0

                    ' A read that does not start with the frame marker is treated as a
                    ' continuation. It is appended after the buffered bytes, and the combined data
                    ' is copied back to the start of bytesFromSocket for parsing.
                    If bytesFromSocket(0) <> &H1 Then
                        For j = 0 To readCount - 1
                            Fbytes(bufferedCount + j) = bytesFromSocket(j)

                        Next

                        For i = 0 To bufferedCount + readCount - 1
                            bytesFromSocket(i) = Fbytes(i)
                        Next

                    End If


                    If bytesFromSocket(0) = &H1 Then

                        ' The length is little-endian: if bytes 1 and 2 are &H0A and &H00, the
                        ' length is 10.
                        payloadLength = bytesFromSocket(2) * 256
                        payloadLength += bytesFromSocket(1)

                        ' Clears the top bit of the length field when it is set, so &H800A gives
                        ' 10. A value of exactly 32768 is left unchanged.
                        If payloadLength > 32768 Then

                            payloadLength -= 32768

                        End If

                        ' The frame is complete when the total byte count equals 3 header bytes +
                        ' payload + 2 CRC bytes. With length 10 that is 15 bytes, and the test
                        ' reads 10 + 2 = 15 - 3.
                        If payloadLength + 2 = bufferedCount + readCount - 3 Then

                            ' Computes the CRC over everything except the last two bytes and
                            ' stores its bytes in CRCdata for the comparison below.
                            OutputString = CRC_16(bytesFromSocket, bufferedCount + readCount)

                            ' Raised before the checksum comparison, so handlers receive the
                            ' computed CRC string whether or not the received one matches.
                            RaiseEvent OnRead(Me, OutputString)

                            If bytesFromSocket(readCount + bufferedCount - &H1) = CRCdata(2) Then

                                If bytesFromSocket(readCount + bufferedCount - 2) = CRCdata(1) Then

                                    ' Appends a frame to the file only when its last two bytes
                                    ' match the computed CRC; the header and CRC bytes are written
                                    ' too.
                                    FileWrite(bytesFromSocket, 0, bufferedCount + readCount)

                                    RaiseEvent messege("Получено  " + (readCount + bufferedCount).ToString + "  Байт  " + "Контрольная сумма  " + Hex(CRCdata(1)) + " " + Hex(CRCdata(2)))


                                Else

                                    RaiseEvent messege("Неправильная контрольная сумма ")

                                End If
                            Else

                                RaiseEvent messege("Неправильная контрольная сумма ")

                            End If

                            ' Clears the buffer after each complete frame, whether or not its CRC
                            ' matched.
                            bufferedCount = 0

                        Else


                            ' For an incomplete frame, saves the data seen so far in Fbytes so the
                            ' next read is appended after it.
                            For j = 0 To bufferedCount + readCount - 1
                                Fbytes(j) = bytesFromSocket(j)
                            Next

                            bufferedCount += readCount

                        End If
                    End If

                    readCount = stream.Read(bytesFromSocket, 0, bytesFromSocket.Length)

                Loop


                ' The socket is closed before Disconnect is raised, so the server removes the
                ' entry after the socket is already closed.
                closeClient()
                RaiseEvent Disconnect(Me, "Клиент решил отключиться от сервера.")

            Catch ex As Exception


                closeClient()
                RaiseEvent Disconnect(Me, "Проблема соединения: " & ex.Message)

            End Try


        End Sub
        '************************************************** CRC_16 
        Function CRC_16(ByVal bytes() As Byte, _
                 ByVal count As Integer) As String

            Dim p As Boolean
            Dim x As String
            Dim dwInitReg As Long = &HFFFF&
            Dim dwCrc16Poly As Long
            Dim Fcrc(1) As Byte
            Dim Fdword(1) As Byte
            Dim c As Integer
            Dim bytRes_CRC As Byte

            dwCrc16Poly = &HA001&
            Dim index As Integer = 0
            Dim i As Integer
            ' Reflected CRC-16 with polynomial &HA001 and initial value &HFFFF (the Modbus
            ' variant), run over bytes 0 to count-3.
            For index = 0 To count - 3

                dwInitReg = dwInitReg Xor bytes(index)

                For i = 1 To 8

                    p = CBool(dwInitReg And 1)

                    ' Integer division by 2 works as a right shift because the register is never
                    ' negative.
                    dwInitReg = dwInitReg \ 2
                    If p = True Then
                        dwInitReg = dwInitReg Xor dwCrc16Poly
                    End If
                Next
            Next

            ' c is the low byte, so (dwInitReg - c) / &H100 is the high byte. The returned
            ' two-character string holds the low byte, then the high byte.
            c = dwInitReg Mod &H100
            x = Chr(dwInitReg And &HFF) + Chr((dwInitReg - c) / &H100)

            CRCdata(0) = 2

            CRCdata(1) = dwInitReg And &HFF

            CRCdata(2) = (dwInitReg - c) / &H100

            count = 0

            Return x

        End Function

        Private Sub FileWrite(ByVal bytes() As Byte, ByVal offset As Integer, ByVal count As Integer)

            ' Every client appends to this one fixed path, which is why the lock is shared.
            Dim Filename As String = "c:\МаршрутГлонас.gps"

            ' Open file for writing to, and write contents to file. 
            SyncLock fileLock
                ' FileMode.Append creates the file if it is absent and otherwise writes at its
                ' end.
                Using routeFile As New FileStream(Filename, FileMode.Append)

                    routeFile.Write(bytes, offset, count)

                End Using
            End SyncLock
        End Sub


    End Class


End Class
