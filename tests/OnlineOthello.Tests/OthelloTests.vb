Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Xunit

' Module Main is Friend and its members Private: reached by reflection, as the program itself holds them.
Public Class OthelloTests
    Const White As Integer = 1
    Const Black As Integer = -1
    ''' <summary>
    ''' The module is looked up by its full name in the assembly that holds Online, so renaming or
    ''' moving OnlineOthello.Main makes every test here fail.
    ''' </summary>
    Private Shared ReadOnly MainModule As Type = GetType(Online).Assembly.GetType("OnlineOthello.Main")
    ''' <summary>
    ''' Arrays are reference types, so this is the program's own board: SetBoard writes into it and
    ''' Put's changes show here, and because tests share it, each test must set the whole board
    ''' first.
    ''' </summary>
    Private Shared ReadOnly Board As Integer(,) = CType(MainModule.GetField("Board", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Integer(,))

    ''' <summary>
    ''' When Invoke returns, args holds the values the method wrote back through ByRef parameters,
    ''' which is how TryParseMoveReadsOnlyCellsOnTheBoard reads the parsed cell from args(1) and
    ''' args(2).
    ''' </summary>
    Private Shared Function Invoke(ByVal name As String, ByVal args As Object()) As Boolean
        Return CBool(MainModule.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args))
    End Function

    ''' <summary>
    ''' Arguments go in the order (y, x, place, turn); with place False the call only tests
    ''' legality, as the first test shows by checking the board is unchanged afterwards.
    ''' </summary>
    Private Shared Function Put(ByVal y As Integer, ByVal x As Integer, ByVal place As Boolean, ByVal turn As Integer) As Boolean
        Return Invoke("Put", New Object() {y, x, place, turn})
    End Function

    ' Clears the board, then sets each (y, x, colour) triple.
    Private Shared Sub SetBoard(ParamArray cells As Integer())
        ' Array.Clear walks a two-dimensional array in row-major order, so a length of
        ' Board.Length wipes every cell, border cells included.
        Array.Clear(Board, 0, Board.Length)
        For i = 0 To cells.Length - 1 Step 3
            Board(cells(i), cells(i + 1)) = cells(i + 2)
        Next
    End Sub

    <Fact>
    Public Sub PutFlipsEveryDirectionUpToTheOwnStone()
        ' Each of the eight rays from (4,4) ends in a black stone, and the right-hand ray holds
        ' two whites, (4,5) and (4,6), before the black at (4,7); the whites at (4,8) and (1,1)
        ' lie beyond a black stone, so they must stay white.
        SetBoard(3, 3, White, 3, 4, White, 3, 5, White, 4, 3, White, 4, 5, White, 4, 6, White, 5, 3, White, 5, 4, White, 5, 5, White,
                 2, 2, Black, 2, 4, Black, 2, 6, Black, 4, 2, Black, 4, 7, Black, 6, 2, Black, 6, 4, Black, 6, 6, Black, 4, 8, White, 1, 1, White)
        Dim before = CType(Board.Clone, Integer(,))
        Assert.True(Put(4, 4, False, Black))
        Assert.Equal(before, Board)

        Assert.True(Put(4, 4, True, Black))
        ' These are (y, x) pairs: the placed cell plus the nine whites that must turn black.
        Dim flipped As Integer() = {4, 4, 3, 3, 3, 4, 3, 5, 4, 3, 4, 5, 4, 6, 5, 3, 5, 4, 5, 5}
        For i = 0 To flipped.Length - 1 Step 2
            Assert.Equal(Black, Board(flipped(i), flipped(i + 1)))
        Next
        Assert.Equal(White, Board(4, 8))
        Assert.Equal(White, Board(1, 1))
    End Sub

    <Fact>
    Public Sub PutRefusesTakenCellsAndMovesThatFlipNothing()
        SetBoard(4, 4, White, 4, 5, Black, 5, 4, Black, 5, 5, White)
        Dim before = CType(Board.Clone, Integer(,))
        Assert.False(Put(4, 4, True, Black))
        Assert.False(Put(1, 1, True, Black))
        ' From (3,3) the diagonal holds the whites (4,4) and (5,5) and then the empty (6,6), so no
        ' black stone closes the line and nothing flips.
        Assert.False(Put(3, 3, True, Black))
        Assert.Equal(before, Board)
        ' (3,4) is legal because the white at (4,4) has the black at (5,4) directly below it.
        Assert.True(Put(3, 4, False, Black))
    End Sub

    <Fact>
    Public Sub PutStopsAtTheBoardEdges()
        ' The row of whites runs to column 8 with no black stone after it, so the move flips
        ' nothing and (1,1) must stay empty.
        SetBoard(1, 2, White, 1, 3, White, 1, 4, White, 1, 5, White, 1, 6, White, 1, 7, White, 1, 8, White)
        Assert.False(Put(1, 1, True, Black))
        Assert.Equal(0, Board(1, 1))

        ' With the last cell black the row closes, so placing at (1,1) flips the six whites in
        ' columns 2 to 7.
        Board(1, 8) = Black
        Assert.True(Put(1, 1, True, Black))
        For x = 1 To 8
            Assert.Equal(Black, Board(1, x))
        Next
    End Sub

    <Fact>
    Public Sub TryParseMoveReadsOnlyCellsOnTheBoard()
        Dim args As Object() = {"3/5", 0, 0}
        Assert.True(Invoke("TryParseMove", args))
        Assert.Equal(3, CInt(args(1)))
        Assert.Equal(5, CInt(args(2)))
        ' These are rejected: Nothing, a single word, three parts, a non-number, and the
        ' coordinates 0 and 9, which fall outside 1 to 8.
        For Each msg In {Nothing, "SKIP", "1/2/3", "a/1", "0/5", "4/9"}
            Assert.False(Invoke("TryParseMove", New Object() {msg, 0, 0}))
        Next
    End Sub

    <Fact>
    Public Sub OnlineTalksInLinesOnThePlayersPort()
        ' Port 0 lets the system pick free ports, which go into the temporary file as the host on
        ' the first line and the two ports joined by "/" on the second.
        Dim listeners = {New TcpListener(IPAddress.Loopback, 0), New TcpListener(IPAddress.Loopback, 0)}
        For Each l In listeners
            l.Start()
        Next
        Dim ports = listeners.Select(Function(l) CType(l.LocalEndpoint, IPEndPoint).Port)
        Dim file As String = Path.GetTempFileName
        IO.File.WriteAllText(file, "127.0.0.1" & vbLf & String.Join("/", ports) & vbLf)
        Try
            Dim online As New Online(file, 2)
            ' With player number 2 the client must connect to the second port only, so nothing may
            ' be pending on the first.
            Assert.False(listeners(0).Pending)
            Using server = listeners(1).AcceptTcpClient, reader As New StreamReader(server.GetStream)
                online.SendMessage("FINISH")
                Assert.Equal("FINISH", reader.ReadLine)
                ' The bytes are UTF-8 with bare line feeds, so the test checks that GetMessage
                ' decodes multibyte text and splits on line feeds.
                Dim bytes = Text.Encoding.UTF8.GetBytes("X 待機中" & vbLf & "4/3" & vbLf)
                server.GetStream.Write(bytes, 0, bytes.Length)
                Assert.Equal("X 待機中", online.GetMessage)
                Assert.Equal("4/3", online.GetMessage)
                server.Close()
                ' Once the server closes its end, GetMessage must return Nothing rather than
                ' throw.
                Assert.Null(online.GetMessage)
            End Using
            online.Close()
        Finally
            IO.File.Delete(file)
            For Each l In listeners
                l.Stop()
            Next
        End Try
    End Sub
End Class
