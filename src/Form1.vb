Imports System.Security.Cryptography
Imports WindowsApplication1.Class_Server

Public Class Form1

    Public SERVER As Class_Server
    Public Fbytes(32767) As Byte

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ' The handlers are attached before start is called, so no early connection or message is
        ' missed.
        SERVER = New Class_Server(5005, "Глонас", 43)


        AddHandler SERVER.OnRead, AddressOf OnRead
        AddHandler SERVER.Connect, AddressOf Connect
        AddHandler SERVER.Disconnect, AddressOf Disconnect
        AddHandler SERVER.messege, AddressOf msg


        ' Toggles the buttons so the server can only be started or stopped in turn, never started
        ' twice.
        SERVER.start()
        Button1.Enabled = False
        Button2.Enabled = True

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        ' Closes every client and stops the listener; the listener thread then reports the stop
        ' through msg.
        If SERVER IsNot Nothing Then SERVER.stop_server()
        Button1.Enabled = True
        Button2.Enabled = False

    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If SERVER IsNot Nothing Then SERVER.stop_server()

    End Sub

    Public Sub Connect(ByVal client As Class_Server.handleClinet)
        msg("Клиент №" & client.Number & " подключен. IP:" & client.IP)
    End Sub

    Public Sub Disconnect(ByVal client As Class_Server.handleClinet, ByVal reson As String)
        msg("Клиент №" & client.Number & " отключен. Причина: " & reson)
    End Sub

    ''' <summary>
    ''' Runs on the client's listen thread. It replies with byte &amp;H02 followed by the two CRC
    ''' characters computed for the received frame.
    ''' </summary>
    Public Sub OnRead(ByVal client As Class_Server.handleClinet, ByVal data As String)

        data = Chr(&H2) & data

        SERVER.Send_user(client, data)
    End Sub


    Public Sub UpdateStatus(ByVal t As String)
        Try
            TextBox1.AppendText(vbCrLf & Now & " >> " & t)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Server events arrive on background threads, so the text is marshalled to the UI thread with
    ''' Invoke. Nothing is shown before the form's handle exists.
    ''' </summary>
    Sub msg(ByVal t As String)
        Try
            If Me.IsHandleCreated Then
                Me.Invoke(New StatusInvoker(AddressOf UpdateStatus), t)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub




End Class
