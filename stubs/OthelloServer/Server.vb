' Stand-in for the game server, which is not part of this code: it pairs player 1 and player 2
' on the two ports of Online.txt, sends the board and the order, then relays every line unchanged.
' It makes no moves and checks none. Usage: mono OthelloServer.exe path/to/Online.txt
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Server
    Sub Main(ByVal args As String())
        Dim lines As String() = File.ReadAllLines(args(0))
        Dim ports As String() = lines(1).Split("/"c)
        Dim listeners(1) As TcpListener
        Dim accepts(1) As Task(Of TcpClient)
        For i = 0 To 1
            listeners(i) = New TcpListener(IPAddress.Parse(lines(0)), CInt(ports(i)))
            listeners(i).Start()
        Next
        Console.WriteLine("Listening on " & lines(0) & " ports " & lines(1))
        While True
            For i = 0 To 1
                If accepts(i) Is Nothing Then accepts(i) = listeners(i).AcceptTcpClientAsync
            Next
            While Not (accepts(0).IsCompleted And accepts(1).IsCompleted)
                For i = 0 To 1
                    If accepts(i).IsCompleted AndAlso Not Send(accepts(i).Result, "X waiting for player " & (2 - i)) Then
                        accepts(i).Result.Close()
                        accepts(i) = listeners(i).AcceptTcpClientAsync
                    End If
                Next
                Thread.Sleep(500)
            End While
            Play(accepts(0).Result, accepts(1).Result)
            ReDim accepts(1)
        End While
    End Sub

    Private Function Send(ByVal client As TcpClient, ByVal line As String) As Boolean
        Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(line & vbLf)
            client.GetStream.Write(bytes, 0, bytes.Length)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub Play(ByVal player1 As TcpClient, ByVal player2 As TcpClient)
        Dim players = {player1, player2}
        Dim readers = {New StreamReader(player1.GetStream, Encoding.UTF8), New StreamReader(player2.GetStream, Encoding.UTF8)}
        Console.WriteLine("Game started")
        Dim board(63) As Integer
        board(27) = 1 : board(28) = -1 : board(35) = -1 : board(36) = 1
        Try
            For i = 0 To 1
                Send(players(i), String.Join(",", board))
            Next
            For i = 0 To 1
                Dim line As String
                Do
                    line = readers(i).ReadLine
                    If line Is Nothing Then Return
                Loop Until line = "FINISH"
            Next
            Send(player1, "TURN/False")
            Send(player2, "TURN/True")
            Dim relays = {Task.Run(Sub() Relay(readers(0), player2)), Task.Run(Sub() Relay(readers(1), player1))}
            Task.WaitAny(relays)
        Finally
            player1.Close()
            player2.Close()
            Console.WriteLine("Game ended")
        End Try
    End Sub

    Private Sub Relay(ByVal reader As StreamReader, ByVal receiver As TcpClient)
        Try
            Dim line As String = reader.ReadLine
            While line IsNot Nothing AndAlso Send(receiver, line)
                line = reader.ReadLine
            End While
        Catch ex As Exception
        End Try
    End Sub
End Module
