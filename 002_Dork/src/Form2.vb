' Runs a TCP server on loopback port 8888 and logs its activity into TextBox1. A separate thread
' accepts clients one after another, gives each a numbered ClientHandler and routes that handler's
' changetextval event into MessageReceiver. MessageReceiver hands every message to the UI thread,
' because it is called from worker threads.
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading

Public Class Form2

    Dim serverSocket As TcpListener
    Dim clientSocket As TcpClient
    Dim counter As Integer = 0
    Dim th1 As Thread
    ''' <summary>
    ''' Holds only the newest handler, so closing the form calls ExitSub on the last client alone.
    ''' </summary>
    Dim client As ClientHandler

    Private Sub Form2_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            If client IsNot Nothing Then client.ExitSub()
            ' Stopping the listener makes the blocked AcceptTcpClient throw, which ends sockrec's
            ' loop through its catch.
            serverSocket.Stop()
            If clientSocket IsNot Nothing Then clientSocket.Close()
            th1.Abort()
            System.Windows.Forms.Application.ExitThread()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        serverSocket = New TcpListener(New IPEndPoint(New IPAddress(New Byte() {127, 0, 0, 1}), 8888))
        th1 = New Thread(AddressOf sockrec)
        th1.Start()

    End Sub

    Private Sub sockrec()
        serverSocket.Start()
        MessageReceiver("Starting Server...")

        Try
            While (True)
                ' Counted before accepting, so the first client gets ID 1.
                counter += 1
                clientSocket = serverSocket.AcceptTcpClient()

                MessageReceiver("Client ID: " & counter & " has connected.")
                client = New ClientHandler
                AddHandler client.changetextval, AddressOf MessageReceiver
                client.Init(clientSocket, counter)
            End While
        Catch ex As Exception
        End Try

    End Sub

    Sub MessageReceiver(ByVal message As String)
        message = message.Trim()
        Dim del As New Action(Of String)(AddressOf PutText)
        ' Invoke blocks the calling thread until PutText has run on the UI thread.
        TextBox1.Invoke(del, New Object() {message})
    End Sub

    Private Sub PutText(ByVal text As String)
        TextBox1.AppendText(text + vbCrLf)
    End Sub

End Class
