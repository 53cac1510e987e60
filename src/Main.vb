Imports DxLibDLL

Module Main
    ''' <summary>
    ''' Colours are stored as +1 and -1 so that negating a turn value gives the opponent's colour,
    ''' for example -Turn in WaitNext and in the move search.
    ''' </summary>
    Const White As Integer = 1
    Const Black As Integer = -1
    Const Empty As Integer = 0
    ''' <summary>
    ''' The array is sized 0 to 8, but only indices 1 to 8 are used, always as Board(row, column).
    ''' </summary>
    Dim Board(8, 8) As Integer
    Dim Online As Online
    ''' <summary>
    ''' TurnBo is True when the server assigns this client White, the side that moves second.
    ''' </summary>
    Dim TurnBo As Boolean
    Dim Turn As Integer

    Dim BigFont1, DefaultFont1, MiniFont1, BigFont2, BigFont3, MiniFont2 As Integer
    ''' <summary>
    ''' px and py hold the hovered cell, from 1 to 8, or 0 when the mouse is off the board. SKIP
    ''' counts consecutive passes and is also updated by the WaitNext background task.
    ''' </summary>
    Dim px, py, SKIP As Integer
    ''' <summary>
    ''' Horizontal pixel offset of the board. It is added when drawing and subtracted when mapping
    ''' the mouse to a cell.
    ''' </summary>
    Const width As Integer = 80
    Dim posx, posy As Integer

    Sub Main()
