' Stand-in for the Cashlogy cash machine, which is a device: it answers the plug-in's commands on
' 127.0.0.1:PORT, one connection at a time, and its customer pays SECONDS after a sale or refund starts.
' Usage: CashlogyMachine [PORT] [SECONDS]   (defaults 8092 and 3)
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module CashlogyMachine

    Private lInitialised As Boolean = False

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8092)
        Dim seconds As Integer = If(args.Length > 1, CInt(args(1)), 3)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"Cashlogy machine stand-in listening on 127.0.0.1:{port}")
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Serve(client, seconds)
                Catch ex As Exception
                    Console.WriteLine($"connection ended: {ex.Message}")
                End Try
            End Using
        Loop
    End Sub

    Private Sub Serve(client As TcpClient, seconds As Integer)
        Dim stream As NetworkStream = client.GetStream()
        Dim buffer(1023) As Byte
        ' The reply of a sale or refund that waits for the customer, and when it is due.
        Dim pendingReply As String = Nothing
        Dim due As DateTime
        Do
            If client.Client.Poll(100000, SelectMode.SelectRead) Then
                Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                Dim command As String = Encoding.UTF8.GetString(buffer, 0, count)
                Console.WriteLine($"received: {command}")
                Dim fields As String() = command.Split("#"c)
                Dim reply As String = "#ER:ILLEGAL#"
                Select Case If(fields.Length > 1, fields(1), "")
                    Case "?"
                        reply = If(lInitialised, "#0#", "#ER:ILLEGAL#")
                    Case "I"
                        lInitialised = True
                        reply = "#0#1.0#"
                    Case "Z"
                        lInitialised = False
                        reply = "#0#"
                    Case "!"
                        pendingReply = Nothing
                        reply = "#0#"
                    Case "G"
                        reply = "#0#"
                    Case "C"
                        ' The customer inserts the amount rounded up to whole 10 euros.
                        Dim cents As Integer = CInt(fields(4))
                        Dim inserted As Integer = CInt(Math.Ceiling(cents / 1000.0)) * 1000
                        pendingReply = $"#0#{inserted}#{inserted - cents}#0#0#"
                        reply = Nothing
                    Case "P"
                        pendingReply = $"#0#{CInt(fields(2))}#0#"
                        reply = Nothing
                End Select
                If reply Is Nothing Then
                    due = DateTime.Now.AddSeconds(seconds)
                Else
                    Send(stream, reply)
                End If
            ElseIf pendingReply IsNot Nothing AndAlso DateTime.Now >= due Then
                Send(stream, pendingReply)
                pendingReply = Nothing
            End If
        Loop
        Console.WriteLine("connection closed")
    End Sub

    Private Sub Send(stream As NetworkStream, reply As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(reply)
        stream.Write(bytes, 0, bytes.Length)
        Console.WriteLine($"sent: {reply}")
    End Sub

End Module
