Public Class PlatformTests
    Private Const White As Integer = &HFFFFFF

    <Fact>
    Public Sub InitGraphicAndDrawTextLeaveTheirPixelsInTheBackBuffer()
        TestGame.Start()
        Assert.Equal(Tool.dc(3), Tool.TDc)
        Tool.BitBlt(Tool.TDc, 0, 0, 256, 183, 0, 0, 0, Tool.BlackNess)
        Tool.DrawText("A", 10, 20, False, 2, 2)
        Assert.Equal(White, Tool.GetPixel(Tool.TDc, 10, 20))
        Assert.Equal(White, Tool.GetPixel(Tool.TDc, 25, 35))
        Assert.Equal(0, Tool.GetPixel(Tool.TDc, 26, 20))
        Assert.Equal(0, Tool.GetPixel(Tool.TDc, 10, 36))
        ' The status panel's LIFE label was printed into the background sheet.
        Assert.Equal(White, Tool.GetPixel(Tool.dc(4), 615, 320))
    End Sub

    <Fact>
    Public Sub StageViewerTablePutsItsSecondRowBelowTheFirst()
        TestGame.Start()
        Tool.ActionFlag = 5
        Tool.PKD = False : Tool.KeyD = True
        Scene.EnemyViewer()
        Tool.PKD = True : Tool.KeyD = False : Tool.PKS = False : Tool.KeyS = True
        Scene.EnemyViewer()
        Tool.PKS = True : Tool.KeyS = False
        Scene.EnemyViewer()
        Assert.Equal(White, Tool.GetPixel(Tool.TDc, 72, 67))
        Assert.Equal(White, Tool.GetPixel(Tool.TDc, 72, 77))
        Tool.PKS = False : Tool.KeyS = True
        Scene.EnemyViewer()
        Tool.ActionFlag = 0
    End Sub

    <Fact>
    Public Sub IniSettingSurvivesANewRead()
        TestGame.Start()
        GTools.WriteIni("Micro War", "Wait", "33")
        Assert.Equal("33", GTools.GetIni("Micro War", "Wait", "17"))
        Assert.Equal("17", GTools.GetIni("Micro War", "NoSuchKey", "17"))
    End Sub

    <Fact>
    Public Sub MusicPlayerCallsAnswerFromTheTune()
        TestGame.Start()
        Stools.OpenMidi(1)
        Assert.Equal(8 * 4 * 480, Stools.MTGetLength())
        Assert.Equal(140, Stools.MTGetTempo())
        Assert.Equal(1, Stools.MTIsPlay())
        Threading.Thread.Sleep(300)
        Dim pos = Stools.MTGetPlayCount()
        Assert.InRange(pos, 1, 8 * 4 * 480 - 1)
        Stools.StopMidi()
        Assert.Equal(0, Stools.MTIsPlay())
    End Sub
End Class
