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
End Module