' Target of the GoTo at the end of Main, so each finished game restarts from reading the settings.
Game:
        'タイトル画面
        '設定ファイル読み込み
        Using sr As New IO.StreamReader(AppPath() & "\Setting.txt")
            ' Each settings line is read in order and split on "*", and the text after the first
            ' "*" is passed on. The first line gives the window mode and the second gives the
            ' window size rate.
            DX.ChangeWindowMode(sr.ReadLine.Split("*")(1))
            DX.SetWindowSizeExtendRate(sr.ReadLine.Split("*")(1))
            DX.SetWindowText("OnlineOthello")
        End Using

        'dxlib初期化
        If DX.DxLib_Init() = -1 Then
            MsgBox("初期化に失敗! 他のDxlibソフトを閉じてください。")
            End
        End If

        'フォントハンドル作成
        DX.InitFontToHandle()
        ' Font handles are created once per pass through Game, and the screens below pick one by
        ' size.
        BigFont1 = DX.CreateFontToHandle("遊ゴシック", 30, 5, DX.DX_FONTTYPE_ANTIALIASING_8X8)
        DefaultFont1 = DX.CreateFontToHandle("遊ゴシック", 20, 5, DX.DX_FONTTYPE_ANTIALIASING_8X8)
        MiniFont1 = DX.CreateFontToHandle("遊ゴシック", 15, 5, DX.DX_FONTTYPE_ANTIALIASING_8X8)
        BigFont2 = DX.CreateFontToHandle("遊ゴシック", 40, 5, DX.DX_FONTTYPE_ANTIALIASING_8X8)
        BigFont3 = DX.CreateFontToHandle("遊ゴシック", 40, 5, DX.DX_FONTTYPE_ANTIALIASING_EDGE_8X8)
        MiniFont2 = DX.CreateFontToHandle("遊ゴシック", 15, 5, DX.DX_FONTTYPE_ANTIALIASING_EDGE_8X8)
        ' sitei is 1 or 2, depending on which button was clicked. Online uses it to pick the
        ' server port.
        Dim sitei As Integer

        'タイトル描画
        While (True)
            'マウス位置取得
            DX.GetMousePoint(posx, posy)
            ' Called every frame so that closing the window ends the program even while it waits
            ' here.
            IfEnd()
            DX.ClearDrawScreen()

            'テキスト描画
            DX.DrawStringToHandle(180, 100, "プレイヤーを選択してください。", DX.GetColor(255, 255, 255), DefaultFont1)

            'プレイヤー1を選択
            If posx > 20 And posx < 300 And posy > 170 And posy < 310 Then
                ' A hovered button is drawn filled, with black text. An unhovered one is drawn as
                ' an outline, with white text.
                DX.DrawBox(20, 170, 300, 310, DX.GetColor(255, 255, 255), 1)
                DX.DrawStringToHandle(70, 225, "プレイヤー1", DX.GetColor(0, 0, 0), BigFont1)
                ' Any mouse button held down while the pointer is over this box counts as a click.
                If DX.GetMouseInput <> 0 Then
                    sitei = 1
                    Exit While
                End If
            Else
                DX.DrawBox(20, 170, 300, 310, DX.GetColor(255, 255, 255), 0)
                DX.DrawStringToHandle(70, 225, "プレイヤー1", DX.GetColor(255, 255, 255), BigFont1)
            End If

            'プレイヤー2を選択
            If posx > 340 And posx < 620 And posy > 170 And posy < 310 Then
                DX.DrawBox(340, 170, 620, 310, DX.GetColor(255, 255, 255), 1)
                DX.DrawStringToHandle(390, 225, "プレイヤー2", DX.GetColor(0, 0, 0), BigFont1)
                If DX.GetMouseInput <> 0 Then
                    sitei = 2
                    Exit While
                End If
            Else
                DX.DrawBox(340, 170, 620, 310, DX.GetColor(255, 255, 255), 0)
                DX.DrawStringToHandle(390, 225, "プレイヤー2", DX.GetColor(255, 255, 255), BigFont1)
            End If
            ' About 17 ms per frame, which is roughly 60 redraws a second.
            DX.WaitTimer(17)
        End While
        '接続
        Online = New Online(AppPath() & "\Online.txt", sitei)
        'ゲーム内容取得
        Dim boardMessage As String
        ' Polls the server until it sends the starting board. Whatever was received is shown on
        ' screen while waiting.
        While (True)
            IfEnd()
            boardMessage = Online.GetMessage
            DX.ClearDrawScreen()
            DX.DrawStringToHandle(0, 0, "プレイヤーを待機しています。" & vbCrLf & "取得した情報:" & boardMessage, DX.GetColor(255, 255, 255), BigFont1)
            ' A reply starting with "X" means the board is not ready, so the loop polls again.
            If Left(boardMessage, 1) = "X" Then
                DX.WaitTimer(17)
                Continue While
            End If
            ' The board arrives as 64 comma-separated values in row-major order.
            Dim splits As String() = boardMessage.Split(",")
            For i = 1 To 8
                For i2 = 1 To 8
                    ' The index is i*8-9+i2, so row 1, column 1 reads value 0 and row 8, column 8
                    ' reads value 63. Each value becomes 1, -1 or 0.
                    Board(i, i2) = splits(i * 8 - 9 + i2)
                Next
            Next
            Exit While
        End While
        '戻り値
        Online.SendMessage("FINISH")

        '順番取得
        Dim turnMessage As String
        ' "FINISH" has just acknowledged the board. The next message that does not start with "X"
        ' carries the turn assignment after a "/".
        While (True)
            IfEnd()
            turnMessage = Online.GetMessage
            DX.ClearDrawScreen()
            DX.DrawStringToHandle(0, 0, "順番を取得しています。" & vbCrLf & "取得した情報:" & turnMessage, DX.GetColor(255, 255, 255), BigFont1)
            If Left(turnMessage, 1) = "X" Then
                DX.WaitTimer(17)
                Continue While
            End If
            ' The part after "/" is converted to Boolean. True makes this client White.
            TurnBo = turnMessage.Split("/")(1)
            If TurnBo Then
                Turn = White
            Else
                Turn = Black
            End If
            Exit While
        End While

        '初期化
        While (True)
            IfEnd()
            Draw()

            '順番テキスト
            DX.DrawBox(230, 90, 410, 230, DX.GetColor(0, 0, 0), 1)
            DX.DrawBox(230, 90, 410, 230, DX.GetColor(255, 255, 255), 0)

            ' The legend says Black moves first. -Turn gives the opponent's colour for the last
            ' line.
            DX.DrawStringToHandle(240, 100, "先　攻:黒色" & vbCrLf & "後　攻:白色" & vbCrLf &
                                          "あなた:" & IIf(Turn = White, "白色", "黒色") & vbCrLf &
                                          "相　手:" & IIf(-Turn = White, "白色", "黒色"), DX.GetColor(255, 255, 255), BigFont1)

            'マウス位置取得
            DX.GetMousePoint(posx, posy)

            'ゲーム開始描画
            If posx > 190 And posx < 450 And posy > 270 And posy < 320 Then
                DX.DrawBox(190, 270, 450, 320, DX.GetColor(255, 255, 255), 1)
                DX.DrawBox(190, 270, 450, 320, DX.GetColor(0, 0, 0), 0)
                DX.DrawStringToHandle(200, 280, "ゲームを開始する", DX.GetColor(0, 0, 0), BigFont1)

                ' Leaves the setup screen only when a button is pressed over the start box.
                If DX.GetMouseInput() <> 0 Then Exit While
            Else
                DX.DrawBox(190, 270, 450, 320, DX.GetColor(0, 0, 0), 1)
                DX.DrawBox(190, 270, 450, 320, DX.GetColor(255, 255, 255), 0)
                DX.DrawStringToHandle(200, 280, "ゲームを開始する", DX.GetColor(255, 255, 255), BigFont1)
            End If

            DX.WaitTimer(17)
        End While
        '開始
        Draw()
        ' Shows the board for one second before play begins.
        IfEnd()
        DX.WaitTimer(1000)

        ' White moves second, so it first waits for Black's move.
        If TurnBo Then
            WaitNext()
        End If

        ' Starts the game with no passes counted.
        SKIP = 0
        DX.SetWindowText("OnlineOthello" & "  あなた:" & IIf(Turn = White, "白色", "黒色"))
        While True
            IfEnd()
            'プレイヤーを置ける場所があるか
            Dim bo As Boolean = False
            ' Tests every cell without placing anything and stops at the first legal move found.
            For y = 1 To 8
                For x = 1 To 8
                    If Put(y, x, False, Turn) Then
                        bo = True
                        Exit For
                    End If
                Next
                If bo Then Exit For
            Next

            ' With no legal move, this client sends a pass. If the opponent had just passed, SKIP
            ' reaches 2 and the game ends without waiting. For example, the opponent passes (SKIP
            ' 1), this side cannot move, and SKIP becomes 2.
            If bo = False Then
                Online.SendMessage("SKIP")
                SKIP = SKIP + 1
                Debug.Print("SKIP:" & SKIP)
                ' After a single pass, the opponent gets to move.
                If SKIP < 2 Then
                    WaitNext()
                End If
            End If

            ' Two consecutive passes, one from each side, end the game.
            If SKIP >= 2 Then
                Exit While
            End If

            '配置
            If DX.GetMouseInput <> 0 And px <> 0 Then
                ' The click is accepted only when px is non-zero and the hovered cell is a legal
                ' move. Then it is placed with flips, sent as "row/column", and the opponent's
                ' reply is awaited.
                If Put(py, px, False, Turn) Then
                    Put(py, px, True, Turn)
                    ' The move is sent as "row/column", for example "3/5", which TryParseMove on
                    ' the other side expects.
                    Online.SendMessage(py & "/" & px)
                    SKIP = 0
                    WaitNext()
                End If
            End If

            Draw()

            '座標
            posx -= width
            ' posx has just been shifted into board coordinates by subtracting the offset. The
            ' search below resets px and py, so they stay 0 unless the mouse is strictly inside a
            ' cell.
            px = 0
            py = 0
            For y = 1 To 8
                For x = 1 To 8
                    ' Cell x covers pixels from x*60-60 to x*60, exclusive at both ends. For
                    ' example, posx 100 after the shift falls in column 2 (60 to 120).
                    If posx > x * 60 - 60 And posx < x * 60 And posy > y * 60 - 60 And posy < y * 60 Then
                        px = x
                        py = y
                    End If
                Next
            Next

            ' The mouse is read at the end of the frame, so the next pass maps this position to a
            ' cell and checks it for a click.
            DX.GetMousePoint(posx, posy)
            DX.WaitTimer(17)
        End While

        '終了
        '結果
        Dim TempBoard As Integer(,) = Board.Clone
        '初期化
        For y = 1 To 8
            ' TempBoard keeps the final position while Board is emptied, so the result can be
            ' redrawn as sorted stones.
            For x = 1 To 8
                Board(y, x) = Empty
            Next
        Next
        '配置
        Dim whiteCount, blackCount As Integer
        ' The stones are counted while they are rearranged.
        whiteCount = 0
        blackCount = 0
        For y = 1 To 8
            For x = 1 To 8
                ' Each black stone fills the last empty cell scanning back from row 8, column 8.
                ' Each white stone fills the first empty cell scanning forward from row 1, column
                ' 1. This groups each colour at opposite ends of the board.
                Select Case TempBoard(y, x)
                    Case Black
                        blackCount = blackCount + 1
                        Dim bo As Boolean = False
                        ' Scans backward from the bottom-right corner and stops at the first empty
                        ' cell.
                        For sy = 8 To 1 Step -1
                            For sx = 8 To 1 Step -1
                                If Board(sy, sx) = Empty Then
                                    Board(sy, sx) = Black
                                    bo = True
                                    Exit For
                                End If
                            Next
                            If bo Then Exit For
                        Next
                    Case White
                        whiteCount = whiteCount + 1
                        Dim bo As Boolean = False
                        ' Scans forward from the top-left corner and stops at the first empty
                        ' cell.
                        For sy = 1 To 8
                            For sx = 1 To 8
                                If Board(sy, sx) = Empty Then
                                    Board(sy, sx) = White
                                    bo = True
                                    Exit For
                                End If
                            Next
                            If bo Then Exit For
                        Next
                End Select
                ' Redraws after every cell, 100 ms apart, so the sorting plays out as an
                ' animation.
                IfEnd()
                Draw()
                DX.WaitTimer(100)
            Next
        Next
        'テキスト
        Dim strkekka As String
        ' Equal counts are a draw. Otherwise the result compares this client's colour count with
        ' the opponent's.
        If whiteCount = blackCount Then
            strkekka = "　引き分けです。"
        ElseIf Turn = White Then
            If whiteCount > blackCount Then
                strkekka = "あなたの勝ちです。"
            Else
                strkekka = "あなたの負けです。"
            End If
        Else
            If blackCount > whiteCount Then
                strkekka = "あなたの勝ちです。"
            Else
                strkekka = "あなたの負けです。"
            End If
        End If

        ' The result stays on screen until a mouse button is pressed.
        While True
            IfEnd()
            Draw()
            DX.DrawBox(150, 220, 490, 308, DX.GetColor(0, 0, 0), 1)
            DX.DrawBox(150, 220, 490, 308, DX.GetColor(255, 255, 255), 0)
            DX.DrawStringToHandle(150, 220, strkekka, DX.GetColor(255, 255, 255), BigFont2)
            DX.DrawStringToHandle(210, 292, "クリックでタイトル画面に戻る", DX.GetColor(255, 255, 255), MiniFont1)
            If DX.GetMouseInput <> 0 Then
                Exit While
            End If
            DX.WaitTimer(17)
        End While

        ' The connection is closed before the jump back to Game, where a new Online is created.
        Online.Close()

        DX.ClearDrawScreen()
        IfEnd()
        DX.WaitTimer(1000)
        ' Jumps back to Game, which reads the settings again and creates new fonts and a new
        ' connection.
        GoTo Game
    End Sub

    ''' <summary>
    ''' Waits for the opponent's turn. A background task reads messages while this thread keeps
    ''' redrawing.
    ''' </summary>
    Private Sub WaitNext()
        Dim bo As Boolean = True
        ' The task runs until it sees "SKIP" or a move that parses and is legal for the opponent.
        ' It applies that move to Board and resets SKIP to 0. Any other message is ignored.
        Task.Run(Sub()
                     While True
                         Dim message As String = Online.GetMessage
                         ' An opponent pass adds to the same counter that Main checks for two
                         ' consecutive passes.
                         If message = "SKIP" Then
                             SKIP = SKIP + 1
                             Debug.Print("SKIP:" & SKIP)
                             Exit While
                         End If
                         Dim my, mx As Integer
                         ' The move is applied only if it parses and is legal for -Turn. An
                         ' invalid move is dropped and the task reads the next message.
                         If TryParseMove(message, my, mx) AndAlso Put(my, mx, False, -Turn) Then
                             Put(my, mx, True, -Turn)
                             SKIP = 0
                             Exit While
                         End If
                     End While
                     ' Clearing the captured flag ends the animation loop below.
                     bo = False
                 End Sub)
        Dim dotCount As Integer

        ' Redraws the board, and any move the task has applied, every 300 ms.
        While bo
            dotCount = dotCount + 1
            Dim dots As String = ""
            ' dotCount cycles 1, 2, 3, 0, so the message shows one to three dots, then none.
            If dotCount = 4 Then dotCount = 0
            For i = 1 To dotCount
                dots = dots & "."
            Next

            IfEnd()
            DX.ClearDrawScreen()
            Draw()
            DX.DrawBox(160, 210, 490, 250, DX.GetColor(0, 0, 0), 1)
            DX.DrawBox(160, 210, 490, 250, DX.GetColor(255, 255, 255), 0)
            DX.DrawStringToHandle(170, 220, "相手プレイヤーを待っています" & dots, DX.GetColor(255, 255, 255), DefaultFont1)
            DX.WaitTimer(300)
        End While
    End Sub

    ''' <summary>
    ''' Draws the 8x8 grid in 60-pixel cells shifted right by width. The hovered cell gets 5-pixel
    ''' borders.
    ''' </summary>
    Private Sub Draw()
        DX.ClearDrawScreen()

        For y = 1 To 8
            For x = 1 To 8
                DX.DrawBox(x * 60 - 60 + width, y * 60 - 60, x * 60 + width, y * 60, DX.GetColor(255, 255, 255), 0)
                ' py and px are compared with each cell, so nothing is highlighted when they are
                ' 0.
                If y = py And x = px Then
                    DX.DrawLine(x * 60 + width, y * 60 - 60, x * 60 + width, y * 60, DX.GetColor(255, 255, 255), 5)
                    DX.DrawLine(x * 60 - 60 + width, y * 60 - 60, x * 60 - 60 + width, y * 60, DX.GetColor(255, 255, 255), 5)
                    DX.DrawLine(x * 60 - 60 + width, y * 60 - 60, x * 60 + width, y * 60 - 60, DX.GetColor(255, 255, 255), 5)
                    DX.DrawLine(x * 60 - 60 + width, y * 60, x * 60 + width, y * 60, DX.GetColor(255, 255, 255), 5)
                End If
                ' White stones are drawn as filled circles and black stones as outlines, each with
                ' a radius of 25.
                Select Case Board(y, x)
                    Case White
                        DX.DrawCircle(x * 60 - 30 + width, y * 60 - 30, 25, DX.GetColor(255, 255, 255), 1)
                    Case Black
                        DX.DrawCircle(x * 60 - 30 + width, y * 60 - 30, 25, DX.GetColor(255, 255, 255), 0)
                End Select
            Next
        Next
    End Sub

    'シミュレート自動調整
    Private Function Put(ByVal y As Integer, ByVal x As Integer, ByVal place As Boolean, turn As Integer) As Boolean
        ' Tests, and when place is True performs, a move at row y, column x for the colour turn.
        ' It returns True if at least one direction flips stones.
        Dim kaku_dir_x, kaku_dir_y As Integer
        ' An occupied cell is never a legal move.
        If Board(y, x) <> Empty Then
            Return False
        End If

        Dim bo As Boolean = False

        ' Cases 1 to 8 set the eight compass directions as column and row steps.
        For i = 1 To 8
            Select Case i
                Case 1
                    kaku_dir_x = 1
                    kaku_dir_y = 0
                Case 2
                    kaku_dir_x = -1
                    kaku_dir_y = 0
                Case 3
                    kaku_dir_x = 0
                    kaku_dir_y = 1
                Case 4
                    kaku_dir_x = 0
                    kaku_dir_y = -1
                Case 5
                    kaku_dir_x = 1
                    kaku_dir_y = 1
                Case 6
                    kaku_dir_x = -1
                    kaku_dir_y = -1
                Case 7
                    kaku_dir_x = 1
                    kaku_dir_y = -1
                Case 8
                    kaku_dir_x = -1
                    kaku_dir_y = 1
            End Select

            If y + kaku_dir_y <= 8 And y + kaku_dir_y >= 1 And x + kaku_dir_x <= 8 And x + kaku_dir_x >= 1 Then

                ' A direction only counts if the adjacent cell holds an opponent stone.
                If Board(y + kaku_dir_y, x + kaku_dir_x) = -turn Then

                    ' Walks outward along the direction. It stops at the board edge or an empty
                    ' cell, or succeeds at the first own-colour stone.
                    For i2 = 1 To 8
                        If y + kaku_dir_y * i2 > 8 Or y + kaku_dir_y * i2 < 1 Or x + kaku_dir_x * i2 > 8 Or x + kaku_dir_x * i2 < 1 Then
                            Exit For
                        End If
                        If Board(y + kaku_dir_y * i2, x + kaku_dir_x * i2) = Empty Then
                            Exit For
                        End If

                        ' A closing own stone makes the move legal in this direction.
                        If Board(y + kaku_dir_y * i2, x + kaku_dir_x * i2) = turn Then
                            If place Then
                                ' i3 from 0 includes the placed cell itself. For example, placing
                                ' at row 4, column 3 facing right, with an opponent at column 4
                                ' and an own stone at column 5, gives i2 = 2 and sets columns 3, 4
                                ' and 5.
                                For i3 = 0 To i2
                                    Board(y + kaku_dir_y * i3, x + kaku_dir_x * i3) = turn
                                Next
                            End If
                            bo = True
                            Exit For
                        End If
                    Next
                End If
            End If

        Next

        Return bo
    End Function

    ''' <summary>
    ''' Accepts only "row/column" made of two integers, such as "3/5", which sets y to 3 and x to 5.
    ''' </summary>
    Private Function TryParseMove(ByVal msg As String, ByRef y As Integer, ByRef x As Integer) As Boolean
        If msg Is Nothing Then Return False
        Dim parts As String() = msg.Split("/"c)
        If parts.Length <> 2 Then Return False
        If Not Integer.TryParse(parts(0), y) OrElse Not Integer.TryParse(parts(1), x) Then Return False
        ' Values outside 1 to 8, such as "9/1", are rejected so that Put never indexes off the
        ' board.
        Return y >= 1 AndAlso y <= 8 AndAlso x >= 1 AndAlso x <= 8
    End Function

    Private Function AppPath() As String
        ' The directory of the running assembly, where Setting.txt and Online.txt are read from.
        Return IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    End Function

    ''' <summary>
    ''' DX.ProcessMessage returns -1 when the window is closed. The connection and DxLib are shut
    ''' down, then the process ends.
    ''' </summary>
    Private Sub IfEnd()
        '終了
        If DX.ProcessMessage = -1 Then
            ' Online is still Nothing before a player is chosen on the title screen.
            If Online IsNot Nothing Then
                Online.Close()
            End If
            DX.DxLib_End()
            End
        End If
    End Sub
End Module
