' Drives Scene.Ending frame by frame the way MainLoop does while ActionFlag is 6.
Public Class EndingTests
    ' One frame: FlagTim advances as CustomTimer does, last frame's keys become the previous ones,
    ' and the keys named (U D L R S C) are down. Ending runs only while ActionFlag is 6, as in
    ' MainLoop.
    Private Shared Sub Frame(Optional ByVal keys As String = "")
        Tool.FlagTim += 1
        Tool.PKU = Tool.KeyU : Tool.PKD = Tool.KeyD : Tool.PKL = Tool.KeyL
        Tool.PKR = Tool.KeyR : Tool.PKS = Tool.KeyS : Tool.PKC = Tool.KeyC
        Tool.KeyU = keys.Contains("U") : Tool.KeyD = keys.Contains("D") : Tool.KeyL = keys.Contains("L")
        Tool.KeyR = keys.Contains("R") : Tool.KeyS = keys.Contains("S") : Tool.KeyC = keys.Contains("C")
        If Tool.ActionFlag = 6 Then Scene.Ending()
    End Sub

    ' Each key is pressed for a frame and let go for a frame.
    Private Shared Sub Press(ByVal ParamArray keys() As String)
        For Each k In keys
            Frame(k) : Frame()
        Next
    End Sub

    ' A file beside the exe named as the game names it, with a backslash, so that it is the same
    ' file with or without MONO_IOMAP.
    Private Shared Function ExeFile(ByVal name As String) As String
        Return GTools.AddPath(TestGame.ExeFolder) & name
    End Function

    ' A run on difficulty nan as StageClear leaves it after the last stage: the score is Cont 1
    ' plus Damaged, the ratio dest of 200 enemies. The tables hold 1000000 down to 600000 and 60%
    ' down to 40%. The flying texts and the result pass, and button 1 leaves the result.
    Private Shared Sub FinishRun(ByVal score As Integer, ByVal dest As Integer, Optional ByVal nan As Integer = 0, Optional ByVal special As Boolean = False)
        TestGame.Start()
        Tool.Nan = nan : Tool.Cont = 1
        For i = 0 To 4
            Tool.HiScore(nan, i) = 1000000 - 100000 * i : Tool.HiScoreName(nan, i) = "OLD"
            Tool.DestRatio(nan, i) = 60 - 5 * i : Tool.DestRatioName(nan, i) = "OLD"
        Next
        For j = 1 To 6
            Tool.Destroyed(j) = 0 : Tool.Damaged(j) = 0 : Tool.AppEnemy(j) = 0 : Tool.DestEnemy(j) = 0
        Next
        Dim st = If(special, 6, 5)
        Tool.Damaged(st) = score - 1 : Tool.AppEnemy(st) = 200 : Tool.DestEnemy(st) = dest
        For j = 1 To 5
            Tool.Replay(j) = New Tool.ReplayData With {.Length = 3, .Difficulty = nan, .Seed = j, .KeySet = New Byte() {0, 16, 16, 1}}
        Next
        Tool.PS = If(special, 5, 0) : Tool.PlayStage = st + 1
        Tool.ActionFlag = 6 : Tool.FlagTim = 0
        For n = 1 To 440 + 151
            Frame()
        Next
        Press("S")
    End Sub

    <Fact>
    Public Sub AFinishedRunEntersItsNameSavesItsReplayAndReturnsToTheTitle()
        For Each f In {"replay1.dat", "omake.txt"}
            IO.File.Delete(ExeFile(f))
        Next
        FinishRun(2000000, 180)
        ' A, B, C, then Left three times from C wraps to END; Right turns the question to Yes.
        Press("S", "R", "S", "R", "S", "L", "L", "L", "S", "R", "S")

        Assert.Equal(0, Tool.ActionFlag)
        Assert.Equal(0, Tool.PlayStage)
        Assert.Equal("2000000", GTools.GetIni("Micro War", "HiScoreP00", ""))
        Assert.Equal("ABC", GTools.GetIni("Micro War", "HiScoreN00", ""))
        Assert.Equal("900", GTools.GetIni("Micro War", "DestRatioP00", ""))
        Assert.Equal("ABC", GTools.GetIni("Micro War", "DestRatioN00", ""))
        Assert.Equal("OLD", GTools.GetIni("Micro War", "HiScoreN01", ""))
        Assert.True(IO.File.Exists(ExeFile("omake.txt")))
        ' LoadReplayFile shows a message box when the file is missing.
        Assert.True(IO.File.Exists(ExeFile("replay1.dat")))
        Assert.Equal(1, Tool.LoadReplayFile(1))
        Assert.Equal(New Byte() {0, 16, 16, 1}, Tool.Replay(5).KeySet)
    End Sub

    ' The name is A, typed, then END (Left from A wraps to it); a run that ranks nowhere goes
    ' straight to the question, which the first press answers No.
    <Theory>
    <InlineData(2000000, 0)>
    <InlineData(850000, 2)>
    <InlineData(650000, 4)>
    <InlineData(600000, 5)>
    <InlineData(10, 5)>
    Public Sub AScoreTakesItsPlaceAndMovesTheLowerOnesDown(ByVal score As Integer, ByVal place As Integer)
        FinishRun(score, 0, 1)
        Press("S", "L", "S", "S")

        For i = 0 To 4
            Assert.Equal(If(i = place, score, 1000000 - 100000 * If(i < place, i, i - 1)), Tool.HiScore(1, i))
            Assert.Equal(If(i = place, "A", "OLD"), Tool.HiScoreName(1, i))
        Next
        Assert.Equal(0, Tool.ActionFlag)
    End Sub

    <Fact>
    Public Sub ARatioRanksOnItsOwn()
        FinishRun(10, 105, 2)
        Press("S", "L", "S", "S")

        Assert.Equal({60.0, 55.0, 52.5, 50.0, 45.0}, {Tool.DestRatio(2, 0), Tool.DestRatio(2, 1), Tool.DestRatio(2, 2), Tool.DestRatio(2, 3), Tool.DestRatio(2, 4)})
        Assert.Equal("A", Tool.DestRatioName(2, 2))
        Assert.Equal("525", GTools.GetIni("Micro War", "DestRatioP22", ""))
        Assert.Equal(600000, Tool.HiScore(2, 4))
        Assert.Equal("OLD", Tool.HiScoreName(2, 0))
    End Sub

    <Fact>
    Public Sub NoSavesNoReplay()
        IO.File.Delete(ExeFile("replay2.dat"))
        FinishRun(10, 0, 1)
        Press("S")

        Assert.Equal(0, Tool.ActionFlag)
        Assert.False(IO.File.Exists(ExeFile("replay2.dat")))
    End Sub

    <Fact>
    Public Sub TheSpecialStageCountsItsOwnStageAndSavesReplay4()
        IO.File.Delete(ExeFile("replay4.dat"))
        FinishRun(2000000, 150, 0, True)
        Press("S", "L", "S", "R", "S")

        Assert.Equal("A", Tool.HiScoreName(0, 0))
        Assert.True(IO.File.Exists(ExeFile("replay4.dat")))
        Assert.Equal(1, Tool.LoadReplayFile(4))
        Dim score As Integer, ratio As Single, name As String = ""
        Assert.True(Tool.LoadReplayHeader(4, score, ratio, name))
        Assert.Equal(75.0F, ratio)
    End Sub

    <Fact>
    Public Sub AnExistingBonusFileStaysAsItIs()
        IO.File.WriteAllBytes(ExeFile("omake.txt"), {1, 2, 3})
        FinishRun(10, 0)
        Press("S")

        Assert.Equal(0, Tool.ActionFlag)
        Assert.Equal(New Byte() {1, 2, 3}, IO.File.ReadAllBytes(ExeFile("omake.txt")))
    End Sub

    ' A run started from stage 3 (PS 2) saves the five stages' counters under its five slots.
    <Fact>
    Public Sub ARunStartedFromALaterStageSavesFiveStagesCounters()
        TestGame.Start()
        For j = 1 To 6
            Tool.Destroyed(j) = 10 * j : Tool.Damaged(j) = 20 * j : Tool.AppEnemy(j) = 30 * j : Tool.DestEnemy(j) = 40 * j
            If j <= 5 Then Tool.Replay(j) = New Tool.ReplayData With {.Length = 3, .Difficulty = 0, .Seed = j, .KeySet = New Byte() {0, 16, 16, 1}}
        Next
        Tool.PS = 2
        Tool.SaveReplayFile("ABC")
        For j = 1 To 6
            Tool.Destroyed(j) = 0 : Tool.Damaged(j) = 0 : Tool.AppEnemy(j) = 0 : Tool.DestEnemy(j) = 0
        Next

        Assert.Equal(1, Tool.LoadReplayFile(1))
        For j = 1 To 5
            Assert.Equal({10 * j, 20 * j, 30 * j, 40 * j}, {Tool.Destroyed(j), Tool.Damaged(j), Tool.AppEnemy(j), Tool.DestEnemy(j)})
        Next
        Assert.Equal(5, Tool.Replay(5).Seed)
    End Sub
End Class
