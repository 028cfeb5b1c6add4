Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The two screens with real sockets on 127.0.0.1. Each test closes its clients before the form,
''' so the server's port is free again for the next test.
''' </summary>
Public Class FormsTests

    Private Shared ReadOnly GB As Encoding = Encoding.GetEncoding("gb2312")

    ''' <summary>
    ''' Pumps the form's messages until the condition holds; False after ten seconds.
    ''' </summary>
    Private Shared Function PumpUntil(cond As Func(Of Boolean)) As Boolean
        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do While sw.ElapsedMilliseconds < 10000
            Application.DoEvents()
            If cond() Then Return True
            Thread.Sleep(20)
        Loop
        Return False
    End Function

    Private Shared Sub Send(cl As TcpClient, text As String)
        Dim data As Byte() = GB.GetBytes(text)
        cl.GetStream().Write(data, 0, data.Length)
    End Sub

    Private Shared Function Log(f As Form2) As String
        Return f.Controls("TextBox1").Text
    End Function

    <Fact>
    Public Sub Form2ShowsEachClientAndItsMessages()
        Dim f As New Form2()
        f.Show()
        Try
            Assert.True(PumpUntil(Function() Log(f).Contains("Starting Server...")))
            Using cl As New TcpClient("127.0.0.1", 8888)
                Assert.True(PumpUntil(Function() Log(f).Contains("Client ID: 1 has connected.")))
                Send(cl, "你好 one")
                Assert.True(PumpUntil(Function() Log(f).Contains("From client 1: 你好 one")), Log(f))
                Send(cl, "two")
                Assert.True(PumpUntil(Function() Log(f).Contains("From client 1: two")), Log(f))
            End Using
            Thread.Sleep(300)
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Form2GoesOnAfterAClientCloses()
        Dim f As New Form2()
        f.Show()
        Try
            Using first As New TcpClient("127.0.0.1", 8888)
                Send(first, "bye")
                Assert.True(PumpUntil(Function() Log(f).Contains("From client 1: bye")), Log(f))
            End Using
            Using second As New TcpClient("127.0.0.1", 8888)
                Assert.True(PumpUntil(Function() Log(f).Contains("Client ID: 2 has connected.")), Log(f))
                Send(second, "still here")
                Assert.True(PumpUntil(Function() Log(f).Contains("From client 2: still here")), Log(f))
            End Using
        Finally
            f.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Connects to Form1's port, trying again until the program listens.
    ''' </summary>
    Private Shared Function ConnectToForm1() As TcpClient
        Do
            Try
                Return New TcpClient("127.0.0.1", 2000)
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Loop
    End Function

    ''' <summary>
    ''' The client waits until Show has returned, or five seconds, so a form that waited for it
    ''' would show late.
    ''' </summary>
    <Fact>
    Public Sub Form1ChatsBothWaysWithOneClient()
        Dim shown As New ManualResetEventSlim()
        Dim connect As Task(Of TcpClient) = Task.Run(
            Function()
                shown.Wait(5000)
                Return ConnectToForm1()
            End Function)
        Dim f As New Form1()
        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        f.Show()
        Assert.True(sw.ElapsedMilliseconds < 4000)
        shown.Set()
        Dim items As ListView.ListViewItemCollection = CType(f.Controls("ListView1"), ListView).Items
        Dim box As TextBox = CType(f.Controls("TextBox1"), TextBox)
        Using cl As TcpClient = connect.Result
            Send(cl, "你好 A")
            Assert.True(PumpUntil(Function() items.Count = 1))
            Assert.Equal("clientA:你好 A" & vbCrLf, items(0).Text)

            box.Text = "回答 me"
            CType(f.Controls("Button1"), Button).PerformClick()
            Dim buf(1024) As Byte
            Dim n As Integer = cl.GetStream().Read(buf, 0, buf.Length)
            Assert.Equal("回答 me", GB.GetString(buf, 0, n))
            Assert.Equal("me:回答 me" & vbCrLf, items(1).Text)
            Assert.Equal("", box.Text)
        End Using
        Thread.Sleep(300)
        f.Close()
    End Sub

    ''' <summary>
    ''' The program as a user starts it: a client that drops the connection abruptly leaves it
    ''' running.
    ''' </summary>
    <Fact>
    Public Sub Form1OutlivesAClientThatDropsTheConnection()
        Using p As Process = Process.Start(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dork.exe"), "Form1")
            Try
                Dim cl As TcpClient = ConnectToForm1()
                Send(cl, "bye")
                cl.Client.LingerState = New LingerOption(True, 0)
                cl.Client.Close()
                Assert.False(p.WaitForExit(2000))
            Finally
                p.Kill()
            End Try
        End Using
    End Sub

End Class
