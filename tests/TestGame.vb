' Starts the game the way Tool.Main does, short of its MainLoop, once for the whole test run, and
' clears what the game keeps beside the exe between tests.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestGame
    Private Started As Boolean

    Public ReadOnly Property ExeFolder As String
        Get
            Return IO.Path.GetDirectoryName(GetType(Tool).Assembly.Location)
        End Get
    End Property

    Public Sub Start()
        If Not Started Then
            For Each f In {"mwar.ini", "replay1.dat", "replay2.dat", "replay3.dat", "replay4.dat", "omake.txt"}
                IO.File.Delete(IO.Path.Combine(ExeFolder, f))
            Next
            Tool.PlayStage = 0
            Global.mwar.My.MyProject.Forms.Win.Show()
            Tool.timeBeginPeriod(1)
            Tool.Dainyu()
            Tool.InitGraphic()
            Tool.InitSound()
            Started = True
        End If
        Tool.ResetProc()
        Tool.Nan = 0
        Tool.Replay = New Tool.ReplayData(5) {}
    End Sub

    ' Runs MainLoop itself until Done holds, checked between frames by a WinForms timer that
    ' MainLoop's DoEvents serves: the tick hides Win, and MainLoop returns at its next pass. Inter
    ' 0 lets CustomTimer run the frames flat out, with the joystick off and the pointer on the
    ' window, whose focus InputProc needs (a bare X server gives it to the window under the
    ' pointer). Keys are X key names held through xdotool meanwhile, pressed afresh (button 1
    ' counts as up before the run). Gives up after Seconds.
    Public Sub RunMainLoop(ByVal Done As Func(Of Boolean), Optional ByVal Keys As String = "", Optional ByVal Seconds As Integer = 60)
        Dim W = Global.mwar.My.MyProject.Forms.Win
        Dim T As New System.Windows.Forms.Timer With {.Interval = 1}
        Dim Clock = Diagnostics.Stopwatch.StartNew()
        AddHandler T.Tick, Sub() If Done() OrElse Clock.Elapsed.TotalSeconds > Seconds Then W.Hide()
        Tool.Inter = 0 : GTools.CanJoy = 0 : Tool.NStop = False : Tool.KeyS = False
        W.Show()
        Xdo("mousemove --window " & W.Handle.ToString() & " 100 100")
        If Keys <> "" Then Xdo("keydown " & Keys)
        Try
            T.Start()
            MW.MainLoop()
        Finally
            T.Dispose()
            If Keys <> "" Then Xdo("keyup " & Keys)
            W.Show()
        End Try
    End Sub

    ' Holds Key for 0.15 s, as a person presses it, while MainLoop goes on.
    Public Sub Press(ByVal Key As String)
        Diagnostics.Process.Start("xdotool", "keydown " & Key & " sleep 0.15 keyup " & Key)
    End Sub

    Private Sub Xdo(ByVal Args As String)
        Diagnostics.Process.Start("xdotool", Args).WaitForExit()
    End Sub
End Module
