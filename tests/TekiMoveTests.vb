Public Class TekiMoveTests
    ' Stage 1 from its start through MainLoop, button 1 held: enemies come and move, fire at the
    ' ship, leave the screen or die.
    <Fact>
    Public Sub StagePlaysThroughMainLoop()
        TestGame.Start()
        Tool.PlayStage = 1 : Tool.ReadStage()
        Dim Was(60) As Tool.ShownEnemy, Moved = False, Aimed = 0
        TestGame.RunMainLoop(Function()
                                 For k = 0 To 60
                                     Dim E = Tool.Enemy(k)
                                     If E.Shown And Was(k).Shown And E.EType = Was(k).EType And E.x <> Was(k).x Then Moved = True
                                     Was(k) = E
                                 Next
                                 ' A bullet still right of the ship flies along a line that passes within 2 pixels of it.
                                 For Each T In Tool.ETama
                                     If T.Shown And T.x > Tool.MX + 20 And T.Param1 < 0 Then
                                         If Math.Abs((Tool.MX - T.x) * T.Param2 - (Tool.MY_Renamed - T.y) * T.Param1) < 2 * Math.Sqrt(T.Param1 ^ 2 + T.Param2 ^ 2) Then Aimed += 1
                                     End If
                                 Next
                                 Return Tool.Tim >= 1800
                             End Function, "space")
        Assert.True(Tool.Tim >= 1800, "stage ran")
        Assert.True(Moved, "moved")
        Assert.True(Aimed > 0, "aimed")
        ' Every enemy spawned so far was killed (each counts 1 in DestEnemy), is still there, or left.
        Dim Spawned = 0
        For Each P In Tool.PEnemy
            Spawned += P.NowEnemy
        Next
        Assert.True(Spawned - Tool.DestEnemy(1) - Tool.Enemy.Count(Function(E) E.Shown And E.EType < 42) > 0, "left")
        Assert.True(Tool.DestEnemy(1) > 0, "killed")
    End Sub

    ' The last boss through MainLoop: its entrance holds the stage clock, plays the last-boss tune
    ' and takes no shots until it is in place; Death's first call starts the self-destruct, which
    ' runs to the boss's end, and the stage clears.
    <Fact>
    Public Sub BossEntersFightsAndSelfDestructsToTheClear()
        TestGame.Start()
        Tool.PlayStage = 5 : Tool.ReadStage()
        For i = 0 To Tool.AEnemy - 1
            Tool.PEnemy(i).NowEnemy = Tool.PEnemy(i).NumEnemy
        Next
        Tool.Tim = Tool.PEnemy(Tool.AEnemy).Timing * 60 - 1
        Dim B = -1, Shielded = True
        TestGame.RunMainLoop(Function()
                                 B = Array.FindIndex(Tool.Enemy, Function(E) E.Shown And E.EType = 35)
                                 If B < 0 Then Return False
                                 If Tool.Enemy(B).Frame < 300 And Tool.Enemy(B).HitType <> 2 Then Shielded = False
                                 Return Tool.Enemy(B).Frame > 330
                             End Function)
        Assert.Equal(Tool.PEnemy(Tool.AEnemy).Timing * 60, Tool.Tim)
        Assert.True(Shielded, "shielded")
        Assert.Equal(0, Tool.Enemy(B).HitType)
        Assert.Equal(7, Tool.PreIndex)

        MW.Death(B)
        Dim Burning = False
        TestGame.RunMainLoop(Function()
                                 If Tool.Enemy(B).EType = 35 And Tool.Enemy(B).ActionFlag = -1 And Slots(42).Count > 0 Then Burning = True
                                 Return Tool.ActionFlag = 2
                             End Function)
        Assert.Equal(2, Tool.ActionFlag)
        Assert.True(Burning, "explosions while burning")
        Assert.True(Tool.Des >= 500, "score " & Tool.Des)
    End Sub

    ' The snake's sixteen segments hang on their chain and go when the boss starts to
    ' self-destruct; the vacuum's arms go when it dies at once, as it has no self-destruct.
    <Fact>
    Public Sub ChildrenFollowTheirParentAndGoWithIt()
        TestGame.Start()
        Tool.PlayStage = 4 : Tool.ReadStage()
        Dim B = MW.Teki(34)
        For F = 1 To 400 : MW.TekiMove() : Next
        Dim Parts = Slots(24)
        Assert.Equal(16, Parts.Count)
        For Each k In Parts
            Dim E = Tool.Enemy(k), P = Tool.Enemy(CInt(E.Param5))
            Assert.InRange(Math.Sqrt((E.x - P.x) ^ 2 + (E.y - P.y) ^ 2), 0, 12.01)
        Next
        MW.Death(B)
        MW.TekiMove()
        Assert.Empty(Slots(24))

        B = MW.Teki(48)
        For F = 1 To 10 : MW.TekiMove() : Next
        Assert.Equal(2, Slots(47).Count)
        MW.Death(B)
        MW.TekiMove()
        Assert.Empty(Slots(47))
    End Sub

    ' A replay recorded through KeyBufferProc in live play, started from the title, and played back
    ' from its seed the way the attract demo plays one (which ends after the recording's last
    ' frame) gives the same score.
    <Fact>
    Public Sub ReplayPlaysBackTheSameScore()
        TestGame.Start()
        TestGame.RunMainLoop(Function() Tool.PlayStage = 1 AndAlso Tool.FlagTim >= 1500, "space")
        Assert.Equal(0, Tool.ActionFlag)
        Assert.Equal(Tool.FlagTim, Tool.Replay(1).Length)
        Dim Score = Tool.Des, Life = Tool.HP
        Assert.True(Score > 0)

        Tool.ReplayMode = 2 : Tool.PlayStage = 1 : Tool.ReadStage()
        TestGame.RunMainLoop(Function() Tool.PlayStage = 0)
        Assert.Equal(Score, Tool.Des)
        Assert.Equal(Life, Tool.HP)
    End Sub

    ' The split enemy (type 46) hurts the ship that touches its upper half with none of the ship's
    ' shots in flight.
    <Fact>
    Public Sub TouchingTheSplitEnemyHurtsTheShip()
        TestGame.Start()
        Tool.PlayStage = 5 : Tool.ReadStage()
        Dim k = MW.Teki(46)
        Tool.Enemy(k).x = Tool.MX : Tool.Enemy(k).y = Tool.MY_Renamed + 4
        MW.CheckCrash()
        Assert.True(Tool.HP < 20, "HP " & Tool.HP)
    End Sub

    ' The split enemy's lower half is masked by the lower rows of its mask: with those rows white,
    ' the lower half inverts the white under it, while the upper half paints white.
    <Fact>
    Public Sub TheSplitEnemysLowerHalfTakesItsOwnMaskRows()
        TestGame.Start()
        Tool.PlayStage = 5 : Tool.ReadStage()
        Dim k = MW.Teki(46)
        Tool.Enemy(k).x = 100 : Tool.Enemy(k).y = 80 : Tool.Enemy(k).Param2 = Tool.Enemy(k).Param1
        Tool.BitBlt(Tool.TDc, 0, 0, 256, 183, 0, 0, 0, Tool.WhiteNess)
        Tool.BitBlt(Tool.dc(1), Tool.EX(46), Tool.EY(46) + 8, 16, 8, 0, 0, 0, Tool.WhiteNess)
        MW.DrawEnemy()
        Tool.BitBlt(Tool.dc(1), Tool.EX(46), Tool.EY(46) + 8, 16, 8, 0, 0, 0, Tool.BlackNess)
        Assert.Equal(&HFFFFFF, Tool.GetPixel(Tool.TDc, 100, 76))
        Assert.Equal(0, Tool.GetPixel(Tool.TDc, 100, 84))
    End Sub

    Private Function Slots(ByVal EType As Integer) As Collections.Generic.List(Of Integer)
        Slots = New Collections.Generic.List(Of Integer)
        For k = 0 To 60
            If Tool.Enemy(k).Shown And Tool.Enemy(k).EType = EType Then Slots.Add(k)
        Next
    End Function
End Class
