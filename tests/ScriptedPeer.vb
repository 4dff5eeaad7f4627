Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' A TCP peer on 127.0.0.1 that records each command and answers it with the next scripted reply;
''' a reply of Nothing is held back, and a command past the script's end drops the connection.
''' </summary>
Friend Class ScriptedPeer
    Implements IDisposable

    Private ReadOnly oListener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly oCommands As New ConcurrentQueue(Of String)

    Public ReadOnly Property Port As Integer

    Public Sub New(ParamArray replies As String())
        oListener.Start()
        Port = CType(oListener.LocalEndpoint, IPEndPoint).Port
        Task.Run(Sub() Serve(New Queue(Of String)(replies)))
    End Sub

    Public ReadOnly Property Commands As String()
        Get
            Return oCommands.ToArray()
        End Get
    End Property

    Private Sub Serve(replies As Queue(Of String))
        Try
            Using client As TcpClient = oListener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                Dim buffer(1023) As Byte
                Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
                Do While count > 0
                    oCommands.Enqueue(Encoding.UTF8.GetString(buffer, 0, count))
                    If replies.Count = 0 Then Exit Do
                    Dim reply As String = replies.Dequeue()
                    If reply IsNot Nothing Then stream.Write(Encoding.UTF8.GetBytes(reply))
                    count = stream.Read(buffer, 0, buffer.Length)
                Loop
            End Using
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oListener.Stop()
    End Sub

End Class
