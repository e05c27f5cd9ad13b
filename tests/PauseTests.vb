''' <summary>
''' Runs stage 1 through the real MainLoop and steps through phases from the per-frame check: wait
''' for Tim to reach 30, press F3, wait for NStop, sample Tim twice half a second apart, press F3
''' again, then wait for Tim to move on. The asserts need both samples equal.
''' </summary>
Public Class PauseTests
    ' A stage through MainLoop: one press of F3 pauses and the stage clock stands still until the
    ' next press resumes it.
    <Fact>
    Public Sub F3PausesAndTheNextPressResumes()
        TestGame.Start()
        Tool.PlayStage = 1 : Tool.ReadStage()
        Dim Phase = 0, PausedAt = -1, HeldAt = -1, Resumed = False
        Dim Clock = Diagnostics.Stopwatch.StartNew()
        TestGame.RunMainLoop(Function()
                                 Select Case Phase
                                     Case 0
                                         If Tool.Tim >= 30 Then TestGame.Press("F3") : Clock.Restart() : Phase = 1
                                     Case 1
                                         ' The second after the press covers the key's 0.15 s
                                         ' hold, because Press does not wait for xdotool to
                                         ' finish.
                                         If Tool.NStop And Clock.Elapsed.TotalSeconds > 1 Then
                                             PausedAt = Tool.Tim : Clock.Restart() : Phase = 2
                                         End If
                                     Case 2
                                         If Clock.Elapsed.TotalSeconds > 0.5 Then
                                             HeldAt = Tool.Tim : TestGame.Press("F3") : Phase = 3
                                         End If
                                     Case 3
                                         Resumed = Not Tool.NStop And Tool.Tim > HeldAt
                                 End Select
                                 Return Resumed
                             End Function, Seconds:=20)
        ' PausedAt stays -1 unless phase 1 saw NStop set.
        Assert.True(PausedAt > 0, "paused")
        Assert.Equal(PausedAt, HeldAt)
        Assert.True(Resumed, "resumed")
    End Sub
End Class
