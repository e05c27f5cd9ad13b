''' <summary>
''' Checks that the built-in resources match what the game reads from them: image sizes, data blocks
''' by number, a stage table scaled on load, a file written from a resource, and replays read to
''' their stated lengths.
''' </summary>
Public Class ResourceTests
    <Fact>
    Public Sub ArtHasTheSizesTheCodeReads()
        Assert.Equal(New Drawing.Size(256, 168), Global.mwar.My.Resources.chara.Size)
        Assert.Equal(New Drawing.Size(256, 168), Global.mwar.My.Resources.charam.Size)
        Assert.Equal(New Drawing.Size(80, 48), Global.mwar.My.Resources.font.Size)
        Assert.Equal(New Drawing.Size(150, 75), Global.mwar.My.Resources.back.Size)
        For Each n In {11, 12, 13, 14, 15, 16, 21, 22, 23, 24, 25, 26, 31, 32, 33, 34, 35, 36, 37, 38, 41, 42, 43}
            Assert.NotNull(Tool.LoadMyResData(n))
        Next
    End Sub

    <Fact>
    Public Sub ReadStageScalesTheTableByDifficulty()
        TestGame.Start()
        ' The stage 1 data is read raw: an Int32 is skipped, then the enemy count, then the first
        ' entry's type, number, timing and delay as Int16s.
        Dim raw = New IO.BinaryReader(New IO.MemoryStream(Tool.LoadMyResData(11)))
        raw.ReadInt32()
        Dim last = raw.ReadInt16()
        Dim etype = raw.ReadInt16(), num = raw.ReadInt16(), timing = raw.ReadInt16(), delay = raw.ReadInt16()
        Tool.Nan = 2 : Tool.PlayStage = 1
        Tool.ReadStage()
        Assert.Equal(last, Tool.AEnemy)
        Assert.Equal(etype, Tool.PEnemy(0).EType)
        Assert.Equal(timing, Tool.PEnemy(0).Timing)
        ' At Nan 2, delay scales by 0.8 and number by 1.3, rounded by CShort: a delay of 100
        ' becomes 80 and a number of 10 becomes 13.
        Assert.Equal(CShort(delay * 0.8), Tool.PEnemy(0).Delay)
        Assert.Equal(CShort(num * 1.3), Tool.PEnemy(0).NumEnemy)
        Assert.Equal(4, Tool.Nanido)
    End Sub

    ' A file written from a resource over a longer one holds the resource's bytes alone.
    <Fact>
    Public Sub AFileMadeFromAResourceReplacesALongerOne()
        Dim f = IO.Path.Combine(TestGame.ExeFolder, "fromres.bin")
        ' New Byte(n + 99) holds n + 100 bytes, so the old file is longer than the resource.
        IO.File.WriteAllBytes(f, New Byte(Tool.LoadMyResData(11).Length + 99) {})
        GTools.MakeFileFromRes(11, f)
        Assert.Equal(Tool.LoadMyResData(11), IO.File.ReadAllBytes(f))
        IO.File.Delete(f)
    End Sub

    <Fact>
    Public Sub BuiltInReplaysReadToTheirLengths()
        TestGame.Start()
        Assert.Equal(1, Tool.LoadReplayRes(5))
        For j = 1 To 5
            Assert.True(Tool.Replay(j).Length >= 4000)
            ' UBound equals Length, so KeySet holds Length + 1 entries.
            Assert.Equal(Tool.Replay(j).Length, UBound(Tool.Replay(j).KeySet))
        Next
        Assert.Equal(1, Tool.LoadReplayRes(6))
        Assert.True(Tool.Replay(1).Length >= 4000)
    End Sub
End Class
