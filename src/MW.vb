' Runs the game's frame loop and its in-play logic. Each pass reads input and either hands the
' frame to a scene chosen by ActionFlag or runs the playfield: ShowEnemy spawns from the stage
' table and detects a clear, Jiki moves the ship, TekiMove moves enemies, CheckCrash settles hits,
' and DrawEnemy and DrawMisc draw enemies, enemy shots and the status bar. Shared state lives in
' Tool: the Enemy, MTama and ETama slot arrays, the ship at MX and MY_Renamed, HP, Flash, Des,
' Dam, Mag, and ActionFlag with FlagTim. Teki fills the first hidden Enemy slot, bosses tie
' children to it through Link, and Death or Bakuhatsu turn a slot into explosions 42 to 44.
Option Strict Off
Option Explicit On
Module MW
    '==================================================================
    Public Sub MainLoop()                           'メインループ
        ' Each pass of this loop is one frame. It only ends through the Visible test, and DoEvents
        ' at the bottom lets the form handle its events between frames.
        Do
            ' Tested first, so hiding the window ends MainLoop at the start of the next pass
            ' without building another frame.
            If Not Win.Visible Then Exit Sub

            Tool.CustomTimer()                 '時間関連

            ' The keys seen last frame are saved into the P fields before InputProc reads new
            ' ones. Code later in the frame can then tell a fresh press from a held key by testing
            ' KeyX And Not PKX, as Jiki does with KeyC.
            Tool.PKU = Tool.KeyU                    '前回のキー入力
            Tool.PKD = Tool.KeyD
            Tool.PKL = Tool.KeyL
            Tool.PKR = Tool.KeyR
            Tool.PKS = Tool.KeyS
            Tool.PKC = Tool.KeyC
            Tool.PKS2 = Tool.KeyS2

            Tool.InputProc()                                    '入力

            ' While NStop is set, no scene, movement or drawing runs. Only the "-PAUSE-" text and
            ' RefreshWindow follow, so nothing in the game advances until it clears.
            If Tool.NStop Then
            Else
                Tool.KeyBufferProc()
                ' Values 3 to 6 give the whole frame to a scene routine. Play (0), game over (1)
                ' and stage clear (2) all fall to Case Else, so the playfield keeps running behind
                ' those two overlays.
                Select Case Tool.ActionFlag
                    Case 3 : Call Scene.VersionInfo()
                    Case 4 : Call Scene.MusicPlayer()
                    Case 5 : Call Scene.EnemyViewer()
                    Case 6 : Call Scene.Ending()                 'エンディングシーン

                    Case Else

                        Tool.DrawBack()                    '背景描画

                        ' With PlayStage 0 the jump to SKIPDRAW also passes over the pause text
                        ' and RefreshWindow, leaving only DoEvents for this pass.
                        If Tool.PlayStage = 0 Then GoTo SKIPDRAW
                        ' ShowEnemy comes before TekiMove, so an enemy spawned this frame moves
                        ' once before it is tested and drawn. It also decides stage clear, using
                        ' the enemy count that DrawEnemy left from the previous frame.
                        ShowEnemy()                         '敵をセット

                        ' During game over or stage clear the ship neither moves nor is drawn, but
                        ' enemies go on moving. A stage started in this pass (from the title or a
                        ' stage clear) has FlagTim 0 and no recorded keys yet, so the ship waits
                        ' for the next frame, as a replay of the stage does.
                        If Tool.ActionFlag = 0 And Tool.FlagTim > 0 Then Jiki()
                        ' Movement happens before CheckCrash and drawing, so the positions tested
                        ' for hits are the ones drawn this frame.
                        TekiMove()                          '敵の動き

                        ' The ship is drawn before the enemies, so enemies and their shots cover
                        ' it where they overlap.
                        If Tool.ActionFlag = 0 Then JikiDraw()               '自機描画
                        ' CheckCrash also runs during game over and stage clear. Player shots
                        ' still on screen can hit enemies, while its ship-versus-enemy part
                        ' requires ActionFlag 0.
                        CheckCrash()                 '当たり判定

                        ' DrawEnemy also moves, counts and hit-tests enemy shots, so those shots
                        ' keep flying in every mode that reaches this line.
                        DrawEnemy()                     '敵描画
                        ' DrawMisc is where HP at or below 0 turns into game over, after this
                        ' frame's hits from CheckCrash and DrawEnemy have been counted.
                        DrawMisc()                      '他の描画

                        If Tool.ActionFlag = 1 Then Tool.GameOver()              'ゲームオーバー処理
                End Select
            End If

            ' Drawn after the scene code, so the text sits on top of whatever the frame shows.
            If Tool.NStop Then Tool.DrawText("-PAUSE-", 72, 67, False, 2, 2, 10) '一時停止

            Call Tool.RefreshWindow(0)

