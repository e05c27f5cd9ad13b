''' <summary>
''' Checks the drawing, settings and music calls the game relies on, reading results back from the
''' back buffer TDc, the ini file and the music player; each test begins with TestGame.Start.
''' </summary>
Public Class PlatformTests
    Private Const White As Integer = &HFFFFFF

    <Fact>
    Public Sub InitGraphicAndDrawTextLeaveTheirPixelsInTheBackBuffer()
        TestGame.Start()
        Assert.Equal(Tool.dc(3), Tool.TDc)
        ' Blacking the 256 by 183 area first means every white pixel read below was left by
        ' DrawText.
        Tool.BitBlt(Tool.TDc, 0, 0, 256, 183, 0, 0, 0, Tool.BlackNess)
        Tool.DrawText("A", 10, 20, False, 2, 2)
        Assert.Equal(White, Tool.GetPixel(Tool.TDc, 10, 20))
        ' White at (10,20) and (25,35), with black at x 26 and at y 36, keep the drawn letter
        ' within 16 by 16 pixels from its origin.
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
        ' A call sees a key as newly pressed when its current state is down and its previous state
        ' is up, so both states are set by hand between calls.
        Tool.PKD = False : Tool.KeyD = True
        Scene.EnemyViewer()
        Tool.PKD = True : Tool.KeyD = False : Tool.PKS = False : Tool.KeyS = True
        Scene.EnemyViewer()
        Tool.PKS = True : Tool.KeyS = False
        Scene.EnemyViewer()
        ' The two checks, ten rows apart at x 72, place the second row below the first.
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
        ' After 300 ms the play count must have moved past 0 but not reached the tune's length of
        ' 15360.
        Assert.InRange(pos, 1, 8 * 4 * 480 - 1)
        Stools.StopMidi()
        Assert.Equal(0, Stools.MTIsPlay())
    End Sub

    ' A tune with note 60 sounding on MIDI channel 10 (index 9): with the notes shown (the cursor
    ' down three lines to NOTE, button 1), its dot is on row 9, at x 120 and y 168.
    <Fact>
    Public Sub MusicPlayerShowsChannel10sNotesOnRow9()
        TestGame.Start()
        Dim Tune As Byte() = {&H4D, &H54, &H68, &H64, 0, 0, 0, 6, 0, 0, 0, 1, 1, &HE0,
                              &H4D, &H54, &H72, &H6B, 0, 0, 0, 13,
                              0, &H99, 60, 100, &H9E, 0, &H89, 60, 0, 0, &HFF, &H2F, 0}
        Tool.KeyU = False : Tool.KeyL = False : Tool.KeyR = False : Tool.KeyC = False
        Tool.PKU = False : Tool.PKL = False : Tool.PKR = False : Tool.PKC = False
        For Each k In {"D", "", "D", "", "D", "", "S", ""}
            ' The previous state is copied before the new one is set, so each D or S counts as one
            ' fresh press and each empty entry lets the key go.
            Tool.PKD = Tool.KeyD : Tool.PKS = Tool.KeyS
            Tool.KeyD = k = "D" : Tool.KeyS = k = "S"
            Scene.MusicPlayer()
        Next
        ' The tune is loaded and started only after the key presses have turned the notes on.
        Stools.MTReadBytes(Tune(0))
        Stools.MTPlay()
        Scene.MusicPlayer()
        Stools.StopMidi()

        Assert.Equal(White, Tool.GetPixel(Tool.TDc, 120, 168))
        Assert.Equal(0, Tool.GetPixel(Tool.TDc, 120, 166))
    End Sub
End Class
