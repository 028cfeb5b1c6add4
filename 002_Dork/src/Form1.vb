Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text.UTF8Encoding

Public Class Form1

    Dim ip As IPAddress
    Dim port As Integer
    Dim ipe As IPEndPoint
    Dim s As Socket
    Dim svr As Socket
    Dim data1 As String
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        ip = IPAddress.Parse("127.0.0.1")

        port = 2000

        ipe = New IPEndPoint(ip, port)

        s = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        s.Bind(ipe)
        s.Listen(10)

        ' The reader thread waits for the one client that is ever served, so the window shows at
        ' once. It is a background thread, so it does not keep the program alive once closed.
        Dim trd As Thread = New Thread(AddressOf sockrec)
        trd.IsBackground = True
        trd.Start()

    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        s.Close()
        If svr IsNot Nothing Then svr.Close()
    End Sub

    Private Sub sockrec()
        Try
            svr = s.Accept()
            Console.WriteLine("client:" & svr.RemoteEndPoint.ToString)
            Do
                Dim data(1024) As Byte
                Dim count As Integer = svr.Receive(data)
                ' Zero bytes means the client closed its side, which ends the reader thread.
                If count = 0 Then Exit Do
                Dim stt As System.Text.Encoding = System.Text.Encoding.GetEncoding("gb2312")
                data1 = stt.GetString(data, 0, count)
                ' The list belongs to the UI thread, so each message is handed over with Invoke.
                Invoke(New sockivo(AddressOf sockrecdata), data1)
            Loop
        Catch ex As Exception
            ' A dropped connection, or closing the form, which closes the sockets, ends the thread.
        End Try
    End Sub

    Delegate Sub sockivo(ByVal dt As String)


    Private Sub sockrecdata(ByVal dt As String)
        ListView1.Items.Add("clientA:" & dt & vbCrLf, 1)

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If svr Is Nothing Then Exit Sub
        Dim data(1024) As Byte
        data = System.Text.Encoding.GetEncoding("gb2312").GetBytes(TextBox1.Text)
        svr.Send(data)
        ListView1.Items.Add("me:" & Me.TextBox1.Text & vbCrLf, 0)
        TextBox1.Clear()
    End Sub
End Class