SKIPDRAW:
            System.Windows.Forms.Application.DoEvents()
        Loop
    End Sub

    '------------------------------------------------------------------
    Public Sub DrawMisc()           'その他の描画
        Dim Lev As Integer, k As Integer, i As Integer

        Dim MS As String
        Dim S As String

        ' Flash counts down one per frame. While it is above 0 the ship blinks in JikiDraw, and
        ' enemy shots, contact and the beam cannot hurt it; DamageProc(1, 15) from a shot gives 15
        ' such frames.
        If Tool.Flash > 0 Then Tool.Flash = Tool.Flash - 1
        ' The ActionFlag = 0 test makes this fire only once. HP is clamped to 0 so the bar below
        ' gets width 0 rather than a negative one, and FlagTim restarts so game over counts its
        ' frames from here.
        If Tool.HP <= 0 And Tool.ActionFlag = 0 Then
            Tool.HP = 0
            Tool.FlagTim = 0
            Tool.ActionFlag = 1
            Call Stools.MTFadeOut(5000)
            Tool.PreIndex = 0
        End If

        ' Copies a 256 by 33 panel from dc(4) onto rows 150 to 182. That is the strip under the
        ' 150-pixel-high playfield where the rest of this method draws.
        Call Tool.BitBlt(Tool.TDc, 0, 150, 256, 33, Tool.dc(4), 600, 300, Tool.SrcCopy)

        'HP関連
        Call Tool.StretchBlt(Tool.TDc, 80, 166, 6 * Tool.HP, 12, Tool.dc(0), 130, 18, 60, 12, Tool.SrcCopy)

        '周囲の情報
        S = "STAGE - " & Tool.PlayStage
        Call Tool.DrawText(S, 10, 154, True, 1, 1, 10)

        Dim Nokori As Integer
        ' The shown score is Cont, plus the Destroyed and Damaged values StageClear saved for each
        ' stage index below PlayStage, plus the current Des. The current stage's Dam only counts
        ' once the stage is cleared and saved.
        Nokori = Tool.Cont
        For i = 0 To Tool.PlayStage - 1
            Nokori = Nokori + Tool.Destroyed(i) + Tool.Damaged(i)
        Next
        ' Padding with six spaces and keeping the last 7 characters right-aligns the score. 1234
        ' shows as "   1234", and a score of more than 7 digits keeps only its last 7.
        S = "SCORE - " & Right("      " & (Nokori + Tool.Des), 7)
        Call Tool.DrawText(S, 90, 154, True, 1, 1, 10)

        ' Multipliers up to 5 are drawn small as "X3". From 6 up, the X moves left to 212 and the
        ' number is drawn at double size.
        If Tool.Mag < 6 Then
            S = "X" & Tool.Mag
            Call Tool.DrawText(S, 220, 170, True, 1, 1, 10)
        Else
            S = "X"
            Call Tool.DrawText(S, 212, 170, True, 1, 1, 10)
            S = Tool.Mag
            Call Tool.DrawText(S, 220, 162, True, 2, 2, 10)
        End If
        ' At the cap of 10, one edge of a box around the multiplier is drawn per frame, going top,
        ' right, bottom, left with FlagTim Mod 4, so the box seems to chase round.
        If Tool.Mag = 10 Then
            Select Case Tool.FlagTim Mod 4
                Case 0 : Call Tool.MoveToEx(Tool.TDc, 210, 160, 0) : Call Tool.LineTo(Tool.TDc, 252, 160)
                Case 1 : Call Tool.MoveToEx(Tool.TDc, 252, 160, 0) : Call Tool.LineTo(Tool.TDc, 252, 180)
                Case 2 : Call Tool.MoveToEx(Tool.TDc, 210, 180, 0) : Call Tool.LineTo(Tool.TDc, 252, 180)
                Case 3 : Call Tool.MoveToEx(Tool.TDc, 210, 160, 0) : Call Tool.LineTo(Tool.TDc, 210, 180)
            End Select
        End If
        ' Debug readouts never appear in demonstrations (ReplayMode 2 and above). Level 1 shows
        ' the stage's destroyed and appeared points and Dam; level 3 adds the timers, shot and
        ' enemy counts, play count and keys.
        If Tool.ReplayMode < 2 Then
            If Tool.DebugLevel >= 1 Then
                S = "R-" & Tool.DestEnemy(Tool.PlayStage) & "/" & Tool.AppEnemy(Tool.PlayStage)
                Call Tool.DrawText(S, 0, 0, False, 1, 1, 10)

                S = "B-" & Tool.Dam
                Call Tool.DrawText(S, 80, 0, False, 1, 1, 10)
            End If

            If Tool.DebugLevel >= 3 Then
                S = "F-" & Tool.FlagTim
                Call Tool.DrawText(S, 200, 0, False, 1, 1, 10)

                S = "T-" & Tool.Tim
                Call Tool.DrawText(S, 144, 0, False, 1, 1, 10)

                S = "S-" & Tool.TamaExistance
                Call Tool.DrawText(S, 0, 142, True, 1, 1, 10)

                S = "E-" & Tool.Existance
                Call Tool.DrawText(S, 48, 142, True, 1, 1, 10)

                S = "M-" & Stools.MTGetPlayCount()
                Call Tool.DrawText(S, 96, 142, True, 1, 1, 10)

                ' CInt(True) is -1 in Visual Basic, so negating it turns each key into "1" or "0".
                ' Holding up and shot gives "K-100010", in the order U, D, L, R, S, C.
                S = CStr(-CInt(Tool.KeyU)) & CStr(-CInt(Tool.KeyD)) & CStr(-CInt(Tool.KeyL)) & CStr(-CInt(Tool.KeyR)) & CStr(-CInt(Tool.KeyS)) & CStr(-CInt(Tool.KeyC))
                S = "K-" & S
                Call Tool.DrawText(S, 168, 142, True, 1, 1, 10)
            End If
        End If
        Select Case Tool.ReplayMode
            Case 1

                ' \ binds tighter than Mod, so this is (FlagTim \ 20) Mod 2: the text shows for 20
                ' frames and hides for 20.
                If Tool.FlagTim \ 20 Mod 2 = 0 Then Call Tool.DrawText("REPLAY", 20, 162, True, 1, 1, 10)

            Case 2
                ' Demonstration timing in FlagTim: the banner blinks for the first 800 frames, the
                ' high score pages start at 1600 and the ratio pages at 2800. At 4000, ResetProc
                ' ends the demonstration.
                k = 1600
                If Tool.FlagTim < k \ 2 And Tool.FlagTim \ 20 Mod 2 = 0 Then Call Tool.DrawText("- DEMONSTRATION -", 60, 60, True, 1, 2, 10)

                S = "- HI SCORE -"
                ' Each string is given a window of FlagTim values. The heading holds from k to k +
                ' 900, while each level's block gets its own 300 frames in turn.
                Call Scene.DrawEndingString(S, 0, 10, 2, k, k + 900, True)

                For Lev = 0 To 2
                    ' Choose is 1-based, so the 0-based level and rank are shifted by one.
                    S = Choose(Lev + 1, "- NORMAL -", "- HARD -", "- EXPERT -")
                    Call Scene.DrawEndingString(S, 0, 30, 2, k + 300 * Lev, k + 300 * Lev + 200, True)
                    For i = 0 To 4
                        MS = Choose(i + 1, "1ST", "2ND", "3RD", "4TH", "5TH")
                        MS = MS & " " & Right("      " & Tool.HiScore(Lev, i), 7) & " " & Tool.HiScoreName(Lev, i)
                        ' Each row of a level appears 20 frames after the row above. With k at
                        ' 1600, the NORMAL "3RD" row gets 1660 to 1840 and the HARD one 1960 to
                        ' 2140.
                        Call Scene.DrawEndingString(MS, 0, 50 + i * 20, 2, k + 20 * i + Lev * 300 + 20, k + 20 * i + Lev * 300 + 200, True)
                    Next
                Next

                k = k + 1200

                S = "- HI RATIO -"
                Call Scene.DrawEndingString(S, 0, 10, 2, k, k + 900, True)

                For Lev = 0 To 2
                    S = Choose(Lev + 1, "- NORMAL -", "- HARD -", "- EXPERT -")
                    Call Scene.DrawEndingString(S, 0, 30, 2, k + 300 * Lev, k + 300 * Lev + 200, True)
                    For i = 0 To 4
                        MS = Choose(i + 1, "1ST", "2ND", "3RD", "4TH", "5TH")
                        ' "{0:00.0}" pads to two digits before the point: 87.5 shows as "87.5%"
                        ' and 5 as "05.0%".
                        MS = MS & String.Format(" {0:00.0}%", Tool.DestRatio(Lev, i)) & " " & Tool.DestRatioName(Lev, i)
                        Call Scene.DrawEndingString(MS, 0, 50 + i * 20, 2, k + 20 * i + Lev * 300 + 20, k + 20 * i + Lev * 300 + 200, True)
                    Next
                Next
                k = k + 1200

                If Tool.FlagTim >= k Then Call Tool.ResetProc()

            Case 3
                ' In ReplayMode 3 the banner blinks the same way, but this method never ends that
                ' mode.
                If Tool.FlagTim \ 20 Mod 2 = 0 Then Call Tool.DrawText("- DEMONSTRATION -", 60, 60, True, 1, 1, 10)

        End Select
    End Sub

    '------------------------------------------------------------------
    Public Sub DrawEnemy()              '敵の描画
        ' Lev holds the enemy's type here and indexes EW, EH, EX and EY.
        Dim Lev As Integer, k As Integer, Tmp As Integer, Z As Integer

        Dim Num As Integer
        Dim Corner(3) As Tool.POINTAPI
        Dim TmpEx As Single

        Dim S As String

        Num = 0

        ' Two passes draw every ZParam 0 enemy before any ZParam 1 one, so the shapes and shots
        ' that Teki gives ZParam 1 (18, 20, 27 to 30, 36) lie on top. Death and Bakuhatsu set
        ' ZParam 0 for explosions.
        For Z = 0 To 1                      '描画(奥から)
            For k = 0 To Tool.NumE
                With Tool.Enemy(k)
                    If .Shown And .ZParam = Z Then
                        Lev = .EType
                        ' Num counts every shown enemy, explosions included. It becomes Existance,
                        ' which ShowEnemy reads on the next frame, so a stage is not cleared until
                        ' the last explosion has faded.
                        Num = Num + 1
                        ' OwnerDraw 0 draws only the sprite, 1 only the special shapes below, and
                        ' 2 both.
                        If Not .OwnerDraw = 1 Then
                            '通常描画
                            Call Tool.BitBlt(Tool.TDc, .x - Tool.EW(Lev), .y - Tool.EH(Lev), Tool.EW(Lev) * 2, Tool.EH(Lev) * 2, Tool.dc(1), Tool.EX(.EType), Tool.EY(.EType), Tool.SrcAnd)
                            Call Tool.BitBlt(Tool.TDc, .x - Tool.EW(Lev), .y - Tool.EH(Lev), Tool.EW(Lev) * 2, Tool.EH(Lev) * 2, Tool.dc(0), Tool.EX(.EType), Tool.EY(.EType), Tool.SrcInvert)
                        End If
                        '特殊描画
                        If .OwnerDraw > 0 Then
                            Select Case Lev
                                Case 18 '方向性エナジー(直)
                                    Call Tool.SetBrush(0)
                                    ' The ellipse is 16 wide and 2 * Param3 tall. EnergyMove grows
                                    ' Param3 by 1.5 per frame until it reaches Param4.
                                    Call Tool.Ellipse(Tool.TDc, .x - 8, .y - .Param3, .x + 8, .y + .Param3)

                                Case 20 '方向性エナジー(水平世界)
                                    ' This is a line through (x, y) with half length Param3 at
                                    ' angle Param2 degrees. RADIAN turns degrees into the radians
                                    ' that Math.Cos and Math.Sin need.
                                    Call Tool.MoveToEx(Tool.TDc, .x + .Param3 * Math.Cos(.Param2 * Tool.RADIAN), .y + .Param3 * Math.Sin(.Param2 * Tool.RADIAN), 0)
                                    Call Tool.LineTo(Tool.TDc, .x - .Param3 * Math.Cos(.Param2 * Tool.RADIAN), .y - .Param3 * Math.Sin(.Param2 * Tool.RADIAN))

                                Case 21 '方向性エナジー(四の形)
                                    Call Tool.SetBrush(1)
                                    ' The corners sit on a circle of radius Param1 at angles
                                    ' Param2, 180 - Param2, 180 + Param2 and -Param2 from the
                                    ' rotation Param3, in order round the circle. The polygon is
                                    ' therefore a rectangle with half width Param1 * Sin(Param2),
                                    ' the same measure CheckCrash tests.
                                    Corner(0).x = .x + .Param1 * Math.Cos((.Param2 + .Param3) * Tool.RADIAN)
                                    Corner(0).y = .y + .Param1 * Math.Sin((.Param2 + .Param3) * Tool.RADIAN)
                                    Corner(1).x = .x + .Param1 * Math.Cos((180 - .Param2 + .Param3) * Tool.RADIAN)
                                    Corner(1).y = .y + .Param1 * Math.Sin((180 - .Param2 + .Param3) * Tool.RADIAN)
                                    Corner(2).x = .x + .Param1 * Math.Cos((180 + .Param2 + .Param3) * Tool.RADIAN)
                                    Corner(2).y = .y + .Param1 * Math.Sin((180 + .Param2 + .Param3) * Tool.RADIAN)
                                    Corner(3).x = .x + .Param1 * Math.Cos((-.Param2 + .Param3) * Tool.RADIAN)
                                    Corner(3).y = .y + .Param1 * Math.Sin((-.Param2 + .Param3) * Tool.RADIAN)
                                    Call Tool.Polygon(Tool.TDc, Corner(0), 4)

                                Case 29 'エナジー(p)
                                    Call Tool.SetBrush(0)
                                    TmpEx = 8
                                    ' The orb grows from nothing to radius 8 over its first 64
                                    ' frames, for example radius 4 at frame 32. EnergyMove starts
                                    ' moving it at frame 64.
                                    If .Frame < 64 Then TmpEx = 8 * (.Frame / 64)
                                    Call Tool.Ellipse(Tool.TDc, .x - TmpEx, .y - TmpEx, .x + TmpEx, .y + TmpEx)

                                Case 30 'ネットミニ(g)
                                    Call Tool.SetBrush(0)
                                    ' Until frame Param3, a core of radius 10 plus or minus 3
                                    ' pulses. After that only the spreading ring is drawn, its
                                    ' radius 7.5 per frame past Param3, so 300 on the 40th frame,
                                    ' the last before EnergyMove hides it.
                                    If .Frame <= .Param3 Then
                                        TmpEx = 10 + 3 * Math.Sin(.Frame / 2)
                                        Call Tool.Ellipse(Tool.TDc, .x - TmpEx, .y - TmpEx, .x + TmpEx, .y + TmpEx)
                                        If .Param5 = 0 Then
                                            TmpEx = (.Frame - .Param3) * 2.5
                                            Call Tool.Ellipse(Tool.TDc, .x - TmpEx, .y - TmpEx, .x + TmpEx, .y + TmpEx)
                                        End If
                                    Else
                                        If .Param5 = 0 Then
                                            TmpEx = (.Frame - .Param3) * 7.5
                                            Call Tool.Ellipse(Tool.TDc, .x - TmpEx, .y - TmpEx, .x + TmpEx, .y + TmpEx)
                                        End If
                                    End If

                                Case 46 'ラブピ子
                                    ' The sprite is split in two. Its upper half is drawn Param3
                                    ' above its usual place, and the lower half, taken EH further
                                    ' down the source, Param3 below, so the enemy opens as
                                    ' ZakoMove raises Param3.
                                    Call Tool.BitBlt(Tool.TDc, .x - Tool.EW(Lev), .y - Tool.EH(Lev) - .Param3, Tool.EW(Lev) * 2, Tool.EH(Lev), Tool.dc(1), Tool.EX(.EType), Tool.EY(.EType), Tool.SrcAnd)
                                    Call Tool.BitBlt(Tool.TDc, .x - Tool.EW(Lev), .y - Tool.EH(Lev) - .Param3, Tool.EW(Lev) * 2, Tool.EH(Lev), Tool.dc(0), Tool.EX(.EType), Tool.EY(.EType), Tool.SrcInvert)

                                    Call Tool.BitBlt(Tool.TDc, .x - Tool.EW(Lev), .y + .Param3, Tool.EW(Lev) * 2, Tool.EH(Lev), Tool.dc(1), Tool.EX(.EType), Tool.EY(.EType) + Tool.EH(Lev), Tool.SrcAnd)
                                    Call Tool.BitBlt(Tool.TDc, .x - Tool.EW(Lev), .y + .Param3, Tool.EW(Lev) * 2, Tool.EH(Lev), Tool.dc(0), Tool.EX(.EType), Tool.EY(.EType) + Tool.EH(Lev), Tool.SrcInvert)

                                    ' While opening (Param2 below Param1), a circle the size of
                                    ' the gap flashes on even FlagTim values.
                                    If .Param2 < .Param1 And .FlagTim Mod 2 = 0 Then Call Tool.Ellipse(Tool.TDc, .x - .Param3, .y - .Param3, .x + .Param3, .y + .Param3)

                                Case 32 '円ボス
                                    ' From frame 350 the ring is drawn on frames whose Frame Mod 3
                                    ' is below |ActionFlag|: every frame at -3, 3 or -5, two in
                                    ' three at 2, and one in three at 1. Its radius is Frame - 350
                                    ' until it settles at about 30 from frame 381.
                                    If .Frame >= 350 And .Frame Mod 3 <= Math.Abs(.ActionFlag) - 1 Then
                                        Call Tool.SetBrush(1)

                                        If .Frame >= 381 Then
                                            Call Tool.Ellipse(Tool.TDc, .x - 31, .y - 31, .x + 30, .y + 30)
                                        Else
                                            Call Tool.Ellipse(Tool.TDc, .x - (.Frame - 350), .y - (.Frame - 350), .x + (.Frame - 350), .y + (.Frame - 350))
                                        End If
                                    End If

                                Case 35
                                    ' T0 = 90 - Nanido * 8, as in BossMove. For 30 frames from T0
                                    ' the aim line grows 10 pixels a frame, up to 300. After that,
                                    ' once BossMove has made Param4 non-negative, the beam is a
                                    ' circle of radius Param4 at the boss plus a 320-pixel band of
                                    ' width 2 * Param4 along Param3.
                                    If .ActionFlag = 7 And .FlagTim >= 90 - Tool.Nanido * 8 Then
                                        Tmp = .FlagTim - (90 - Tool.Nanido * 8)
                                        If Tmp <= 30 Then
                                            Call Tool.MoveToEx(Tool.TDc, .x, .y, 0)
                                            ' Here Kakudo takes the ship first and the boss
                                            ' second, the reverse of Nerau, and cos and sin are
                                            ' added rather than negated. The line therefore points
                                            ' the way an aimed shot would go.
                                            Call Tool.LineTo(Tool.TDc, .x + 10 * Tmp * Math.Cos(.Param3 * Tool.RADIAN), .y + 10 * Tmp * Math.Sin(.Param3 * Tool.RADIAN))
                                        Else
                                            If .Param4 >= 0 Then
                                                Call Tool.SetBrush(2)
                                                Call Tool.Ellipse(Tool.TDc, .x - .Param4, .y - .Param4, .x + .Param4, .y + .Param4)
                                                Corner(0).x = .x + .Param4 * Math.Cos((.Param3 - 90) * Tool.RADIAN)
                                                Corner(0).y = .y + .Param4 * Math.Sin((.Param3 - 90) * Tool.RADIAN)
                                                Corner(3).x = .x + .Param4 * Math.Cos((.Param3 + 90) * Tool.RADIAN)
                                                Corner(3).y = .y + .Param4 * Math.Sin((.Param3 + 90) * Tool.RADIAN)
                                                Corner(1).x = Corner(0).x + 320 * Math.Cos(.Param3 * Tool.RADIAN)
                                                Corner(1).y = Corner(0).y + 320 * Math.Sin(.Param3 * Tool.RADIAN)
                                                Corner(2).x = Corner(3).x + 320 * Math.Cos(.Param3 * Tool.RADIAN)
                                                Corner(2).y = Corner(3).y + 320 * Math.Sin(.Param3 * Tool.RADIAN)
                                                Call Tool.Polygon(Tool.TDc, Corner(0), 4)
                                            End If
                                        End If
                                    ' In these states OwnerDraw is 1 and the sprite is drawn one
                                    ' source row at a time. Each row is shifted sideways by an
                                    ' amount that scales with Link, so Link 0 puts every row
                                    ' straight and gives the plain sprite.
                                    ElseIf .ActionFlag = 0 Or (.ActionFlag >= 11 And .ActionFlag <= 14) Or .ActionFlag = 20 Then
                                        For Tmp = 0 To Tool.EH(35) * 2 - 1
                                            ' Math.Sign(Tmp Mod 2 - 0.5) is -1 on even rows and 1
                                            ' on odd ones, so even and odd rows move in opposite
                                            ' directions.
                                            TmpEx = .x + -1 * Math.Sign(Tmp Mod 2 - 0.5) * .Link * 4 * Math.Sin(.Link / 50 + Tmp * 2 * .Link / 100) - Tool.EW(35)
                                            Call Tool.BitBlt(Tool.TDc, TmpEx, .y - Tool.EH(35) + Tmp, Tool.EW(35) * 2, 1, Tool.dc(1), Tool.EX(35), Tool.EY(35) + Tmp, Tool.SrcAnd)
                                            Call Tool.BitBlt(Tool.TDc, TmpEx, .y - Tool.EH(35) + Tmp, Tool.EW(35) * 2, 1, Tool.dc(0), Tool.EX(35), Tool.EY(35) + Tmp, Tool.SrcInvert)
                                        Next
                                    End If

                                Case 36
                                    Call Tool.SetBrush(0)
                                    ' Math.Sin takes radians, so the radius of 7 plus or minus 2
                                    ' swings quickly, once every 6.3 frames or so.
                                    TmpEx = 7 + 2 * Math.Sin(.Frame)
                                    Call Tool.Ellipse(Tool.TDc, .x - TmpEx, .y - TmpEx, .x + TmpEx, .y + TmpEx)

                            End Select
                        End If


                        ' Only damageable enemies (HitType 0) get the HP readout, centred at 4
                        ' pixels per character.
                        If .HitType = 0 Then
                            If Tool.DebugLevel >= 2 And Tool.ReplayMode < 2 Then
                                S = .HP
                                Tmp = Len(S)
                                Call Tool.DrawText(S, .x - 4 * Tmp, .y - 4, False, 1, 1, 10)
                            End If
                        End If

                    End If
                End With
            Next
        Next
        ' Existance is stored here for ShowEnemy. TamaExistance is reset and rebuilt in the shot
        ' loop below.
        Tool.Existance = Num
        Tool.TamaExistance = 0
        ' Enemy shots move by (Param1, Param2) per frame here rather than in TekiMove, so each is
        ' moved, drawn and checked in one pass.
        For k = 0 To Tool.NumT                     '子弾描画
            With Tool.ETama(k)
                If .Shown Then
                    '子弾移動
                    .x = .x + .Param1
                    .y = .y + .Param2
                End If
                ' A shot is removed only when it is past an edge and still heading outward; one at
                ' x -5 moving right is kept. The margins are 4 pixels on the left and top, x 260
                ' on the right and y 154 below.
                If (.x < -1 * 4 And .Param1 <= 0) Or (.x > 260 And .Param1 >= 0) Or (.y < -1 * 4 And .Param2 <= 0) Or (.y > 154 And .Param2 >= 0) Then .Shown = False
                If .Shown Then
                    '事後子弾描画
                    Tool.TamaExistance = Tool.TamaExistance + 1
                    ' Shots are 8 by 8 and use column Anim * 8 of source row 8. The second pass
                    ' uses SrcPaint, an OR, where enemies use SrcInvert.
                    Call Tool.BitBlt(Tool.TDc, .x - 4, .y - 4, 8, 8, Tool.dc(1), Tool.Anim * 8, 8, Tool.SrcAnd)
                    Call Tool.BitBlt(Tool.TDc, .x - 4, .y - 4, 8, 8, Tool.dc(0), Tool.Anim * 8, 8, Tool.SrcPaint)
                    '自機との当たり判定
                    If .x - Tool.MX < 7 And .x - Tool.MX > -7 And .y - Tool.MY_Renamed < 4 And .y - Tool.MY_Renamed > -4 And Tool.Flash = 0 And Tool.ActionFlag = 0 Then
                        .Shown = False
                        Call DamageProc(1, 15)
                    End If
                End If
            End With
        Next k
    End Sub
    ''' <summary>
    ''' Applies one hit to the ship. HP drops by DamagePoint, Flash gives FlashFrame frames in which
    ''' the ship cannot be hurt again, a sound plays, and Mag falls by one only when above 1. HP may
    ''' go below 0 here; DrawMisc clamps it and starts game over. Enemy shots call this with (1,
    ''' 15); contact and the beam pass the enemy's HitDamage and HitFlash.
    ''' </summary>
    Public Sub DamageProc(ByVal DamagePoint As Integer, ByVal FlashFrame As Integer)
        Tool.Syou = True
        Tool.HP = Tool.HP - DamagePoint
        Tool.Flash = FlashFrame
        Call Stools.PlayResSound(Stools.Crash)       'ダメージ
        If Tool.Mag > 1 Then Tool.Mag = Tool.Mag - 1
    End Sub

    '------------------------------------------------------------------
    Public Sub CheckCrash()                     '敵との当たり判定
        ' Runs in two parts: each of the nine player shots against every enemy, then, during play
        ' with no Flash, every enemy body against the ship.
        Dim i As Integer, TamaX As Integer, TamaY As Integer
        Dim k As Integer, Tmp As Single, HitFlag As Boolean
        Dim ExistTama As Boolean

        ' Slots 0 to 4 are the forward shots, 5 and 6 the downward pair, and 7 and 8 the upward
        ' pair that Jiki fires.
        For i = 0 To 8                           '自機の弾と敵
            With Tool.MTama(i)
                ' TamaX and TamaY hold the shot's position, converted to whole pixels.
                TamaX = .x
                TamaY = .y
                ' ExistTama is a copy taken before the enemy loop. The hit test below also checks
                ' MTama(i).Shown, which a hit clears, so one shot damages at most one enemy even
                ' though later enemies still test the copy.
                ExistTama = .Shown
                If ExistTama Then
                    For k = 0 To Tool.NumE
                        With Tool.Enemy(k)
                            If .Shown Then
                                HitFlag = False                 '敵を移動

                                ' The default box is the sprite's half width and half height plus
                                ' 1 on each side of the enemy's centre.
                                If .HitShape = 0 Then
                                    If Math.Abs(.x - TamaX) < Tool.EW(.EType) + 1 And Math.Abs(.y - TamaY) < Tool.EH(.EType) + 1 And .Shown And ExistTama Then HitFlag = True
                                Else
                                    ' Type 37's box is 2 pixels taller on each side than the
                                    ' default one.
                                    If .EType = 37 Then                 '敵と当たり判定
                                        If Math.Abs(.x - TamaX) < Tool.EW(.EType) + 1 And Math.Abs(.y - TamaY) < Tool.EH(.EType) + 3 And .Shown And ExistTama Then HitFlag = True
                                    ElseIf .EType = 21 Then
                                        ' Tmp is the shot's distance from the centre. The
                                        ' rectangle test then compares its distance from the axis
                                        ' at angle Param3 with the half width Param1 * Sin(Param2)
                                        ' that DrawEnemy uses.
                                        Tmp = Math.Sqrt(Math.Pow(TamaX - .x, 2) + Math.Pow(TamaY - .y, 2))
                                        If Tmp < .Param1 And .Shown And ExistTama Then
                                            If Math.Abs(Tmp * Math.Sin((Tool.Kakudo(TamaX, TamaY, .x, .y) - .Param3) * Tool.RADIAN)) <= .Param1 * Math.Sin(.Param2 * Tool.RADIAN) Then HitFlag = True
                                        End If
                                    ' There are two boxes, one per half, centred 4 + Param3 above
                                    ' and below the centre so they follow the halves as they part.
                                    ElseIf .EType = 46 Then
                                        If Math.Abs(.x - TamaX) < Tool.EW(.EType) And Math.Abs(.y - 4 - .Param3 - TamaY) < Tool.EH(.EType) / 2 And .Shown And ExistTama Then HitFlag = True
                                        If Math.Abs(.x - TamaX) < Tool.EW(.EType) And Math.Abs(.y + 4 + .Param3 - TamaY) < Tool.EH(.EType) / 2 And .Shown And ExistTama Then HitFlag = True
                                    ElseIf .EType = 31 Then '角系と当たり判定
                                        ' The shape is a 16-pixel-wide block from x + 8 to x + 24
                                        ' reaching 32 up and down, plus a strip 12 pixels tall
                                        ' running left from x + 8 to x - 24. BossMove fires
                                        ' straight shots from x - 24, the strip's end.
                                        If TamaX >= .x + 8 And TamaX <= .x + 8 + 16 And Math.Abs(TamaY - .y) <= 32 Then HitFlag = True
                                        If TamaX < .x + 8 And TamaX > .x - 16 - 8 And Math.Abs(TamaY - .y) <= 4 + 2 Then HitFlag = True
                                        If Not .Shown Or Not ExistTama Then HitFlag = False
                                    ElseIf .EType = 32 Then '円型系と当たり判定
                                        ' 1024 is 32 squared, so this is a circle of radius 32
                                        ' around the centre.
                                        If Math.Pow(.x - TamaX, 2) + Math.Pow(.y - TamaY, 2) <= 1024 Then HitFlag = True
                                        If Not .Shown Or Not ExistTama Then HitFlag = False
                                    End If
                                End If

                                If HitFlag Then
                                    ' Bosses 16 and 31 to 35 ignore player shots while the ship is
                                    ' flashing after a hit.
                                    If .EType = 16 Or (.EType >= 31 And .EType <= 35) Then
                                        If Tool.Flash > 0 Then HitFlag = False
                                    End If
                                End If
                                If HitFlag And Tool.MTama(i).Shown Then       '当たりました
                                    ' HitType 0 takes damage, and HitType 2 stops the shot with
                                    ' the Kin sound. HitType 1 and 3 do neither, so shots pass
                                    ' through them.
                                    If .HitType = 0 Then
                                        .HP = .HP - 1
                                        ' A hit that does not kill scores 10 * ((Mag + 1) \ 2): 10
                                        ' at Mag 1, 20 at Mag 4 and 50 at Mag 10.
                                        If .DestPoint > 0 And .HP > 0 Then
                                            Tool.Des = Tool.Des + 10 * ((Tool.Mag + 1) \ 2)
                                            ' Hits in a row on enemies of one type are counted,
                                            ' and the eleventh raises Mag by one, to at most 10,
                                            ' and starts a new count. A hit on another type
                                            ' restarts the count at 1 for that type.
                                            If (Tool.PreDamEnemy = -1 Or Tool.PreDamEnemy = .EType) Then
                                                Tool.PreDamEnemy = .EType
                                                Tool.DamCount = Tool.DamCount + 1
                                                If Tool.DamCount > 10 Then
                                                    Tool.Mag = Tool.Mag + 1
                                                    Tool.DamCount = 0
                                                    Tool.PreDamEnemy = -1
                                                    If Tool.Mag > 10 Then Tool.Mag = 10
                                                End If
                                            Else
                                                Tool.PreDamEnemy = .EType
                                                Tool.DamCount = 1
                                            End If
                                        End If
                                        Tool.MTama(i).Shown = False
                                        ' For bosses, this first Death call only starts
                                        ' self-destruct.
                                        If .HP <= 0 Then
                                            Call Death(k)
                                        Else
                                            Call Stools.PlayResSound(Stools.Damage)
                                        End If
                                    ElseIf .HitType = 2 Then
                                        Call Stools.PlayResSound(Stools.Kin)
                                        Tool.MTama(i).Shown = False
                                    End If
                                End If

                            End If
                        End With
                    Next
                End If
            End With
        Next

        ' The ship meets enemy bodies only during play and while it is not flashing.
        If Tool.Flash = 0 And Tool.ActionFlag = 0 Then
            For k = 0 To Tool.NumE                  '敵の弾と自機
                ' DamageProc sets Flash, so after one damaging contact the remaining enemies are
                ' skipped: at most one body hit per frame. Taking an item does not set Flash, so
                ' the loop goes on.
                If Tool.Flash Then GoTo NEXTTAMA

                With Tool.Enemy(k)
                    HitFlag = False '敵を移動
                    If .HitShape = 0 Then
                        ' The ship's half size (8 and 4) is added to the enemy's, and the sum is
                        ' shrunk by 1.5. With EW 8 and EH 8, the ship is hit within 10.7 pixels
                        ' across and 8 up or down.
                        If Math.Abs(.x - Tool.MX) < (Tool.EW(.EType) + 8) / 1.5 And Math.Abs(.y - Tool.MY_Renamed) < (Tool.EH(.EType) + 4) / 1.5 And .Shown Then HitFlag = True
                    Else
                        If .EType = 37 Then
                            If Math.Abs(.x - Tool.MX) < (Tool.EW(.EType) + 8) / 1.5 And Math.Abs(.y - Tool.MY_Renamed) < (Tool.EH(.EType) + 4) / 1.5 And .Shown Then HitFlag = True
                        ElseIf .EType = 18 Then
                            ' This is an ellipse test with semi-axes 8 across and Param3 up and
                            ' down, after taking 4 and 2 pixels of slack off the distances.
                            If Math.Pow((Math.Abs(Tool.MX - .x) - 4) / 8, 2) + Math.Pow((Math.Abs(Tool.MY_Renamed - .y) - 2) / .Param3, 2) <= 1 And .Shown Then HitFlag = True
                        ElseIf .EType = 20 Then
                            Tmp = Math.Sqrt(Math.Pow(Tool.MX - .x, 2) + Math.Pow(Tool.MY_Renamed - .y, 2))
                            ' The ship must be within Param3 + 4 of the line's centre and within 4
                            ' pixels of the line at angle Param2.
                            If Tmp < .Param3 + 4 And .Shown Then
                                If Math.Abs(Tmp * Math.Sin((Tool.Kakudo(Tool.MX, Tool.MY_Renamed, .x, .y) - .Param2) * Tool.RADIAN)) <= 4 Then HitFlag = True
                            End If
                        ElseIf .EType = 21 Then
                            Tmp = Math.Sqrt(Math.Pow(Tool.MX - .x, 2) + Math.Pow(Tool.MY_Renamed - .y, 2))
                            If Tmp < .Param1 And .Shown Then
                                If Math.Abs(Tmp * Math.Sin((Tool.Kakudo(Tool.MX, Tool.MY_Renamed, .x, .y) - .Param3) * Tool.RADIAN)) <= .Param1 * Math.Sin(.Param2 * Tool.RADIAN) Then HitFlag = True
                            End If
                        ElseIf .EType = 46 Then '敵と当たり判定

                            If Math.Abs(.x - Tool.MX) < (Tool.EW(.EType) + 8) / 1.5 And Math.Abs(.y - 4 - .Param3 - Tool.MY_Renamed) < (Tool.EH(.EType) + 4) / 1.5 / 2 And .Shown Then HitFlag = True
                            If Math.Abs(.x - Tool.MX) < (Tool.EW(.EType) + 8) / 1.5 And Math.Abs(.y + 4 + .Param3 - Tool.MY_Renamed) < (Tool.EH(.EType) + 4) / 1.5 / 2 And .Shown Then HitFlag = True

                        ElseIf .EType = 31 Then '角系と当たり判定
                            ' This is the same block and strip as for shots, with more room: the
                            ' strip reaches 4 further left and is 16 tall.
                            If Tool.MX >= .x + 8 And Tool.MX <= .x + 8 + 16 And Math.Abs(Tool.MY_Renamed - .y) <= 32 Then HitFlag = True
                            If Tool.MX < .x + 8 And Tool.MX > .x - 4 - 16 - 8 And Math.Abs(Tool.MY_Renamed - .y) <= 4 + 4 Then HitFlag = True
                        ElseIf .EType = 32 Then '円型系と当たり判定
                            If Math.Pow(Tool.MX - .x, 2) + Math.Pow(Tool.MY_Renamed - .y, 2) <= 1024 Then HitFlag = True
                        End If
                    End If
                    ' HitType 1 never touches the ship, so explosions and types 30 and 36 do no
                    ' contact damage.
                    If .Shown And HitFlag And Not .HitType = 1 Then
                        ' Type 45 gives 5 HP, and each point above 20 becomes a Dam bonus of 500 *
                        ' Mag * PlayStage. At HP 18 with Mag 4 on stage 2, the item scores 3 * 500
                        ' * 4 * 2 = 12000 and HP stops at 20.
                        If .EType = 45 Then
                            Tool.HP = Tool.HP + 5
                            If Tool.HP > 20 Then Tool.Dam = Tool.Dam + (Tool.HP - 20) * 500 * Tool.Mag * Tool.PlayStage
                            If Tool.HP > 20 Then Tool.HP = 20
                            Call Death(k)
                        Else
                            Tool.Syou = True
                            Call DamageProc(.HitDamage, .HitFlash)
                            ' Contact hurts the enemy too: types under 30 except 16 lose 5 HP, the
                            ' rest lose 2. A one-HP type 27 or 28 therefore dies on touching the
                            ' ship.
                            If .EType < 30 And Not .EType = 16 Then
                                .HP = .HP - 5
                                Call Stools.PlayResSound(Stools.Crash)
                            Else
                                .HP = .HP - 2
                                Call Stools.PlayResSound(Stools.Crash)
                            End If
                            If .HP <= 0 Then Call Death(k)
                        End If
                    End If
                End With

NEXTTAMA:
            Next
        End If
    End Sub
    ''' <summary>
    ''' Ends enemy EN. The first Select applies what a type leaves behind and can return early for
    ''' bosses. The second plays the sound, scores DestPoint * 100 * Mag and turns the slot into
    ''' explosion 42; an item is simply hidden. Col keeps the enemy's points for the chain rule at
    ''' the end: a kill of the same type as the last raises Mag by one up to 10, while a different
    ''' type halves it rounding up, so 7 becomes 4.
    ''' </summary>
    Public Sub Death(ByVal EN As Integer)           '死んだ
        Dim Col As Integer, Lev As Integer, k As Integer, Tmp As Integer

        With Tool.Enemy(EN)
            Lev = .EType
            Col = .DestPoint
            Select Case .EType                   '特殊条件
                ' Type 0 leaves an item (45) where it died.
                Case 0 : Teki(45, .x, .y)

                Case 3
                    ' The loop runs Nanido \ 3 + 11 times, so Nanido 6 scatters 13 shots. Each
                    ' goes at a random angle, with a speed from 0.5 + Nanido / 16 up to 1 more.
                    For k = 0 To Tool.Nanido \ 3 + 10
                        Call Tool.Shoot(.x, .y, Tool.Nanido / 16 + 0.5 + Rnd() * 1, Rnd() * 360)
                    Next

                ' The two halves become explosions and the enemy itself is hidden. The second
                ' Select still scores it and turns it into 42, but a hidden slot is not drawn.
                Case 46
                    Teki(42, .x, .y - 4 - .Param3)
                    Teki(42, .x, .y + 4 + .Param3)
                    .Shown = False

                ' Col 0 keeps these kills from touching the chain multiplier.
                Case 17, 48 '掃除機は出現しない
                    Col = 0

                ' The first call, when HP reaches 0, puts the boss into self-destruct with HP 0
                ' and HitType 1 and returns without a score. BossMove then runs BossDeathAnim,
                ' which calls Death again after FlagTim 60; a call before then returns at once.
                ' Col is 0, so a boss never changes the chain.
                Case 16, 31, 32, 33, 34, 35    '自爆スイッチon...

                    Tmp = IIf(.EType = 32, -5, -1)
                    Col = 0 : If .ActionFlag <> Tmp Then
                        .ActionFlag = Tmp
                        .FlagTim = 0
                        .HP = 0
                        .HitType = 1
                        Exit Sub
                    End If
                    If .ActionFlag = Tmp And .FlagTim <= 60 Then Exit Sub
            End Select

            Select Case .EType                   '死んだ効果
                Case 45
                    Call Stools.PlayResSound(Stools.GetItem)

                    .Shown = False
                Case Else
                    Call Stools.PlayResSound(Stools.Crash)
                    If .DestPoint > 0 Then
                        ' A kill scores DestPoint * 100 * Mag, so a boss worth 5 at Mag 6 gives
                        ' 3000.
                        Tool.Des = Tool.Des + (.DestPoint * 100) * Tool.Mag
                    End If
                    ' The slot becomes explosion 42, which TekiMove steps to 43, then 44, then
                    ' hides. HitType 1 stops further hits, and OwnerDraw 0 with ZParam 0 draws it
                    ' as a plain sprite in the back pass. Frame keeps counting, so the first step
                    ' comes within 1 to 4 frames.
                    .OwnerDraw = 0
                    .EType = 42
                    .HitType = 1
                    .ZParam = 0
                    ' DestEnemy, the numerator of the stage's destroying ratio, only grows in
                    ' normal play.
                    If Tool.ReplayMode = 0 Then Tool.DestEnemy(Tool.PlayStage) = Tool.DestEnemy(Tool.PlayStage) + .DestPoint

            End Select
            If Col > 0 Then
                If Tool.PreEnemy_Renamed = -1 Or Tool.PreEnemy_Renamed = Lev Then
                    Tool.PreEnemy_Renamed = Lev
                    Tool.Mag = Tool.Mag + 1
                    If Tool.Mag > 10 Then Tool.Mag = 10
                Else
                    Tool.PreEnemy_Renamed = Lev
                    Tool.Mag = (Tool.Mag + 1) \ 2
                End If

            End If

        End With
    End Sub

    '------------------------------------------------------------------
    Public Sub Jiki()                           '自機移動
        ' Runs only during play once FlagTim is above 0. It moves the ship, keeps its afterimage
        ' trail, and fires and moves the player shots.
        Dim k As Integer
        Dim Sp As Single
        Dim Sw As Boolean

        ' Speed is 1.5 pixels per frame, or 3 with KeyC held. Both axes move at full speed, so
        ' diagonals are faster.
        If Not Tool.KeyC Then Sp = 1.5
        If Tool.KeyC Then Sp = 3
        If Tool.KeyU Then Tool.MY_Renamed = Tool.MY_Renamed - Sp
        If Tool.KeyD Then Tool.MY_Renamed = Tool.MY_Renamed + Sp
        If Tool.KeyL Then Tool.MX = Tool.MX - Sp
        If Tool.KeyR Then Tool.MX = Tool.MX + Sp
        ' These clamps keep the 16 by 8 ship inside the 256 by 150 field. x from 10 to 246 leaves
        ' its edges at 2 and 254; y from 5 to 145 leaves them at 1 and 149.
        If Tool.MY_Renamed < 5 Then Tool.MY_Renamed = 5
        If Tool.MY_Renamed > 145 Then Tool.MY_Renamed = 145
        If Tool.MX < 10 Then Tool.MX = 10
        If Tool.MX > 246 Then Tool.MX = 246
        ' On a fresh KeyC press every trail point is reset to the ship, so the afterimages start
        ' there rather than where the last trail ended.
        If Tool.KeyC And Not Tool.PKC Then
            For k = 0 To 5
                Tool.PMX(k) = Tool.MX : Tool.PMY(k) = Tool.MY_Renamed : '残像を作る
            Next
        End If
        ' Syou is cleared here each frame, before CheckCrash and DrawEnemy can set it through
        ' DamageProc, so it marks a hit in the current frame.
        Tool.Syou = False
        ' PMX and PMY work as a queue. Each frame with KeyC held, the oldest point drops out and
        ' the ship's position goes in at 5, so points 5, 3 and 1 are now, two frames ago and four
        ' frames ago.
        If Tool.KeyC Then
            For k = 0 To 4
                Tool.PMX(k) = Tool.PMX(k + 1)
                Tool.PMY(k) = Tool.PMY(k + 1)
            Next
            Tool.PMX(5) = Tool.MX
            Tool.PMY(5) = Tool.MY_Renamed
        End If
        ' Each shot group has its own cooldown: TD(2) for the upward pair, TD(1) for the downward
        ' pair and TD(0) for the forward shots. A group fires only when its TD is below 1, and TD
        ' is not lowered in this method.
        If Tool.KeyS Then
            For k = 7 To 8
                ' Once one slot fires, TD(2) is 10 and the other slot is skipped, so the pair
                ' fires one shot per cooldown.
                If Tool.TD(2) < 1 Then
                    With Tool.MTama(k)
                        If Not .Shown Then
                            .x = Tool.MX
                            .y = Tool.MY_Renamed - 3
                            .Shown = True
                            Tool.TD(2) = 10
                        End If
                    End With
                End If
            Next k
            For k = 5 To 6
                If Tool.TD(1) < 1 Then          '自機弾
                    With Tool.MTama(k)
                        If Not .Shown Then
                            .x = Tool.MX
                            .y = Tool.MY_Renamed + 3
                            .Shown = True
                            Tool.TD(1) = 10
                        End If
                    End With
                End If
            Next k
            ' The first free forward slot fires 10 pixels ahead of the ship and sets TD(0) to 8.
            For k = 0 To 4            '自機弾
                If Tool.TD(0) < 1 Then
                    Sw = False
                    With Tool.MTama(k)
                        If Not .Shown Then
                            Tool.TD(0) = 8
                            .x = Tool.MX + 10
                            .y = Tool.MY_Renamed
                            .Shown = True
                            Sw = True
                        End If
                    End With
                    If Sw Then Exit For
                End If
            Next
        End If
        ' Moves apply to every slot, shown or not. Hidden slots are only kept from drawing and
        ' hits, and get a fresh position when fired.
        For k = 7 To 8                       '自機弾の移動，判定
            With Tool.MTama(k)
                ' Upward shots move 2 right and 2 up per frame and are removed past x 260 or above
                ' y -4.
                .x = .x + 2
                .y = .y - 2
                If .x > 256 + 4 Or .y < -4 Then .Shown = False
            End With
        Next
        For k = 5 To 6                       '自機弾の移動，判定
            With Tool.MTama(k)
                .x = .x + 2
                .y = .y + 2
                ' Downward shots are removed past x 260 or below y 150.
                If .x > 256 + 4 Or .y > 144 + 6 Then .Shown = False
            End With
        Next
        For k = 0 To 4                       '自機弾の移動，判定
            With Tool.MTama(k)
                ' Forward shots move 3.2 pixels per frame.
                .x = .x + 3.2
                If .x > 256 + 4 Then .Shown = False
            End With
        Next
    End Sub
    ''' <summary>
    ''' Draws the ship, its afterimages and the player shots. While Flash is above 0, the ship and
    ''' trail appear only when Flash Mod 3 is 0: from Flash 15, on frames 15, 12, 9, 6, 3 and 0. The
    ''' shots are drawn every frame.
    ''' </summary>
    Public Sub JikiDraw()                       '自機描画
        Dim k As Integer
        If Tool.Flash Mod 3 = 0 Then
            Call Tool.BitBlt(Tool.TDc, Tool.MX - 8, Tool.MY_Renamed - 4, 16, 8, Tool.dc(1), 0, 0, Tool.SrcAnd)
            Call Tool.BitBlt(Tool.TDc, Tool.MX - 8, Tool.MY_Renamed - 4, 16, 8, Tool.dc(0), 0, 0, Tool.SrcPaint)

            If Tool.KeyC Then
                ' Three afterimages are drawn from source column 192 at rows 8, 16 and 24. They
                ' use SrcPaint with no mask, so they add their colour to what lies beneath.
                Call Tool.BitBlt(Tool.TDc, Tool.PMX(1) - 8, Tool.PMY(1) - 4, 16, 8, Tool.dc(0), 12 * 16, 8, Tool.SrcPaint)
                Call Tool.BitBlt(Tool.TDc, Tool.PMX(3) - 8, Tool.PMY(3) - 4, 16, 8, Tool.dc(0), 12 * 16, 8 * 2, Tool.SrcPaint)
                Call Tool.BitBlt(Tool.TDc, Tool.PMX(5) - 8, Tool.PMY(5) - 4, 16, 8, Tool.dc(0), 12 * 16, 8 * 3, Tool.SrcPaint)
            End If
        End If
        For k = 7 To 8                       '描画
            With Tool.MTama(k)
                If .Shown Then
                    Call Tool.BitBlt(Tool.TDc, .x - 4, .y - 4, 8, 8, Tool.dc(1), 0, 3 * 8, Tool.SrcAnd)
                    Call Tool.BitBlt(Tool.TDc, .x - 4, .y - 4, 8, 8, Tool.dc(0), 0, 3 * 8, Tool.SrcPaint)
                End If
            End With
        Next
        For k = 5 To 6                       '描画
            With Tool.MTama(k)
                If .Shown Then
                    Call Tool.BitBlt(Tool.TDc, .x - 4, .y - 4, 8, 8, Tool.dc(1), 1 * 8, 3 * 8, Tool.SrcAnd)
                    Call Tool.BitBlt(Tool.TDc, .x - 4, .y - 4, 8, 8, Tool.dc(0), 1 * 8, 3 * 8, Tool.SrcPaint)
                End If
            End With
        Next
        For k = 0 To 4               '描画
            With Tool.MTama(k)
                If .Shown Then
                    ' Forward shots are 8 by 4, taken from source row 18 and centred on (x, y).
                    Call Tool.BitBlt(Tool.TDc, .x - 4, .y - 2, 8, 4, Tool.dc(1), 0, 2 * 9, Tool.SrcAnd)
                    Call Tool.BitBlt(Tool.TDc, .x - 4, .y - 2, 8, 4, Tool.dc(0), 0, 2 * 9, Tool.SrcPaint)
                End If
            End With
        Next
    End Sub

    '------------------------------------------------------------------
    Public Sub ShowEnemy()                      '敵を出現
        Dim k As Integer, i As Integer, Num As Integer

        Num = 0
        ' Each PEnemy entry is a spawn rule: NumEnemy enemies of EType, the first when Tim reaches
        ' Timing * 60 and the rest Delay apart. Timing 5, Delay 30 and NumEnemy 3 spawn at Tim
        ' 300, 330 and 360.
        For i = 0 To Tool.AEnemy                     '敵の出現
            With Tool.PEnemy(i)
                If .NowEnemy < .NumEnemy Then
                    ' Num counts the entries not yet finished and becomes EnemyExistance.
                    Num = Num + 1
                    If Tool.Tim >= (.Timing * 60 + .Delay * (.NowEnemy)) Then
                        ' When Teki finds no free slot it returns -1, but NowEnemy still advances,
                        ' so that enemy is dropped rather than retried.
                        k = Teki(.EType)
                        .NowEnemy = .NowEnemy + 1
                        If k <> -1 Then
                            ' A damageable enemy with no points gets 1, so it counts toward the
                            ' destroying ratio.
                            If Tool.Enemy(k).DestPoint = 0 And Tool.Enemy(k).HitType = 0 Then
                                Tool.Enemy(k).DestPoint = 1
                            End If

                            ' AppEnemy, the ratio's denominator, grows only in normal play.
                            If Tool.ReplayMode = 0 Then Tool.AppEnemy(Tool.PlayStage) = Tool.AppEnemy(Tool.PlayStage) + Tool.Enemy(k).DestPoint
                        End If
                    End If
                End If
            End With
        Next
        Tool.EnemyExistance = Num

        ' A clear needs no enemy shown on the last frame (DrawEnemy's count, explosions included),
        ' no spawns left, and play mode.
        If Tool.Existance = 0 And Tool.EnemyExistance = 0 And Tool.ActionFlag = 0 Then   '全滅
            Call Stools.MTFadeOut(5000)
            Tool.ActionFlag = 2
            Tool.FlagTim = 0
        End If
        ' Once in stage clear, or in a replay once ReplaySCFlag is set, StageClear runs every
        ' frame.
        If Tool.ActionFlag = 2 Or Tool.ReplaySCFlag Then Call StageClear()

    End Sub
    Public Sub StageClear()     'ステージクリア
        ' Shows the clear window and adds the bonus, then moves on to the next stage, the ending
        ' or a reset, depending on ReplayMode.
        Dim Tmp As Integer, AppTmp As Integer, DesTmp As Integer
        Dim S As String


        If Not Tool.ReplaySCFlag Then
            ' The bonus is added to Dam only once, on the frame when FlagTim is 1.
            If Tool.FlagTim = 1 Then
                AppTmp = Tool.AppEnemy(Tool.PlayStage) : DesTmp = Tool.DestEnemy(Tool.PlayStage)
                ' A count of 0 becomes 1, so the ratio cannot divide by zero.
                If AppTmp = 0 Then
                    AppTmp = AppTmp + 1
                End If
                ' Tmp is an Integer, so the ratio is rounded. 17 of 20 gives 85, worth 85 * 200 *
                ' PlayStage, which is 51000 on stage 3.
                Tmp = 100 * DesTmp / AppTmp
                Tool.Dam = Tool.Dam + Tmp * 200 * Tool.PlayStage
                If Tool.PlayStage < 6 Then
                    ' The remaining-life bonus grows with the square of HP: stage 3, Mag 4 and HP
                    ' 12 give 3 * 10 * 4 * 144 = 17280.
                    Tool.Dam = Tool.Dam + Tool.PlayStage * 10 * Tool.Mag * Tool.HP ^ 2
                Else
                    ' From stage 6 on, a further 50000 minus the Length of Replay(1) is added.
                    Tool.Dam = Tool.Dam + (40000 + 10000 - Tool.Replay(1).Length)
                    Tool.Dam = Tool.Dam + Tool.PlayStage * 10 * Tool.Mag * Tool.HP ^ 2
                End If
            End If

            ' The window runs for 400 frames, and its text is drawn from frame 41 to 359.
            Call Tool.DrawWindow(128, 60, 115, 41, 40, Tool.FlagTim, 400, 1)
            If Tool.FlagTim > 40 And Tool.FlagTim < 360 Then

                S = "STAGE-" & Tool.PlayStage & " CLEAR!"
                Call Tool.DrawText(S, 15, 30, False, 2, 2, 10)

                S = "BONUS POINT -- " & Tool.Dam
                Call Tool.DrawText(S, 35, 60, False, 1, 1, 10)

                AppTmp = Tool.AppEnemy(Tool.PlayStage) : DesTmp = Tool.DestEnemy(Tool.PlayStage)
                If AppTmp = 0 Then
                    AppTmp = AppTmp + 1
                End If
                ' Tmp is a whole number, so the ratio always shows ".0", for example "85.0%".
                Tmp = 100 * DesTmp / AppTmp
                S = "DESTROYING RATIO-- " & String.Format("{0:00.0}%", Tmp)
                Call Tool.DrawText(S, 35, 70, False, 1, 1, 10)


            End If

            ' The ship is drawn here, flying right 1.5 pixels per frame, because MainLoop moves
            ' and draws it only during play.
            Tool.MX = Tool.MX + 1.5
            Call Tool.BitBlt(Tool.TDc, Tool.MX - 8, Tool.MY_Renamed - 4, 16, 8, Tool.dc(1), 0, 0, Tool.SrcAnd)
            Call Tool.BitBlt(Tool.TDc, Tool.MX - 8, Tool.MY_Renamed - 4, 16, 8, Tool.dc(0), 0, 0, Tool.SrcPaint)
        End If
        ' In normal play this comes at FlagTim 400. In a replay, ReplaySCFlag skips the window and
        ' this block runs at once; setting the flag keeps ShowEnemy calling here.
        If Tool.FlagTim >= 400 Or Tool.ReplaySCFlag Then
            Tool.ReplaySCFlag = True
            ' ReplayMode 1 goes on to the next recorded stage and resets when PlayStage reaches 6.
            ' Normal play (0) saves Des and Dam into Destroyed and Damaged for the score total,
            ' then loads the next stage or, at 6, starts the ending (ActionFlag 6). Any other mode
            ' ends with ResetProc.
            If Tool.ReplayMode = 1 Then
                Tool.PlayStage = Tool.PlayStage + 1
                If Tool.PlayStage >= 6 Then
                    Call Tool.ResetProc()
                    Exit Sub
                End If
                Call Tool.ReadStage()
            ElseIf Tool.ReplayMode = 0 Then
                Tool.Destroyed(Tool.PlayStage) = Tool.Des
                Tool.Damaged(Tool.PlayStage) = Tool.Dam
                Tool.PlayStage = Tool.PlayStage + 1
                If Tool.PlayStage >= 6 Then
                    Tool.ActionFlag = 6
                    Tool.FlagTim = 0

                Else
                    Call Tool.ReadStage()
                End If
            Else
                Call Tool.ResetProc() '第二リプレイでのステージクリア...
            End If
        End If
    End Sub
    Public Sub TekiMove()                       '敵の動き
        Dim k As Integer

        ' Each shown enemy ages by one frame and moves by its type: the stage's enemies (ZakoMove),
        ' the shapes and shots that bosses make (EnergyMove), the parts that hang on a boss
        ' through Link (KodomoMove) and the bosses (BossMove). Explosions step 42 -> 43 -> 44 ->
        ' gone, 4 frames each.
        For k = 0 To Tool.NumE
            With Tool.Enemy(k)
                If .Shown Then
                    ' Both counters rise before the move, so a new enemy's first move sees Frame 1
                    ' (Teki sets 0), which tests such as Frame = 1 rely on. Frame counts from the
                    ' spawn, while the move routines reset FlagTim at phase changes.
                    .Frame = .Frame + 1
                    .FlagTim = .FlagTim + 1
                    Select Case .EType
                        Case 0 To 13, 15, 22, 23, 25, 26, 37 To 41, 46 : Call ZakoMove(k)
                        Case 18, 20, 21, 27 To 30 : Call EnergyMove(k)
                        Case 14, 17, 19, 24, 36, 47 : Call KodomoMove(k)
                        Case 16, 31 To 35, 48 : Call BossMove(k)
                        Case 42, 43                     '爆発
                            ' Each explosion stage lasts until the next Frame that is a multiple
                            ' of 4. Starting from Bakuhatsu's Frame 0, the whole explosion takes
                            ' 12 frames.
                            If .Frame Mod 4 = 0 Then .EType = .EType + 1
                        Case 44
                            If .Frame Mod 4 = 0 Then .Shown = False
                        Case 45                         '回復アイテム: 取られるか画面から出るまで左へ漂う
                            ' The item drifts 0.6 pixels left per frame and bobs with Sin(Frame /
                            ' 20), about 126 frames per bob. Past x -8 it is gone.
                            .x = .x - 0.6
                            .y = .y + 0.3 * Math.Sin(.Frame / 20)
                            If .x < -8 Then .Shown = False
                    End Select
                End If
            End With
        Next
    End Sub

    '------------------------------------------------------------------
    Private Sub ZakoMove(ByVal k As Integer)       '雑魚の動き
        Dim N As Integer, Sp As Single, R As Single, A As Single

        ' N is the difficulty and Sp the shot speed from TamaSp, read once for all cases.
        N = Tool.Nanido
        Sp = TamaSp()
        With Tool.Enemy(k)
            Select Case .EType
                Case 0          '上下に揺れながら左へ (倒すと回復アイテム)
                    .x = .x - 1
                    .y = .y + .Param2
                    ' Bounces between y 8 and 142 at the 0.5 per frame that Teki gave it.
                    If .y < 8 Or .y > 142 Then .Param2 = -.Param2
                    ' Fires every 120 - 8 * N frames, for example every 80 at N 5.
                    If .FlagTim Mod (120 - N * 8) = 0 Then Nerau(k, Sp)
                Case 1          '自機の高さへ少し寄りながら速く左へ
                    .x = .x - .Param1
                    .y = .y + .Param2
                    ' At difficulty 0 this type never fires; otherwise it fires once, at FlagTim
                    ' 30.
                    If N > 0 And .FlagTim = 30 Then Nerau(k, Sp)
                Case 2          '真っ直ぐ速く左へ
                    .x = .x - .Param1
                Case 3          '出た時の自機の方へゆっくり (Param2 はラジアン)。倒すと弾が散る
                    ' Param2 holds Kakudo in radians, taken at spawn. Both terms are subtracted,
                    ' the convention Nerau uses for aim, so the enemy heads to where the ship was
                    ' then.
                    .x = .x - .Param1 * Math.Cos(.Param2)
                    .y = .y - .Param1 * Math.Sin(.Param2)
                Case 4          '上か下から自機の高さまで来て、撃ってから左へ突進
                    If .ActionFlag = 0 Then
                        .y = .y + .Param2
                        ' Multiplying by the direction's sign makes one test serve both
                        ' approaches. Coming down from 10 with Param2 positive and the ship at 80,
                        ' it fires once y reaches 80. The edge tests stop it if it never reaches
                        ' the ship's height.
                        If (.y - Tool.MY_Renamed) * Math.Sign(.Param2) >= 0 Or .y < 10 Or .y > 140 Then
                            .ActionFlag = 1
                            Nerau(k, Sp)
                        End If
                    Else
                        .x = .x - .Param1
                    End If
                Case 5          '左へ進みつつ、自機より右にいる間は高さを合わせる
                    .x = .x - .Param1
                    If .x > Tool.MX And Math.Abs(Tool.MY_Renamed - .y) > .Param2 Then .y = .y + .Param2 * Math.Sign(Tool.MY_Renamed - .y)
                Case 6          '膨らんだ弧で (x - 水平の幅, 垂直の幅) へ来て、留まって撃ち、左へ去る
                    Select Case .ActionFlag
                        Case 0
                            ' R runs from 0 to 1 over 80 frames. x goes from Param1 to Param1 -
                            ' Param3 with a bulge of Param5 * Sin(πR), largest halfway, while y
                            ' moves straight from Param2 to Param4. With Param1 256, Param3 100
                            ' and Param5 30, at FlagTim 40 x is 256 - 50 - 30 = 176.
                            R = .FlagTim / 80
                            .x = .Param1 - .Param3 * R - .Param5 * Math.Sin(R * 3.1415926535)
                            .y = .Param2 + (.Param4 - .Param2) * R
                            If .FlagTim >= 80 Then .ActionFlag = 1 : .FlagTim = 0
                        Case 1
                            If .FlagTim Mod (50 - N * 3) = 0 Then Nerau(k, Sp, 3, 20)
                            If .FlagTim >= 200 Then .ActionFlag = 2 : .FlagTim = 0
                        Case 2
                            ' Speed grows with time: 100 frames after leaving begins, it moves 5
                            ' pixels per frame.
                            .x = .x - .FlagTim * 0.05
                    End Select
                Case 7          '速さが周期 Param2 で変わり、基準高さの周りを回りながら左へ。止まりかけで撃つ
                    .Param5 = .Param5 + .Param3
                    ' The factor 1 + Sin(...) swings from 0 to 2 once every Param2 frames.
                    .x = .x - .Param1 * (1 + Math.Sin(.Frame * 2 * 3.1415926535 / .Param2))
                    .y = .Param4 + 20 * Math.Sin(.Param5)
                    ' It fires every second cycle, when the factor is 0. With Param2 40 that is
                    ' Frame 70, 150, 230 and so on, where Sin(3.5π) is -1.
                    If (.Frame + CInt(.Param2) \ 4) Mod (CInt(.Param2) * 2) = 0 Then Nerau(k, Sp)
                Case 8          '左端から出て、時間 Param2 で減速して止まり、撃って左へ戻る
                    If .Frame < .Param2 Then
                        ' Speed falls linearly from Param1 to 0 at Frame Param2, covering about
                        ' Param1 * Param2 / 2 pixels. Param3 then serves as the return speed, so
                        ' the enemy fires only on the first frame after stopping and then speeds
                        ' up leftward by 0.04 per frame.
                        .x = .x + .Param1 * (1 - .Frame / .Param2)
                    Else
                        If .Param3 = 0 Then Nerau(k, Sp, 2 + N \ 3, 12)
                        .Param3 = .Param3 + 0.04
                        .x = .x - .Param3
                    End If
                Case 9          '上か下の端から斜めに横切り、真ん中の高さで Param4 発の輪、そこから加速
                    .x = .x - .Param1
                    .y = .y + .Param3
                    ' Fires a ring once, when within one vertical step of y 75.
                    If .ActionFlag = 0 And Math.Abs(.y - 75) <= Math.Abs(.Param3) Then
                        .ActionFlag = 1
                        Wa(k, Sp * 0.7, CInt(.Param4))
                    End If
                    ' After the ring, the leftward speed grows by Param2 each frame.
                    If .ActionFlag = 1 Then .Param1 = .Param1 + .Param2
                Case 10         '砲台: x が Param1 まで来て止まり、Param2 ごとに 3 方向を 4 回、それから去る
                    Select Case .ActionFlag
                        Case 0
                            .x = .x - .Param5
                            If .x <= .Param1 Then .ActionFlag = 1 : .FlagTim = 0
                        Case 1
                            ' Param3 counts the volleys, and after the fourth the gun leaves at
                            ' twice its entry speed.
                            If .FlagTim Mod CInt(.Param2) = 0 Then Nerau(k, Sp, 3, 15) : .Param3 = .Param3 + 1
                            If .Param3 >= 4 Then .ActionFlag = 2
                        Case 2
                            .x = .x - .Param5 * 2
                    End Select
                Case 11         '上か下から飛び込んで減速し、Param3 待って撃ち、速さ Param2 で左へ
                    ' On the first frame the vertical direction is set: down (+1) when it starts
                    ' above the middle, up otherwise.
                    If .Frame = 1 Then .Param4 = IIf(.y < 75, 1, -1)
                    Select Case .ActionFlag
                        Case 0
                            .y = .y + .Param1 * .Param4
                            ' The speed shrinks 5 percent a frame until it is below 0.3; starting
                            ' from 4, that takes 51 frames.
                            .Param1 = .Param1 * 0.95
                            If .Param1 < 0.3 Then .ActionFlag = 1 : .FlagTim = 0
                        Case 1
                            If .FlagTim >= .Param3 Then Nerau(k, Sp) : .ActionFlag = 2
                        Case 2
                            .x = .x - .Param2
                    End Select
                Case 12         '下を左へ歩き、Param2 待って跳ぶ (跳ぶ速さ Param4、重さ Param3、飛行時間 Param5)。頂点で撃つ
                    .x = .x - .Param1
                    If .ActionFlag = 0 Then
                        .Param2 = .Param2 - 1
                        If .Param2 <= 0 Then .ActionFlag = 1 : .FlagTim = 0
                    Else
                        ' The path is a parabola above y 142, with height Param4 * t - Param3 * t²
                        ' / 2. It returns to 0 at t = 2 * Param4 / Param3, the Param5 Teki stored,
                        ' and peaks at Param5 / 2, where it fires, at height Param4² / (2 *
                        ' Param3).
                        .y = 142 - (.Param4 * .FlagTim - .Param3 * .FlagTim ^ 2 / 2)
                        If .FlagTim = CInt(.Param5 / 2) Then Nerau(k, Sp)
                        ' It lands exactly on 142 and waits 20 to 60 frames before the next jump.
                        If .FlagTim >= .Param5 Then .y = 142 : .ActionFlag = 0 : .Param2 = 20 + Rnd() * 40
                    End If
                Case 13         '出た時の自機の位置 (Param1, Param2) を中心に、角度 Param4 から Param3 ずつ
                    '回って半径を Param5 ずつ縮め、30 まで寄ったらまた広げて去る
                    If .ActionFlag = 0 Then
                        ' The radius shrinks from 150 by Param5 per frame to 30, then grows again
                        ' until the enemy hides past 220. Meanwhile the angle turns Param3 degrees
                        ' per frame, starting from Param4.
                        R = 150 - .Param5 * .FlagTim
                        If R <= 30 Then .ActionFlag = 1 : .FlagTim = 0
                    Else
                        R = 30 + .Param5 * .FlagTim
                        If R > 220 Then .Shown = False
                    End If
                    A = (.Param4 + .Param3 * .Frame) * Tool.RADIAN
                    .x = .Param1 + R * Math.Cos(A)
                    .y = .Param2 + R * Math.Sin(A)
                    ' It fires once on the way in, at FlagTim CInt(50 / Param5), when the radius
                    ' is about 100; with Param5 1 that is FlagTim 50.
                    If .ActionFlag = 0 And .FlagTim = CInt(50 / .Param5) Then Nerau(k, Sp)
                Case 15         '倒せない矢: 一呼吸おいてから速く左へ
                    If .FlagTim <= 30 Then .x = .x - 0.5 Else .x = .x - .Param1
                Case 22         '斜めに進み、上下の端で跳ね返るたびに撃つ
                    .x = .x + .Param1
                    .y = .y + .Param2
                    ' Reversing only while moving outward keeps it from flipping back and forth
                    ' while it is past the edge.
                    If (.y < 8 And .Param2 < 0) Or (.y > 142 And .Param2 > 0) Then
                        .Param2 = -.Param2
                        .Param3 = .Param3 + 1
                        Nerau(k, Sp)
                    End If
                Case 23         '下から昇り、自機の高さで 3 方向に撃って左へ
                    If .ActionFlag = 0 Then
                        .y = .y - .Param1
                        ' Stops rising at the ship's height or at y 30, fires a 3-way shot, then
                        ' moves left at half speed.
                        If .y <= Tool.MY_Renamed Or .y < 30 Then .ActionFlag = 1 : Nerau(k, Sp, 3, 20)
                    Else
                        .x = .x - .Param1 / 2
                    End If
                Case 25         '減速 (Param2) して止まり、扇に撃って右へ戻ってゆく
                    .x = .x - .Param1
                    ' Param2 is Param1 / 90 from Teki, so the speed reaches 0 after 90 frames and
                    ' the enemy fires then. The speed keeps falling below 0, so the enemy then
                    ' moves right, ever faster.
                    .Param1 = .Param1 - .Param2
                    If .ActionFlag = 0 And .Param1 <= 0 Then .ActionFlag = 1 : Nerau(k, Sp, 3 + N \ 3, 15)
                Case 26         '倒せない機雷: 揺れながらゆっくり左へ、時々撃つ (FlagTim はずらしてある)
                    .x = .x - .Param1
                    ' With Param2 at 0.05, Math.Sin gives one sway about every 126 frames, and
                    ' Teki gave FlagTim a random start.
                    .y = .y + Math.Sin(.Frame * .Param2)
                    If .FlagTim Mod (100 - N * 5) = 0 Then Nerau(k, Sp)
                Case 37         '中ボス: 止まって自機の高さを追いながら撃ち、時間が来たら右へ去る
                    ' Switching HitShape to 1 selects CheckCrash's own box for type 37.
                    If .Frame = 1 Then .HitShape = 1            'CheckCrash の 37 の当たり
                    Select Case .ActionFlag
                        Case 0
                            .x = .x - 1
                            If .x <= 210 Then .ActionFlag = 1 : .FlagTim = 0
                        Case 1
                            ' Follows the ship's height at 0.5 pixels per frame, stopping within
                            ' half a pixel.
                            If Math.Abs(Tool.MY_Renamed - .y) > 0.5 Then .y = .y + 0.5 * Math.Sign(Tool.MY_Renamed - .y)
                            If .FlagTim Mod (40 - N * 2) = 0 Then Nerau(k, Sp, 3, 12)
                            If .FlagTim Mod 150 = 75 Then Wa(k, Sp * 0.8, 12 + N)
                            ' Leaves to the right after 1200 frames in place.
                            If .FlagTim >= 1200 Then .ActionFlag = 2
                        Case 2
                            .x = .x + 1.5
                    End Select
                Case 38         'ゆらゆら左へ、Param2 フレーム目に 3 方向
                    .x = .x - 0.8 - N / 20
                    .y = .y + Math.Sin(.Frame / 20)
                    If .Frame = CInt(.Param2) Then Nerau(k, Sp, 3, 20)
                Case 39         '自機の高さへ寄りながら左へ、狙って撃つ
                    .x = .x - 1 - N / 12
                    If .x > Tool.MX + 30 And Math.Abs(Tool.MY_Renamed - .y) > 0.6 Then .y = .y + 0.6 * Math.Sign(Tool.MY_Renamed - .y)
                    If .FlagTim Mod (90 - N * 5) = 0 Then Nerau(k, Sp)
                Case 40         '波打って左へ、5 方向の扇
                    .x = .x - 0.8 - N / 15
                    .y = .y + 0.8 * Math.Cos(.Frame / 25)
                    If .FlagTim Mod (120 - N * 6) = 0 Then Nerau(k, Sp * 0.8, 5, 15)
                Case 41         '落下系: 上から落ちる (Param1 -1) か下から昇る (+1)。加速し、Param2 の位相で横に揺れる
                    ' Param1 -1 falls and +1 rises. The speed grows by 0.03 a frame from 0.5 up to
                    ' 3, reached at frame 84.
                    .y = .y - .Param1 * Math.Min(0.5 + .Frame * 0.03, 3)
                    .x = .x - 0.5 + 0.5 * Math.Sin((.Frame + .Param2) / 15)
                    If .Frame = 40 Then Nerau(k, Sp)
                Case 46         'ラブピ子: Param2 が Param1 まで数える間に二つに割れて (Param3) 口を開け、撃って閉じる
                    .x = .x - 0.8 - N / 12
                    .Param2 = .Param2 + 1
                    If .Param2 < .Param1 Then
                        ' Param3, the gap between the halves, grows linearly to 3 * Param4 as
                        ' Param2 counts up to Param1. At Param1 it fires and the gap closes by a
                        ' fifth each frame; 30 frames later the count starts again. At Nanido 4,
                        ' Param4 is 3, so the gap nears 9.
                        .Param3 = .Param4 * 3 * .Param2 / .Param1
                    Else
                        If .Param2 = .Param1 Then Nerau(k, Sp, 3, 15)
                        .Param3 = .Param3 * 0.8
                        If .Param2 >= .Param1 + 30 Then .Param2 = 0
                    End If
            End Select
            ' 画面の外に出たら消える。出て来る所 (x 256..280, y -8..158) より外に余白をとる。
            If .EType <> 13 And OutSide(k, 32) Then .Shown = False
        End With
    End Sub

    '------------------------------------------------------------------
    Private Sub EnergyMove(ByVal k As Integer)     'ボスが作る形と弾 (18, 20, 21 は DrawEnemy と CheckCrash の形)
        Dim A As Single, V As Single

        With Tool.Enemy(k)
            Select Case .EType
                Case 18         '縦長のエネルギー: 半分の高さ Param3 が Param4 まで伸びながら速さ Param1 で左へ
                    ' Grows 1.5 per frame until it reaches Param4, which BossMove sets to 24 +
                    ' Nanido.
                    If .Param3 < .Param4 Then .Param3 = .Param3 + 1.5
                    .x = .x - .Param1
                Case 20         '回る線: 半分の長さ Param3 が Param5 まで伸び、角度 Param2 が Param4 ずつ回り、左へ
                    If .Param3 < .Param5 Then .Param3 = .Param3 + 1
                    .Param2 = .Param2 + .Param4
                    .x = .x - .Param1
                Case 21         '四の形: 角度 Param3 を Param4 ずつ回しながら速さ Param5 で左へ
                    .Param3 = .Param3 + .Param4
                    .x = .x - .Param5
                Case 27         '鱗粉: 横に Param1、縦に Param3 で散り、Param2 で落ちてゆく
                    .x = .x - .Param1
                    .y = .y + .Param3
                    .Param3 = .Param3 + .Param2
                Case 28         '追尾弾: Param5 フレームの間は Param3 ずつ自機へ曲がる。速さは Param4 まで
                    ' For the first Param5 frames the velocity is pulled Param3 toward the ship
                    ' each frame, with the negated cos and sin of Nerau's aim, and then limited to
                    ' speed Param4. After that the shot flies straight.
                    If .Frame <= .Param5 Then
                        A = Tool.Kakudo(.x, .y, Tool.MX, Tool.MY_Renamed) * Tool.RADIAN
                        .Param1 = .Param1 - .Param3 * Math.Cos(A)
                        .Param2 = .Param2 - .Param3 * Math.Sin(A)
                        V = Math.Sqrt(.Param1 ^ 2 + .Param2 ^ 2)
                        ' Scaling both parts by Param4 / V keeps the direction and sets the speed
                        ' to exactly Param4.
                        If V > .Param4 Then .Param1 = .Param1 * .Param4 / V : .Param2 = .Param2 * .Param4 / V
                    End If
                    .x = .x + .Param1
                    .y = .y + .Param2
                Case 29         'エナジー: 64 フレームで育ち、出た点 (Param3, Param4) から自機の方へ速さ Param1
                    ' The direction is fixed once, at frame 64, toward the ship's position at that
                    ' moment. The position is then computed from the start point, not added up
                    ' step by step: with Param1 2, it is 60 pixels out 30 frames later.
                    If .Frame = 64 Then .Param2 = Tool.Kakudo(.x, .y, Tool.MX, Tool.MY_Renamed)
                    If .Frame > 64 Then
                        V = .Param1 * (.Frame - 64)
                        .x = .Param3 - V * Math.Cos(.Param2 * Tool.RADIAN)
                        .y = .Param4 - V * Math.Sin(.Param2 * Tool.RADIAN)
                    End If
                Case 30         'ネット: Param3 フレームの間流れて止まり、輪になって弾け、輪が広がり切ると消える
                    ' A net made without a Param3 flows for 60 frames.
                    If .Param3 = 0 Then .Param3 = 60
                    If .Frame < .Param3 Then
                        .x = .x + .Param1
                        .y = .y + .Param2
                        ' The drift slows by 4 percent a frame.
                        .Param1 = .Param1 * 0.96
                        .Param2 = .Param2 * 0.96
                    ElseIf .Frame = .Param3 Then
                        ' The ring fires on the frame the net stops. DrawEnemy's ring then spreads
                        ' for 40 frames before the net is hidden.
                        Wa(k, TamaSp(), 12 + Tool.Nanido)
                    ElseIf .Frame > .Param3 + 40 Then
                        .Shown = False
                    End If
            End Select
            ' Boss shapes get a wider margin of 64 pixels.
            If OutSide(k, 64) Then .Shown = False
        End With
    End Sub

    '------------------------------------------------------------------
    Private Sub KodomoMove(ByVal k As Integer)     'ボスの子: Link の親について動き、親と共に消える
        Dim P As Integer, Q As Integer, Oya As Integer, N As Integer, Sp As Single, A As Single, D As Single

        N = Tool.Nanido
        Sp = TamaSp()
        With Tool.Enemy(k)
            ' Link holds the parent's slot number, and Oya is the type that parent must still
            ' have.
            P = CInt(.Link)
            Select Case .EType
                Case 14 : Oya = 16
                Case 17 : Oya = 32
                Case 19 : Oya = 33
                Case 24 : Oya = 34
                Case 36 : Oya = 35
                Case 47 : Oya = 48
            End Select
            ' 親がもういない、別のものになった (倒れて爆発 42 など)、または自爆を始めたら、子は爆発して消える
            If Not Tool.Enemy(P).Shown Or Tool.Enemy(P).EType <> Oya Or Tool.Enemy(P).ActionFlag = IIf(Oya = 32, -5, -1) Then
                Call Bakuhatsu(k)
                Exit Sub
            End If
            Select Case .EType
                Case 14         'アローハウルの周りを番号 Param2 の位置から向き Param3 に回る盾。順に自機を狙う
                    ' There are five places 72 degrees apart at radius 30, turning Param3 * Param1
                    ' / 4 degrees per parent frame. Param3 is the parent's direction, plus or
                    ' minus 1, so Param1 8 turns 2 degrees a frame.
                    A = (.Param2 * 72 + .Param3 * Tool.Enemy(P).Frame * .Param1 / 4) * Tool.RADIAN
                    .x = Tool.Enemy(P).x + 30 * Math.Cos(A)
                    .y = Tool.Enemy(P).y + 30 * Math.Sin(A)
                    ' Each shield fires 7 frames after the one before it, going by its index
                    ' Param2, and each fires once per parent Param2 frames.
                    If Tool.Enemy(P).ActionFlag = 1 And (Tool.Enemy(P).FlagTim + CInt(.Param2) * 7) Mod CInt(Tool.Enemy(P).Param2) = 0 Then Nerau(k, Sp)
                Case 17         '円ボスの周りを 120 度ずつ回り、時計 Param5 が Param3 になるたび Param4 度開きの 3 方向
                    ' There are three places 120 degrees apart at radius 52, turning Param1 / 8
                    ' degrees per parent frame.
                    A = (.Param2 + Tool.Enemy(P).Frame * .Param1 / 8) * Tool.RADIAN
                    .x = Tool.Enemy(P).x + 52 * Math.Cos(A)
                    .y = Tool.Enemy(P).y + 52 * Math.Sin(A)
                    If Tool.Enemy(P).ActionFlag > 0 Then
                        ' Teki started each child's Param5 a third of Param3 apart, so they fire
                        ' in turn; with Param3 120 they start at 0, 40 and 80.
                        .Param5 = .Param5 + 1
                        If .Param5 >= .Param3 Then .Param5 = 0 : Nerau(k, Sp, 3, .Param4)
                    End If
                Case 19         '蝶の羽: 上 (LinkFlag 0) と下。二枚目は一枚目 (Param5) を映す。舞う間は鱗粉 (27) を撒く
                    Q = CInt(.Param5)
                    ' The lower wing (LinkFlag 1) copies the upper one across the parent's y, so
                    ' an upper wing at the parent's y - 30 puts it at y + 30. If the upper wing is
                    ' gone, it mirrors its own computed place instead.
                    If .LinkFlag = 1 And Tool.Enemy(Q).Shown And Tool.Enemy(Q).EType = 19 Then
                        .x = Tool.Enemy(Q).x
                        .y = 2 * Tool.Enemy(P).y - Tool.Enemy(Q).y
                    Else
                        .x = Tool.Enemy(P).x + 6
                        ' The upper wing bobs between 22 and 32 pixels above the parent, following
                        ' the absolute sine of the parent's frame.
                        .y = Tool.Enemy(P).y - 22 - 10 * Math.Abs(Math.Sin(Tool.Enemy(P).Frame / 8))
                        If .LinkFlag = 1 Then .y = 2 * Tool.Enemy(P).y - .y
                    End If
                    ' While the parent is in state 1, each wing drops a scale (27) every 20 -
                    ' Nanido frames.
                    If Tool.Enemy(P).ActionFlag = 1 And .FlagTim Mod (20 - N) = 0 Then Teki(27, .x, .y)
                Case 24         '蛇の胴: 右へ流されながら、鎖の前 (Param5) から 12 ドット以内につく。二コマで動く
                    If (.Frame \ 15) Mod 2 = 0 Then Tool.SetPoint(24, 16, 0, 8, 8) Else Tool.SetPoint(24, 32, 96, 8, 8)
                    Q = CInt(.Param5)
                    ' Teki leaves y as the slot's last enemy had it, so the chain is first laid out
                    ' straight behind the head, by its place in it (LinkFlag is group * 10 + index).
                    If .Frame = 1 Then
                        ' Group 2, index 1 (LinkFlag 21) starts 12 * (8 + 1 + 1) = 120 pixels
                        ' behind the head.
                        .x = Tool.Enemy(P).x + 12 * ((.LinkFlag \ 10) * 4 + .LinkFlag Mod 10 + 1)
                        .y = Tool.Enemy(P).y
                    End If
                    .x = .x + 0.8
                    ' Each segment drifts right 0.8 a frame. If it is then more than 12 from the
                    ' segment ahead (Param5, the head for the first), it is pulled back along the
                    ' line to it to exactly 12, so one at 15 moves 3 closer.
                    D = Math.Sqrt((Tool.Enemy(Q).x - .x) ^ 2 + (Tool.Enemy(Q).y - .y) ^ 2)
                    If D > 12 Then
                        .x = Tool.Enemy(Q).x + (.x - Tool.Enemy(Q).x) * 12 / D
                        .y = Tool.Enemy(Q).y + (.y - Tool.Enemy(Q).y) * 12 / D
                    End If
                    ' 親の攻撃 2 の間、四つの組 (LinkFlag \ 10) が 60 フレームずつ順に、組の向き Param2 を回しながら撃つ
                    If Tool.Enemy(P).ActionFlag = 2 And (Tool.Enemy(P).FlagTim \ 60) Mod 4 = .LinkFlag \ 10 And .FlagTim Mod 15 = 0 Then
                        ' Shots go at 60 percent of Param1, and the angle turns 2 degrees per
                        ' parent frame from the group's Param2.
                        Tool.Shoot(.x, .y, .Param1 * 0.6, .Param2 + Tool.Enemy(P).FlagTim * 2)
                    End If
                Case 36         '最後のボスが放つ子機: 流れて止まり、狙って撃ち、300 フレームで消える
                    .x = .x + .Param1
                    .y = .y + .Param2
                    ' Both parts of the drift slow by 3 percent a frame, so the pod glides to a
                    ' stop.
                    .Param1 = .Param1 * 0.97
                    .Param2 = .Param2 * 0.97
                    ' After 40 frames it fires every 40 - 2 * Nanido frames.
                    If .Frame > 40 And .Frame Mod (40 - N * 2) = 0 Then Nerau(k, Sp)
                    ' Bakuhatsu ends the child without any score.
                    If .Frame >= 300 Then Call Bakuhatsu(k)
                Case 47         '掃除機の腕: 上 (Param1 0) と下で振れる。攻撃 1 は交互に 3 方向、吸い込みの間は真っ直ぐ連射
                    .x = Tool.Enemy(P).x - 8 + 6 * Math.Sin(Tool.Enemy(P).Frame / 10)
                    ' (2 * Param1 - 1) is -1 for the upper arm and 1 for the lower, each swinging
                    ' 34 plus or minus 8 from the parent.
                    .y = Tool.Enemy(P).y + (2 * .Param1 - 1) * (34 + 8 * Math.Sin(Tool.Enemy(P).Frame / 15))
                    Select Case Tool.Enemy(P).ActionFlag
                        ' The 30-frame offset makes the two arms fire alternately, one every 30
                        ' frames.
                        Case 1 : If (Tool.Enemy(P).FlagTim + CInt(.Param1) * 30) Mod 60 = 0 Then Nerau(k, Sp, 3, 15)
                        ' Straight shots at angle 0, the angle type 31 also uses from the end of
                        ' its strip.
                        Case 2 : If .FlagTim Mod 8 = 0 Then Tool.Shoot(.x, .y, Sp * 1.5, 0)
                    End Select
            End Select
        End With
    End Sub

    '------------------------------------------------------------------
    ''' <summary>
    ''' Bosses: the entrance runs BossAnim for frames 1 to 320 and the fight shows the HP bar.
    ''' While any boss is shown the stage clock Tim waits (TimStop). Death's first call puts a boss
    ''' into self-destruct (ActionFlag -1, -5 for 32); BossDeathAnim then runs each frame until
    ''' it calls Death again, which turns the boss into explosion 42.
    ''' </summary>
    Private Sub BossMove(ByVal k As Integer)       'ボスの動き
        Dim N As Integer, Sp As Single, A As Single, T0 As Integer, i As Integer, n2 As Integer

        N = Tool.Nanido
        Sp = TamaSp()
        With Tool.Enemy(k)
            ' ボス戦の間は出現表の時計を止める。CustomTimer reads it on the next frame, so it is not set
            ' once the ship is down: a continue's InitStage would otherwise start the new try with Tim
            ' held, unlike the replay of that try.
            If Tool.ActionFlag = 0 Then Tool.TimStop = True
            ' This matches the value Death set: -5 for 32, -1 otherwise. Type 35 goes back to its
            ' still sprite (OwnerDraw 2, Link 0), and the boss sinks 0.3 pixels per frame while
            ' BossDeathAnim runs.
            If .ActionFlag = IIf(.EType = 32, -5, -1) Then     '自爆中
                If .EType = 35 Then .OwnerDraw = 2 : .Link = 0 : Tool.SetPoint(35, 0, 128, 40, 40)
                .y = .y + 0.3
                Call BossDeathAnim(k)
                Exit Sub
            End If
            ' BossAnim runs the warning during entry and opens track 6 on frame 300. Type 35 then
            ' opens track 7 in the same frame, so 7 is the one that plays.
            If .Frame <= 320 Then
                Call BossAnim(.Frame)
                If .EType = 35 And .Frame = 300 Then Call Stools.OpenMidi(7)    '最後のボスの曲
            Else
                ' After entry the HP bar shows, scaled by the MaxHP that Teki set.
                Call Tool.ShowHP(.HP, .MaxHP, True)
            End If

            Select Case .EType
                Case 16         'アローハウル: 五つの盾 (14) を回し、基準生成時間 Param3 ごとに矢 (15) を三本
                    If .ActionFlag = 0 Then
                        Chikazuku(k, 200, 75, 1)
                        If .Frame >= 320 Then .ActionFlag = 1 : .FlagTim = 0
                    Else
                        Chikazuku(k, 200, 75 + 40 * Math.Sin(.FlagTim / 100), 1.5)
                        ' Every Param3 frames, three arrows (15) leave just ahead of the boss at y
                        ' - 24, y and y + 24; Param3 is 160 - 4 * Nanido.
                        If .FlagTim Mod CInt(.Param3) = 0 Then
                            For i = -1 To 1
                                Teki(15, .x - 16, .y + i * 24)
                            Next
                        End If
                    End If

                Case 31         '角ボス: 移動状態 Param1 (上下の向き), 位相 Param3, 移動速度 Param4
                    Select Case .ActionFlag
                        Case 0      '右から入って来る
                            Chikazuku(k, 200, 75, 1.5)
                            If .Frame >= 320 Then .ActionFlag = 1 : .FlagTim = 0 : .Param1 = 1
                        Case 1      '上下しながら砲身から真っ直ぐ撃ち、時々 3 方向
                            ' Moves Param4 / 2 per frame, turning at y 40 going up and at 110
                            ' going down.
                            .y = .y + .Param1 * .Param4 / 2
                            If (.y < 40 And .Param1 < 0) Or (.y > 110 And .Param1 > 0) Then .Param1 = -.Param1
                            ' Straight shots leave the strip's end every 24 - 2 * Nanido frames,
                            ' with 3-way aimed shots at FlagTim 30, 90, 150 and so on.
                            If .FlagTim Mod (24 - N * 2) = 0 Then Tool.Shoot(.x - 24, .y, Sp * 1.5, 0)
                            If .FlagTim Mod 60 = 30 Then Nerau(k, Sp, 3, 20)
                            If .FlagTim >= 360 Then .ActionFlag = 2 : .FlagTim = 0 : .Param3 = 0
                        Case 2      '自機の高さに合わせ (位相 0)、左へ突進し (1)、戻る (2)
                            Select Case .Param3
                                Case 0
                                    ' Lines up with the ship, clamped to y 35 to 115, for 60
                                    ' frames, then charges left at twice Param4 to x 40.
                                    Chikazuku(k, 200, Math.Min(Math.Max(Tool.MY_Renamed, 35), 115), .Param4)
                                    If .FlagTim >= 60 Then .Param3 = 1
                                Case 1
                                    .x = .x - .Param4 * 2
                                    If .x <= 40 Then .Param3 = 2
                                Case 2
                                    Chikazuku(k, 200, 75, .Param4)
                                    ' Chikazuku lands exactly on its target once near, so this
                                    ' exact comparison does come true.
                                    If .x = 200 And .y = 75 Then .ActionFlag = 3 : .FlagTim = 0
                            End Select
                        Case 3      '砲身から縦のエネルギー (18) と回る線 (20)
                            Chikazuku(k, 200, 75 + 40 * Math.Sin(.FlagTim / 40), .Param4)
                            If .FlagTim Mod (60 - N * 3) = 0 Then
                                n2 = Teki(18, .x - 24, .y)
                                ' The shape is placed by Teki's position arguments. Its speed and
                                ' full height are set afterwards, only when Teki found a slot.
                                If n2 <> -1 Then Tool.Enemy(n2).Param1 = 1.5 + N / 10 : Tool.Enemy(n2).Param4 = 24 + N
                            End If
                            If .FlagTim Mod 90 = 45 Then
                                n2 = Teki(20, .x - 24, .y)
                                If n2 <> -1 Then Tool.Enemy(n2).Param1 = 1.2 + N / 10 : Tool.Enemy(n2).Param4 = 3 : Tool.Enemy(n2).Param5 = 24
                            End If
                            If .FlagTim >= 400 Then .ActionFlag = 1 : .FlagTim = 0
                    End Select

                Case 32         '円ボス: 三つの子 (17) を回す。輪は |ActionFlag| の濃さで、攻撃ごとに濃くなる
                    Select Case .ActionFlag
                        Case -3     '右上から入り、350 から輪が育ち、381 で戦い始める
                            Chikazuku(k, 190, 75, 1.2)
                            ' The ring in DrawEnemy starts at frame 350, and the fight starts at
                            ' 381, once the ring is full size.
                            If .Frame >= 381 Then .ActionFlag = 1 : .FlagTim = 0
                        Case 1      '上下に漂って扇に撃つ。子 (Param5 に詰めた番号) が減るほど扇が広い
                            Chikazuku(k, 190, 75 + 35 * Math.Sin(.FlagTim / 50), 1)
                            ' Kodomo32 counts the children still alive, so the fan is 3-way with
                            ' all three and 9-way with none.
                            If .FlagTim Mod (70 - N * 4) = 0 Then Nerau(k, Sp, 3 + 2 * (3 - Kodomo32(k)), 12)
                            If .FlagTim >= 400 Then .ActionFlag = 2 : .FlagTim = 0
                        Case 2      '周りにエナジー (29) を置く
                            Chikazuku(k, 190, 75, 0.5)
                            ' Each orb appears 20 to the left at a random height within 40 of the
                            ' boss.
                            If .FlagTim Mod (45 - N * 3) = 0 Then Teki(29, .x - 20, .y - 40 + Rnd() * 80)
                            If .FlagTim >= 360 Then .ActionFlag = 3 : .FlagTim = 0
                        Case 3      '自機の方へネット (30) を投げる
                            Chikazuku(k, 190, 75, 0.5)
                            If .FlagTim Mod 90 = 30 Then
                                n2 = Teki(30, .x, .y)
                                If n2 <> -1 Then
                                    ' The net is thrown toward the ship at 2.5 per frame, using
                                    ' the same negated cos and sin as Nerau.
                                    A = Tool.Kakudo(.x, .y, Tool.MX, Tool.MY_Renamed) * Tool.RADIAN
                                    Tool.Enemy(n2).Param1 = -2.5 * Math.Cos(A)
                                    Tool.Enemy(n2).Param2 = -2.5 * Math.Sin(A)
                                    Tool.Enemy(n2).Param3 = 60
                                End If
                            End If
                            If .FlagTim >= 360 Then .ActionFlag = 1 : .FlagTim = 0
                    End Select

                Case 33         '蝶ボス: 羽 (19) が鱗粉 (27) を撒き、追尾弾 (28) と輪
                    Select Case .ActionFlag
                        Case 0
                            Chikazuku(k, 190, 75, 1.2)
                            ' The boss ignores shots (HitType 2) until it is in place and the
                            ' fight begins.
                            If .Frame >= 320 Then .ActionFlag = 1 : .FlagTim = 0 : .HitType = 0
                        Case 1      '八の字に舞う
                            ' x and y swing with periods of about 377 and 188 frames, so the path
                            ' is a figure eight.
                            Chikazuku(k, 190 + 30 * Math.Sin(.FlagTim / 60), 75 + 35 * Math.Sin(.FlagTim / 30), 2.5)
                            If .FlagTim Mod 80 = 40 Then Nerau(k, Sp, 3, 20)
                            If .FlagTim >= 420 Then .ActionFlag = 2 : .FlagTim = 0
                        Case 2      '止まって追尾弾を上下に二つずつ
                            If .FlagTim Mod (100 - N * 5) = 0 Then
                                For i = -1 To 1 Step 2
                                    n2 = Teki(28, .x - 10, .y + i * 10)
                                    ' Each homing shot starts moving left at 1 and up or down at
                                    ' 1.5.
                                    If n2 <> -1 Then Tool.Enemy(n2).Param1 = -1 : Tool.Enemy(n2).Param2 = i * 1.5
                                Next
                            End If
                            If .FlagTim >= 300 Then .ActionFlag = 3 : .FlagTim = 0
                        Case 3      '元の位置へ戻りながら輪
                            Chikazuku(k, 190, 75, 1.5)
                            ' The start angle moves 7 degrees per FlagTim, so each ring is turned
                            ' 280 degrees from the one before.
                            If .FlagTim Mod 40 = 0 Then Wa(k, Sp, 12 + N, .FlagTim * 7)
                            If .FlagTim >= 240 Then .ActionFlag = 1 : .FlagTim = 0
                    End Select

                Case 34         '蛇: 頭が泳ぎ、十六の胴 (24) が鎖になって続く
                    Select Case .ActionFlag
                        Case 0
                            .x = .x - 0.4
                            ' Over its 320-frame entry the head moves 128 pixels left, from 300 to
                            ' 172, weaving 40 above and below y 75.
                            .y = 75 + 40 * Math.Sin(.Frame / 30)
                            If .Frame >= 320 Then .ActionFlag = 1 : .FlagTim = 0 : .HitType = 0
                        Case 1      '大きく泳いで狙う
                            Chikazuku(k, 180 + 40 * Math.Cos(.FlagTim / 90), 75 + 45 * Math.Sin(.FlagTim / 60), 1.5)
                            If .FlagTim Mod (50 - N * 3) = 0 Then Nerau(k, Sp, 3, 15)
                            If .FlagTim >= 480 Then .ActionFlag = 2 : .FlagTim = 0
                        Case 2      'ゆっくり漂い、胴の組が順に撃つ (KodomoMove)
                            Chikazuku(k, 190, 75 + 30 * Math.Sin(.FlagTim / 40), 1)
                            If .FlagTim >= 240 Then .ActionFlag = 3 : .FlagTim = 0
                        Case 3      '四の形 (21) を上と下に代わる代わる出す
                            Chikazuku(k, 200, 75, 1)
                            ' The number of intervals so far picks the side. With Nanido 5 (every
                            ' 60 frames), FlagTim 60 puts the shape at y 125 and 120 puts it at y
                            ' 25.
                            If .FlagTim Mod (80 - N * 4) = 0 Then Teki(21, .x, IIf((.FlagTim \ (80 - N * 4)) Mod 2 = 0, 25, 125))
                            If .FlagTim >= 300 Then .ActionFlag = 1 : .FlagTim = 0
                    End Select

                Case 35         '最後のボス。Link は揺らぎ (DrawEnemy が一行ずつずらして描く)
                    ' T0 is how many frames the beam tracks the ship: 50 at Nanido 5.
                    T0 = 90 - N * 8
                    Select Case .ActionFlag
                        Case 0      '揺らぎが収まりながら入って来る
                            .OwnerDraw = 1
                            Chikazuku(k, 200, 75, 1.5)
                            ' The waver shrinks from 30 to 0 over the entry.
                            .Link = 30 * (1 - .Frame / 320)
                            If .Frame >= 320 Then .ActionFlag = 1 : .FlagTim = 0 : .HitType = 0 : .Link = 0 : .OwnerDraw = 2
                        Case 1      '上下しながら渦巻き弾と 3 方向
                            Chikazuku(k, 200, 75 + 40 * Math.Sin(.FlagTim / 60), 1.5)
                            ' This makes a spiral: one shot every 5 - Nanido \ 4 frames, the angle
                            ' moving 11 degrees a frame. At Nanido 4 that is a shot every 4
                            ' frames, 44 degrees apart.
                            If .FlagTim Mod (5 - N \ 4) = 0 Then Tool.Shoot(.x - 20, .y, Sp * 0.8, .FlagTim * 11)
                            If .FlagTim Mod 60 = 0 Then Nerau(k, Sp, 3, 20)
                            ' After 360 frames the beam (state 7) follows; states 11 to 14 and 20
                            ' then lead back to 1.
                            If .FlagTim >= 360 Then .ActionFlag = 7 : .FlagTim = 0
                        Case 7      'ビーム: T0 まで自機を狙い、狙いの線が 30 フレーム伸び、幅 2 * Param4 のビーム
                            .OwnerDraw = 2
                            ' Param4 -1 keeps the beam hidden until the width formula below takes
                            ' over.
                            If .FlagTim = 1 Then .Param4 = -1 : Tool.SetPoint(35, 80, 128, 40, 40)
                            ' The beam aims at the ship until FlagTim T0 and then holds that
                            ' direction.
                            If .FlagTim <= T0 Then .Param3 = Tool.Kakudo(Tool.MX, Tool.MY_Renamed, .x, .y)
                            If .FlagTim > T0 + 30 Then
                                ' The width rises 1 per frame to 10 and falls again before the
                                ' end. With T0 50 it is 5 at FlagTim 85, 10 at 130 and 5 at 135,
                                ' and the state ends at 140.
                                .Param4 = Math.Min(10, Math.Min(.FlagTim - T0 - 30, T0 + 90 - .FlagTim))
                                Call BeamHit(k)
                            End If
                            If .FlagTim >= T0 + 90 Then .ActionFlag = 11 : .FlagTim = 0 : Tool.SetPoint(35, 0, 128, 40, 40)
                        Case 11     'ワープ: 揺らいで消え (11)、別の所へ (12)、揺らぎが収まって現れ (13)、輪を二つ (14)
                            .OwnerDraw = 1
                            .HitType = 1
                            ' While fading, the waver grows 0.6 per frame, reaching 24 at FlagTim
                            ' 40. HitType 1 lets shots through and keeps the boss from touching
                            ' the ship.
                            .Link = .FlagTim * 0.6
                            If .FlagTim >= 40 Then .ActionFlag = 12
                        Case 12
                            ' The new place is random: x from 150 to 230 and y from 30 to 120.
                            .x = 150 + Rnd() * 80
                            .y = 30 + Rnd() * 90
                            .ActionFlag = 13 : .FlagTim = 0
                        Case 13
                            ' Unwinds from the 24 reached while fading, back to 0 over 40 frames.
                            .Link = 24 - .FlagTim * 0.6
                            If .FlagTim >= 40 Then .ActionFlag = 14 : .FlagTim = 0 : .Link = 0 : .HitType = 0
                        Case 14
                            ' Two rings, at FlagTim 1 and 20, with the second turned 10 degrees
                            ' against the first.
                            If .FlagTim = 1 Or .FlagTim = 20 Then Wa(k, Sp, 16 + N, .FlagTim * 0.5)
                            If .FlagTim >= 40 Then .ActionFlag = 20 : .FlagTim = 0
                        Case 20     '揺らめきながら子機 (36) を三つ放つ
                            .Link = 3 * Math.Sin(.FlagTim / 6)
                            ' Launches at FlagTim 1, 31 and 61, at angles -40, 0 and 40 degrees,
                            ' giving velocities of about (-2.3, -1.9), (-3, 0) and (-2.3, 1.9).
                            If .FlagTim Mod 30 = 1 And .FlagTim < 90 Then
                                n2 = Teki(36, .x - 20, .y)
                                If n2 <> -1 Then
                                    A = (.FlagTim \ 30 - 1) * 40 * Tool.RADIAN
                                    ' Link lets KodomoMove check that this boss is still alive.
                                    Tool.Enemy(n2).Link = k
                                    Tool.Enemy(n2).Param1 = -3 * Math.Cos(A)
                                    Tool.Enemy(n2).Param2 = 3 * Math.Sin(A)
                                End If
                            End If
                            If .FlagTim >= 120 Then .ActionFlag = 1 : .FlagTim = 0 : .Link = 0 : .OwnerDraw = 2
                    End Select

                Case 48         '掃除機: 速度周期 Param1 で上下し、腕 (47) と撃つ。吸い込みの間は自機を引き寄せる
                    Select Case .ActionFlag
                        Case 0
                            Chikazuku(k, 200, 75, 1)
                            If .Frame >= 320 Then .ActionFlag = 1 : .FlagTim = 0
                        Case 1, 2
                            ' The phase moves 0.012 radians a frame, so one full swing of 45 up
                            ' and down takes about 524 frames.
                            .Param1 = .Param1 + 0.012
                            .y = 75 + 45 * Math.Sin(.Param1)
                            If .ActionFlag = 1 Then
                                ' Rings come every 60 frames, each turned 180 degrees from the
                                ' last.
                                If .FlagTim Mod 60 = 0 Then Wa(k, Sp, 10 + N, .FlagTim * 3)
                                If .FlagTim >= 400 Then .ActionFlag = 2 : .FlagTim = 0
                            Else
                                ' During suction, while the ship is in play, it is drawn 0.4
                                ' pixels per frame toward the boss on each axis until within 1.
                                If Tool.ActionFlag = 0 Then
                                    If Math.Abs(.x - Tool.MX) > 1 Then Tool.MX = Tool.MX + 0.4 * Math.Sign(.x - Tool.MX)
                                    If Math.Abs(.y - Tool.MY_Renamed) > 1 Then Tool.MY_Renamed = Tool.MY_Renamed + 0.4 * Math.Sign(.y - Tool.MY_Renamed)
                                End If
                                If .FlagTim >= 240 Then .ActionFlag = 1 : .FlagTim = 0
                            End If
                    End Select
            End Select
        End With
    End Sub

    '------------------------------------------------------------------
    Private Function TamaSp() As Single             '敵弾の基本の速さ (難易度で上がる)
        ' 1.2 at difficulty 0, rising 0.1 per level, so 2.2 at 10.
        Return 1.2 + Tool.Nanido / 10
    End Function

    ''' <summary>
    ''' Fires Way aimed shots from enemy k, Kaku degrees apart around the line to the ship, if the
    ''' enemy is on screen. Kakudo(enemy, ship) with Shoot's negated cos and sin sends them at the
    ''' ship.
    ''' </summary>
    Private Sub Nerau(ByVal k As Integer, ByVal Sp As Single, Optional ByVal Way As Integer = 1, Optional ByVal Kaku As Single = 15)
        Dim i As Integer, A As Single
        With Tool.Enemy(k)
            ' Enemies outside the 256 by 150 field do not fire.
            If .x < 0 Or .x > 256 Or .y < 0 Or .y > 150 Then Exit Sub
            A = Tool.Kakudo(.x, .y, Tool.MX, Tool.MY_Renamed)
            For i = 0 To Way - 1
                ' Shots are spread evenly around the aimed line: Way 3 with Kaku 20 gives -20, 0
                ' and 20, and Way 2 with Kaku 12 gives -6 and 6.
                Call Tool.Shoot(.x, .y, Sp, A + (i - (Way - 1) / 2) * Kaku)
            Next
        End With
    End Sub

    ' Num shots in a ring from enemy k, the first Zure degrees off the line to the ship.
    Private Sub Wa(ByVal k As Integer, ByVal Sp As Single, ByVal Num As Integer, Optional ByVal Zure As Single = 0)
        Dim i As Integer, A As Single
        With Tool.Enemy(k)
            ' As in Nerau, an enemy off the field fires nothing.
            If .x < 0 Or .x > 256 Or .y < 0 Or .y > 150 Then Exit Sub
            A = Tool.Kakudo(.x, .y, Tool.MX, Tool.MY_Renamed) + Zure
            For i = 0 To Num - 1
                ' Num 12 gives shots 30 degrees apart, the first one Zure degrees from the aim.
                Call Tool.Shoot(.x, .y, Sp, A + 360 * i / Num)
            Next
        End With
    End Sub

    ' Moves enemy k toward (TX, TY) by at most Sp, landing exactly on it when near.
    Private Sub Chikazuku(ByVal k As Integer, ByVal TX As Single, ByVal TY As Single, ByVal Sp As Single)
        Dim D As Single
        With Tool.Enemy(k)
            D = Math.Sqrt((TX - .x) ^ 2 + (TY - .y) ^ 2)
            ' The snap branch also avoids dividing by D when D is 0, and it makes exact
            ' comparisons with the target, as in BossMove, come true.
            If D <= Sp Then
                .x = TX : .y = TY
            Else
                .x = .x + (TX - .x) * Sp / D
                .y = .y + (TY - .y) * Sp / D
            End If
        End With
    End Sub

    Private Function OutSide(ByVal k As Integer, ByVal M As Single) As Boolean      '画面の外 (余白 M)
        With Tool.Enemy(k)
            ' With M 32, anything left of -32, right of 288, above -32 or below 182 counts as
            ' outside.
            Return .x < -M Or .x > 256 + M Or .y < -M Or .y > 150 + M
        End With
    End Function

    ' A child that goes with its parent turns into explosion 42, without the score Death gives.
    Private Sub Bakuhatsu(ByVal k As Integer)
        With Tool.Enemy(k)
            ' Frame 0 makes the explosion last exactly 12 frames in TekiMove. Nothing is added to
            ' Des or DestEnemy.
            .EType = 42
            .HitType = 1
            .OwnerDraw = 0
            .ZParam = 0
            .Frame = 0
        End With
    End Sub

    ' Counts the circle boss's children still alive; Teki packed their slots into Param5 in base
    ' 100.
    Private Function Kodomo32(ByVal k As Integer) As Integer
        Dim L As Integer, s As Integer, c As Integer
        For L = 0 To 2
            ' Param5 is slot0 + slot1 * 100 + slot2 * 10000, so slots 5, 6 and 7 give 70605, and L
            ' 1 reads 70605 \ 100 Mod 100 = 6. This decoding holds only for slot numbers below
            ' 100.
            s = CInt((CLng(Tool.Enemy(k).Param5) \ CLng(100 ^ L)) Mod 100)
            ' Both type 17 and a Link equal to k must match, so a slot reused by something else is
            ' not counted.
            If Tool.Enemy(s).Shown And Tool.Enemy(s).EType = 17 And CInt(Tool.Enemy(s).Link) = k Then c = c + 1
        Next
        Return c
    End Function

    ' The last boss's beam hurts the ship when it lies ahead of the boss along Param3 and within
    ' Param4 (plus the ship's half height) of the beam's axis.
    Private Sub BeamHit(ByVal k As Integer)
        Dim DX As Single, DY As Single, C As Single, S As Single
        With Tool.Enemy(k)
            ' There is no hit before the beam has width, while the ship flashes, or outside play.
            If .Param4 <= 0 Or Tool.Flash > 0 Or Tool.ActionFlag <> 0 Then Exit Sub
            DX = Tool.MX - .x
            DY = Tool.MY_Renamed - .y
            C = Math.Cos(.Param3 * Tool.RADIAN)
            S = Math.Sin(.Param3 * Tool.RADIAN)
            ' The first term is the ship's distance along the beam, which must be ahead; the
            ' second is its distance from the axis. With Param3 180 the beam points left, so a
            ' ship 50 left and 8 below gives 50 and 8: a hit at full width, since 8 is under 14.
            If DX * C + DY * S > 0 And Math.Abs(DY * C - DX * S) < .Param4 + 4 Then Call DamageProc(.HitDamage, .HitFlash)
        End With
    End Sub
    ''' <summary>
    ''' Plays a boss's warning over frames 1 to 320. The music fades at frame 1 with PreIndex reset,
    ''' as game over does, a new track opens at 300, the window runs all 320 frames, and "WARNING!!"
    ''' blinks 20 frames on and off from 40 to 280.
    ''' </summary>
    Public Sub BossAnim(ByVal Frame As Integer)
        If Frame = 1 Then Call Stools.MTFadeOut(3000) : Tool.PreIndex = 0
        If Frame = 300 Then Call Stools.OpenMidi(6)
        If Frame <= 320 Then Call Tool.DrawWindow(125, 50, 77, 11, 20, Frame, 320, 1)
        If Frame <= 280 And Frame >= 40 And Frame \ 20 Mod 2 = 0 Then Call Tool.DrawText("WARNING!!", 53, 42, False, 2, 2, 10)
    End Sub
    ''' <summary>
    ''' Runs on each frame of a boss's self-destruct. For FlagTim up to 60 it adds one explosion
    ''' within 50 pixels, a crash sound every 4 frames, and a circle that grows 5 pixels a frame, to
    ''' 300 at FlagTim 60. The next frame adds 15 explosions and two sounds and calls Death, which
    ''' now passes its FlagTim test. Explosions that find no free slot are skipped.
    ''' </summary>
    Public Sub BossDeathAnim(ByVal EN As Integer)       'ボス死亡時
        Dim i As Integer
        With Tool.Enemy(EN)
            If .FlagTim <= 60 Then
                Teki(42, .x + Rnd() * 100 - 50, .y + Rnd() * 100 - 50)
                If .FlagTim Mod 4 = 0 Then Call Stools.PlayResSound(Stools.Crash)
                Call Tool.SetBrush(0)
                Call Tool.Ellipse(Tool.TDc, .x - .FlagTim * 5, .y - .FlagTim * 5, .x + .FlagTim * 5, .y + .FlagTim * 5)
            Else
                For i = 0 To 14
                    Teki(42, .x + Rnd() * 100 - 50, .y + Rnd() * 100 - 50)
                Next
                Call Stools.PlayResSound(Stools.Crash)
                Call Stools.PlayResSound(Stools.Crash)
                Call Death(EN)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Starts an enemy of type EET in the first hidden slot and returns that slot, or -1 when every
    ''' slot is shown. Most fields are reset first (HitDamage 2, HitFlash 60, the rest 0), then the
    ''' type's case sets it up. A type with no position of its own keeps the previous occupant's x
    ''' and y unless EEX and EEY are given. Bosses call Teki for their children, so they mark their
    ''' own slot shown first, or the nested call would take it again.
    ''' </summary>
    Public Function Teki(ByVal EET As Short, Optional ByVal EEX As Single = 0, Optional ByVal EEY As Single = 0) As Integer           '敵発生ルーチン
        '戻り値は-1なら発生に失敗，それ以外なら発生した番号
        Dim k As Integer, NewEX As Single, NewEY As Single
        Dim L As Short, NewEn As Short, Num As Integer

        Teki = -1
        For k = 0 To Tool.NumE
            With Tool.Enemy(k)
                If Not .Shown Then
                    .EType = EET
                    .Frame = 0
                    .HitType = 0
                    .Link = 0

                    .LinkFlag = 0
                    .HitShape = 0                            '当たり判定形状

                    .ActionFlag = 0
                    .FlagTim = 0
                    .OwnerDraw = 0
                    .HitDamage = 2
                    .HitFlash = 60
                    .Param1 = 0
                    .Param2 = 0
                    .Param3 = 0
                    .Param4 = 0
                    .Param5 = 0
                    .Param = Nothing
                    .DestPoint = 0
                    .ZParam = 0
                    Select Case EET
                        Case 42, 43, 44
                            .HitType = 1
                        Case 45
                            .HitType = 3
                        Case 0
                            .x = 256
                            ' y is a whole number from 8 to 141.
                            .y = Int(Rnd() * 134) + 8
                            If Rnd() < 0.5 Then .Param2 = 0.5 Else .Param2 = -0.5
                            .HP = Nanido \ 2 + 4

                        Case 1

                            .x = 256
                            .y = Int(Rnd() * 134) + 8
                            .Param1 = 2 + Nanido / 6
                            ' Drifts toward the ship's height at a random rate of up to 0.5 pixels
                            ' per frame.
                            .Param2 = Rnd() * Math.Sign(Tool.MY_Renamed - .y) / 2
                            .HP = Nanido \ 3 + 2
                        Case 2
                            .x = 256
                            .y = Int(Rnd() * 134) + 8
                            .Param1 = 3 + Nanido / 8
                            .HP = Nanido \ 4 + 1

                        Case 3
                            .x = Int(Rnd() * 234) + 8
                            ' Starts at the top (y 3) or the bottom (y 147) at random.
                            If Rnd * 2 < 1 Then .y = 3 Else .y = 156 - 9
                            .Param1 = 0.5 + Nanido / 12
                            ' Kept in radians for ZakoMove, unlike the degrees used elsewhere.
                            .Param2 = Tool.Kakudo(.x, .y, Tool.MX, Tool.MY_Renamed) * RADIAN
                            .HP = Nanido \ 4 + 1
                        Case 4
                            .x = 250
                            If Rnd * 2 < 1 Then .y = 10 Else .y = 140
                            .Param1 = 2.5 + Nanido / 8
                            ' Sign(100 - y) sends it down from y 10 and up from 140, at 1 + Nanido
                            ' / 10 per frame.
                            .Param2 = Math.Sign(100 - .y) * (1 + (Nanido / 10))
                            .HP = Nanido \ 4 + 2
                        Case 5
                            .x = 256
                            .y = Int(Rnd() * 134) + 8
                            .Param1 = Nanido * 0.15 + 1.5
                            .Param2 = 0.5 + Nanido / 20
                            .HP = 2 + Nanido \ 4

                        Case 6
                            .x = 256
                            .y = Int(Rnd() * 134) + 8
                            .Param1 = .x              '水平変位
                            .Param2 = .y              '垂直変位

                            ' Param3 lies from 30 to 230 pixels.
                            .Param3 = 30 + Rnd() * (50 * 4)                                          '水平の幅
                            .Param4 = Int(Rnd() * 134) + 8   '垂直の幅
                            .Param5 = 40 - Nanido * 2       '膨らみ幅
                            .HP = 7 + Nanido \ 2
                        Case 7
                            .x = 256
                            .y = Int(Rnd() * 100) + 25
                            .Param1 = 1 + Nanido * 0.1          '速度倍率
                            .Param2 = 30 + Nanido * 2                                       '速度周期
                            .Param3 = (2.5 + Nanido * 0.25) * 3.1415926535 / 180            '回転角変化(ratian)
                            .Param4 = .y                                                    '基準高さ
                            .Param5 = Rnd() * 2 * 3.1415926535                              '回転角設定用時間(ratian)
                            .HP = 2 + Nanido \ 3


                        Case 8
                            ' Starts 8 pixels left of the screen and enters from the left.
                            .x = 0 - 4 * 2
                            .y = Int(Rnd() * 120) + 15
                            .Param1 = 1 + Nanido * 0.2
                            .Param2 = 150 + Rnd() * 100                                  '時間
                            .Param3 = 0

                            .HP = 1 + Nanido \ 3
                        Case 9
                            .x = 260
                            .Param1 = 0.5 + Nanido * 0.05
                            .Param2 = 0.05
                            .Param4 = 8 + Nanido \ 2
                            ' Starts at the top edge going down or at the bottom going up, moving
                            ' 0.25 to 1.75 per frame.
                            If Rnd < 0.5 Then
                                .y = 0
                                .Param3 = 0.25 + Rnd * 1.5
                            Else
                                .y = 150
                                .Param3 = -0.25 - Rnd * 1.5
                            End If
                            .HP = 2 + Nanido \ 5

                        Case 10
                            .x = 260
                            .y = Int(Rnd() * 134) + 8
                            ' The gun stops somewhere from x 150 to 230.
                            .Param1 = 150 + Rnd() * (20 * 4)
                            .Param2 = 100 - Nanido * 4
                            .Param3 = 0
                            .Param5 = 0.75 + (Nanido / 10)
                            .HP = 15 + Nanido \ 2

                        Case 11
                            .x = 150 + Rnd() * 100
                            If Rnd < 0.5 Then
                                .y = 0 - 5
                                .Param1 = 1
                            Else
                                .y = 150 + 5
                                .Param1 = -1
                            End If

                            .Param1 = 3.5 + Nanido / 8
                            .Param2 = 2.5 + Nanido / 9
                            .Param3 = 20 - Nanido * 2
                            .Param4 = 0
                            .HP = Nanido \ 4 + 3
                        Case 12
                            .x = 255
                            .y = 140 + 2
                            .Param1 = 0.75 + Nanido / 12
                            .Param2 = Rnd() * 100
                            .Param3 = (Rnd() * 0.25 + 0.35) * (0.1 + Nanido * 0.002)
                            ' With Param4 = f * Sqrt(8 * Param3 * 134) for f from 0.4 to 0.55, the
                            ' peak Param4² / (2 * Param3) is f² * 536. That is about 86 to 162
                            ' pixels, whatever Param3 is.
                            .Param4 = (Rnd() * 0.15 + 0.4) * Math.Sqrt(2 * 4 * .Param3 * 134)
                            ' This is the time in the air, the t at which ZakoMove's parabola
                            ' comes back to 142.
                            .Param5 = 2 * .Param4 / .Param3
                            .HP = 2 + Nanido \ 6

                        Case 13
                            .x = Tool.MX
                            ' Starts 150 above the ship, the radius ZakoMove begins with; ZakoMove
                            ' then places it on the circle at angle Param4.
                            .y = Tool.MY_Renamed - 25 * 6
                            .Param1 = Tool.MX
                            .Param2 = Tool.MY_Renamed
                            .Param3 = 4 + Nanido / 8
                            If Rnd < 0.5 Then .Param3 = -.Param3
                            .Param4 = Rnd() * 360
                            .Param5 = 0.75 + Nanido / 15
                            .HP = 3 + Nanido \ 6

                        Case 14
                            .x = 300
                            .y = 0
                            .Param1 = 8 + Nanido / 4
                            .HP = 999
                            .HitType = 2                            '倒せない



                        Case 15
                            .x = 256
                            .y = Int(Rnd() * 134) + 8
                            .Param1 = 3.5 + Nanido / 6
                            .HP = 1
                            .HitType = 2                            '倒せない


                        '=============================================================
                        '===                        ボスラッシュ                      ===
                        '=============================================================
                        Case 16 'アローハウル
                            .DestPoint = 3
                            .x = 290
                            .y = 80 - 5
                            .Param1 = -1
                            ' The shields' turning direction comes from Tim's parity.
                            If Tool.Tim Mod 2 = 0 Then .Param1 = 1
                            .Param2 = 60 - Nanido * 2
                            .Param3 = 160 - Nanido * 4 '基準生成時間
                            .Param4 = 0
                            .Param5 = 0
                            .HP = 30 + Nanido

                            ' Marked shown before the loop so the nested Teki calls do not reuse
                            ' slot k.
                            .Shown = True '見せます
                            For L = 0 To 4 'コントロール生成(総数5?)
                                NewEn = CShort(Teki(14))
                                ' Each shield gets the boss's slot, its place from 0 to 4 and the
                                ' turning direction.
                                If NewEn <> -1 Then Tool.Enemy(NewEn).Link = k : Tool.Enemy(NewEn).Param2 = L : Tool.Enemy(NewEn).Param3 = .Param1
                            Next
                        Case 17
                            .x = 400
                            .y = 0
                            .Param1 = 4 + Nanido / 8
                            ' Param3 is the firing period KodomoMove counts to, and Param4 is the
                            ' spread in degrees.
                            .Param3 = 160 - Nanido * 8
                            .Param4 = 20 + Nanido * 2
                            .HP = 25 + Nanido * 3
                        Case 18
                            .OwnerDraw = 1
                            .HitType = 3
                            .HitShape = 1
                            .HP = 100
                            .HitDamage = 1
                            .HitFlash = 40
                            .ZParam = 1

                        Case 19
                            .x = 256 + 6 * 4
                            .y = 80 - 5
                            .Param1 = .x
                            .Param2 = .y
                            .Param3 = 190
                            .Param4 = 75
                            .HitType = 2
                            .HP = 999
                        Case 20
                            .HitType = 3
                            .HP = 999
                            .OwnerDraw = 1
                            .HitShape = 1
                            .HitDamage = 1
                            .HitFlash = 20

                            .ZParam = 1
                        Case 21
                            ' y is 75 plus or minus 65, so from 10 to 140.
                            .y = 75 + 65 * Math.Sin(Rnd() * 2 * 3.1415926535)
                            NewEX = 30 + Nanido + Rnd() * 10
                            NewEY = 6
                            ' NewEX and NewEY are the half length and half width (6). Param1 is
                            ' the half diagonal and Param2 its angle, the values DrawEnemy and
                            ' CheckCrash use.
                            .Param1 = Math.Sqrt(NewEX ^ 2 + NewEY ^ 2)
                            ' Starts beyond the right edge by its own radius plus 5.
                            .x = 256 + .Param1 + 5
                            .Param2 = Tool.Kakudo(NewEX, NewEY, 0, 0)
                            .Param3 = Rnd() * 360
                            .Param4 = (1 + Nanido / 20 + Rnd() * 0.5) * (0.5 + Rnd() * 0.25)
                            .Param5 = 2 + Nanido / 8
                            If Rnd() < 0.5 Then .Param4 = -.Param4
                            .OwnerDraw = 1
                            .HitType = 2
                            .HitShape = 1
                            .HP = 100

                        Case 22
                            .x = 260
                            .y = 25 + Rnd() * 100
                            NewEX = 25 + 40 * Rnd()
                            NewEY = 3.5 + Nanido / 6
                            ' Heads left at 3.5 + Nanido / 6 per frame, 25 to 65 degrees off
                            ' level, up or down at random.
                            .Param1 = -NewEY * Math.Cos(NewEX * RADIAN)
                            .Param2 = NewEY * Math.Sin(NewEX * RADIAN)
                            .Param3 = 0
                            If Rnd < 0.5 Then .Param2 = -.Param2
                            .HP = 2 + Nanido \ 4
                        Case 23
                            .x = 10 + Rnd() * (256 - 20)
                            .y = 156 + 2
                            .Param1 = 2 + Nanido / 2.5
                            .HP = 2 + Nanido \ 6

                        Case 24
                            .x = 400
                            .HitType = 2
                            .HitDamage = 1
                            .HP = 999
                            .Param1 = 2 + Nanido / 8
                            .Param2 = 0

                        Case 25

                            .x = 256 + 8
                            .y = Rnd() * 150
                            .HP = 3 + Nanido \ 5
                            .Param1 = 4 + Nanido / 10
                            .Param2 = .Param1 / 90

                        Case 26
                            .x = 256
                            .y = Int(Rnd() * 134) + 8
                            .HP = 999
                            .HitType = 2
                            .Param1 = 1
                            .Param2 = 0.05
                            ' FlagTim gets a random start so that mines fire on different frames.
                            .FlagTim = Rnd() * 20

                        Case 27
                            ' Param1 runs from -1 to 2 + Nanido / 14, and negative values drift
                            ' right.
                            .Param1 = (3 + Nanido / 14) * Rnd() - 1
                            .Param2 = 0.05 + Nanido / 200
                            .Param3 = (Rnd() * 1.5 - 0.75) * (1 + Nanido / 10)
                            .HitType = 3
                            .ZParam = 1
                            .HP = 1
                            .HitDamage = 1
                            .HitFlash = 40


                        Case 28
                            .Param3 = 0.1 + Nanido / 400
                            .Param4 = 2.5 + Nanido / 10
                            .Param5 = 160 + Nanido * 10
                            .HitType = 3
                            .ZParam = 1
                            .HP = 1
                            .HitDamage = 1
                            .HitFlash = 40

                        Case 29
                            .Param1 = 1.5 + Nanido / 12
                            .Param3 = EEX
                            .Param4 = EEY
                            .ZParam = 1
                            .HitDamage = 1
                            .HitFlash = 20
                            .HitType = 2
                            .OwnerDraw = 1
                            .HP = 999
                        Case 30
                            .ZParam = 1
                            .HitType = 1
                            .OwnerDraw = 1


                        Case 31 '角ボス
                            .DestPoint = 5
                            .x = 500
                            .y = 75
                            .Param1 = 0             '移動状態
                            .ActionFlag = 0         '進行度
                            .Param3 = 0             '位相
                            .Param4 = 2 + Nanido / 8 '移動速度

                            .HitShape = 1

                            .HP = 180 + Nanido * 5
                            .HitDamage = 2 'ライフ半分
                            .HitFlash = 30
                        Case 32 '円ボス
                            .DestPoint = 5
                            .x = 400
                            .y = 0
                            .Param1 = 0
                            .Param2 = 0
                            .Param3 = 0
                            .Param4 = 0
                            .Shown = True
                            .HitShape = 1
                            .OwnerDraw = 2
                            .HitDamage = 2
                            .HitFlash = 30

                            Num = 0
                            For L = 0 To 2

                                NewEn = CShort(Teki(17))
                                If NewEn <> -1 Then
                                    Tool.Enemy(NewEn).Link = k
                                    Tool.Enemy(NewEn).Param2 = L * 120
                                    ' The starts are staggered: with Nanido 5, Param3 is 120 and
                                    ' the children start at 0, 40 and 80.
                                    Tool.Enemy(NewEn).Param5 = CLng(Tool.Enemy(NewEn).Param3 * L) \ 3
                                    Tool.Enemy(NewEn).DestPoint = 1
                                    ' Packs the child slots in base 100 for Kodomo32, so slots 3,
                                    ' 4 and 5 give 50403.
                                    Num = Num + NewEn * 100 ^ L
                                End If
                            Next
                            .Param5 = Num
                            .HP = 220 + Nanido * 10
                            ' -3 is BossMove's entry state for this boss, and it also makes
                            ' DrawEnemy draw the ring on every frame.
                            .ActionFlag = -3

                        Case 33 '蝶ボス
                            .DestPoint = 5
                            .x = 400
                            .y = 0
                            .Shown = True
                            .HitDamage = 2
                            .HitFlash = 30
                            .HitType = 2
                            For L = 0 To 1
                                NewEn = CShort(Teki(19))
                                If NewEn <> -1 Then
                                    Tool.Enemy(NewEn).Link = k
                                    Tool.Enemy(NewEn).LinkFlag = L
                                    ' The first wing's slot is passed to the second in Param5 for
                                    ' mirroring.
                                    If L = 0 Then Num = NewEn
                                    If L = 1 Then Tool.Enemy(NewEn).Param5 = Num
                                End If
                            Next
                            .HP = 165 + Nanido * 10
                        Case 34
                            .DestPoint = 5
                            .x = 300
                            .y = 75
                            .Shown = True
                            .HitDamage = 2
                            .HitFlash = 40
                            .HitType = 2
                            .HP = 160 + Nanido * 10
                            ' Num carries the previous link, so each segment's Param5 names the
                            ' one ahead of it, and for the first that is the head.
                            Num = k
                            For L = 0 To 15
                                NewEn = CShort(Teki(24))
                                If NewEn <> -1 Then
                                    Tool.Enemy(NewEn).Link = k
                                    ' L 9 gives group 2, index 1, which means LinkFlag 21 and a
                                    ' firing angle of 180.
                                    Tool.Enemy(NewEn).LinkFlag = (L \ 4) * 10 + L Mod 4
                                    Tool.Enemy(NewEn).Param2 = 90 * (L \ 4)
                                    Tool.Enemy(NewEn).Param5 = Num
                                    Num = NewEn
                                End If
                            Next

                        Case 35
                            Tool.SetPoint(35, 0, 128, 40, 40)
                            .DestPoint = 5
                            .x = 500
                            .y = 75
                            .HP = 700 + Nanido * 60
                            .HitDamage = 2
                            .HitFlash = 30
                            .HitType = 2
                        Case 36
                            .HitType = 1
                            .ZParam = 1
                            .HP = 1
                            .HitFlash = 20
                            .OwnerDraw = 2
                        Case 37
                            .x = 256 + 8
                            .y = 75
                            .HP = 200

                    '==================================================================
                        Case 38 'リ・アレンジャースタイル
                            .x = 256 + 8
                            .y = 25 + 100 * Rnd()
                            .HP = 2 + Nanido \ 4
                            .Param2 = 150 + 50 * Rnd()
                        Case 39
                            .x = 256 + 8
                            .y = 25 + 100 * Rnd()
                            .HP = 3 + Nanido \ 4
                        Case 40
                            .x = 256 + 8
                            .y = 25 + 100 * Rnd()
                            .HP = 4 + Nanido \ 4
                        Case 41 '落下系

                            .x = 130 + Rnd() * 50
                            ' Sign(Sign(r - 0.5) + 0.5) is -1 when r is below 0.5 and 1 otherwise,
                            ' never 0. With -1 the enemy starts above the screen, with 1 below it.
                            .Param1 = Math.Sign(Math.Sign(Rnd() - 0.5) + 0.5)


                            .Param2 = Int(Rnd() * 500)
                            .HP = 2 + Nanido \ 5
                            If .Param1 = -1 Then .y = -4 - 4 Else .y = 156 + 2
                        Case 46 'ラブピ子
                            .x = 256 + 14
                            .y = 25 + 100 * Rnd()
                            .HP = 3 + Nanido \ 5
                            .Param1 = 45
                            ' A random start inside the 45-frame cycle.
                            .Param2 = Int(Rnd() * .Param1)
                            .Param4 = 3.5 - Nanido / 8
                            .OwnerDraw = 1
                            .HitShape = 1

                        Case 47
                            .HP = 999
                            .HitType = 2
                            .x = 290
                            .y = 80 - 5
                            .DestPoint = 0
                        Case 48 '掃除機メインコントローラー
                            .DestPoint = 3
                            .x = 290
                            .y = 80 - 5
                            .Param1 = 0 '速度周期
                            .HP = 120 + Nanido * 4

                            .Shown = True '見せます
                            For L = 0 To 1
                                NewEn = CShort(Teki(47))
                                If NewEn <> -1 Then
                                    Tool.Enemy(NewEn).Link = k
                                    ' Param1 0 is the upper arm and 1 the lower.
                                    Tool.Enemy(NewEn).Param1 = L
                                End If
                            Next
                    End Select
                    ' Both values must be non-zero; a requested 0 on either axis leaves the type's
                    ' own position.
                    If EEX <> 0 And EEY <> 0 Then
                        .x = EEX : .y = EEY
                    End If

                    .Shown = True
                    ' MaxHP keeps the starting HP for ShowHP's bar.
                    .MaxHP = .HP
                    Teki = k
                    Exit For
                End If
            End With
        Next
    End Function


    '------------------------------------------------------------------
End Module
