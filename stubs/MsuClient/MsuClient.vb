' Stand-in for the MSU desktop program, the one client of Getsoftware on 127.0.0.1:12709.
' Usage: MsuClient "<request: 15 fields separated by ;>" [opcode] (default NewSoftwareCheck) [split].
' With split, the second half of the request goes 0.5 s after the first, in a TCP segment of its own.
' It prints "ok" or "no ok", then "reply: <reply>" or "no reply".
Imports System.Net.Sockets
Imports System.Text

Module MsuClient
    Sub Main(args As String())
        Dim opcode As String = If(args.Length > 1, args(1), "NewSoftwareCheck")
        Using client As New TcpClient("127.0.0.1", 12709)
            Dim socket = client.Client
            socket.Send(Encoding.ASCII.GetBytes(opcode))
            ' Getsoftware's first receive takes up to 30 bytes, so nothing more goes before "ok".
            Console.WriteLine(If(ReceiveText(socket, 2) = "ok", "ok", "no ok"))
            Dim request = Encoding.ASCII.GetBytes(args(0))
            Dim message(request.Length + 1) As Byte
            message(0) = CByte(request.Length And 255)
            message(1) = CByte(request.Length >> 8)
            request.CopyTo(message, 2)
            Dim firstPart = If(args.Length > 2 AndAlso args(2) = "split", 2 + request.Length \ 2, message.Length)
            socket.Send(message, firstPart, SocketFlags.None)
            If firstPart < message.Length Then
                Threading.Thread.Sleep(500)
                socket.Send(message, firstPart, message.Length - firstPart, SocketFlags.None)
            End If
            Dim reply = ReceiveText(socket, 120)
            Console.WriteLine(If(reply = "", "no reply", "reply: " & reply))
            Try
                socket.Send(Encoding.ASCII.GetBytes("Exit"))
            Catch closed As SocketException
            End Try
        End Using
    End Sub

    ' What arrives within the given seconds; "" when nothing does or the connection closes.
    Function ReceiveText(socket As Socket, seconds As Integer) As String
        If Not socket.Poll(seconds * 1000000, SelectMode.SelectRead) Then Return ""
        Dim buffer(6143) As Byte
        Return Encoding.ASCII.GetString(buffer, 0, socket.Receive(buffer))
    End Function
End Module
