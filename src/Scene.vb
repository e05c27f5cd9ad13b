' Draws and handles input for the screens outside play, one frame per call: the version screen,
' the ending sequence with its result, name entry and replay save, a music player, and a viewer
' for enemy sprites and stage spawn tables. Each screen Sub draws over DrawTitle's backdrop, acts
' on a key only on the frame it goes down by testing a Key flag together with its previous-frame
' PK flag, and presents the frame with RefreshWindow(1). The module-level fields keep each
' screen's cursor and step between frames. Leaving a screen sets ActionFlag and FlagTim to 0.
' DrawEndingString is the shared helper that animates Ending's text.
Option Explicit On
Module Scene
    Private MIDPlayWhatIs As Integer
    ''' <summary>
    ''' Music player state: MIDPlayTempo is a percentage held between 50 and 200, MIDPlayKey a
    ''' transpose held between -12 and 12, MIDPlayVisible shows the note display, MIDPlayDir is the
    ''' last folder a file was picked from, and MIDPlayName is the name shown after PLAYING.
    ''' </summary>
    Private MIDPlayTempo As Integer
    Private MIDPlayKey As Integer
    Private MIDPlayCount As Integer
    Private MIDPlayBase As Integer
    Private MIDPlayLength As Integer
    Private MIDPlayVisible As Boolean
    Private MIDPlayDir As String
    Private MIDPlayName As String
    ''' <summary>
    ''' Holds each line of text that Ending draws. In step 3 it holds the summary of the replay
    ''' already saved, and stays empty when there is none.
    ''' </summary>
    Private AMessage As String
    ''' <summary>
    ''' ACursor is the music player row, 0 to 4. BCursor is the chosen tune, 0 to 8, where 8 means
    ''' another MIDI file.
    ''' </summary>
    Private ACursor As Integer
    Private BCursor As Integer
    Private AFlag As Integer
    ''' <summary>
    ''' APos is the enemy id (0 to 48) in the enemy viewer and the first visible row in the stage
    ''' viewer. BPos and BStage are the ranks Ending finds.
    ''' </summary>
    Private APos As Integer
    Private BPos As Integer
    ''' <summary>
    ''' Step of EnemyViewer: 0 the menu, 1 the enemy viewer, 2 the stage viewer.
    ''' </summary>
    Private AStage As Integer
    Private BStage As Integer
    ''' <summary>
    ''' Spawn table of the stage chosen in the stage viewer, with indexes 0 to AEnemyNum.
    ''' </summary>
    Private AData() As EnemyData
    Private Enemy1 As Integer
    Private Enemy2 As Integer
    Private AEnemyNum As Short


    ''' <summary>
    ''' Replay save choice in Ending step 3; True is YES.
    ''' </summary>
    Private YesOrNo As Boolean
    Private AKeyBoard As Integer
    Private APosKey As Integer
    Private KeyBoardKey As String
    ''' <summary>
    ''' Menu row in EnemyViewer, 0 to 6. After a stage is picked it stays 1 to 5 and is shown as the
    ''' stage number.
    ''' </summary>
    Private ACount As Integer

    Private AForCount As Single


    Private _MIDIEno As String

    ''' <summary>
    ''' Draws WText one character at a time, each sliding in from the right and later out to the
    ''' left on a curve timed by FlagTim. Character i comes to rest at StopTim + i*5 and starts
    ''' leaving at StartTim + i*5; its offset is the square of the frames from that time, divided by
    ''' 4. For example, 10 frames before arrival it is 100/4 = 25 px right of its place.
    ''' </summary>
    Sub DrawEndingString(ByRef WText As String, ByVal x As Single, ByVal y As Single, ByVal Times As Integer, ByVal StopTim As Integer, ByVal StartTim As Integer, Optional ByVal Xcalc As Boolean = True)
        Dim i, c As Integer
        Dim wx As Single
        Dim mm As String

        ' Centres the text on the 256-pixel width, each character being 8*Times wide:
        ' "CONGRATULATIONS!" at Times 2 is 16*16 = 256 px wide, so x becomes 0.
        If Xcalc Then
            x = (256 - Len(WText) * 8 * Times) / 2
        End If

        ' While the first character is still arriving, the whole string is skipped if it is past
        ' the right edge or more than 30 frames out. At 30 frames the offset is already 900/4 =
        ' 225 px.
        If FlagTim < StopTim Then
            wx = x + Math.Pow(StopTim - FlagTim, 2) / 4
            If wx > 256 Or StopTim - FlagTim > 30 Then Exit Sub
        End If

        ' Once the last character (index c) has been leaving for over 30 frames, or has passed x =
        ' -8, every character has gone and nothing is drawn.
        c = Len(WText) - 1
        If FlagTim > StartTim + c * 5 Then
            wx = x + 8 * Times * c - Math.Pow(FlagTim - (StartTim + c * 5), 2) / 4
            If wx < -8 Or FlagTim - (StartTim + c * 5) > 30 Then Exit Sub
        End If

        ' Arrival is tested before departure, so a character whose arrive and leave windows
        ' overlap is still drawn as arriving.
        For i = 0 To c
            If FlagTim < StopTim + i * 5 Then
                wx = x + 8 * Times * i + Math.Pow(StopTim + i * 5 - FlagTim, 2) / 4
            ElseIf FlagTim > StartTim + i * 5 Then
                wx = x + 8 * Times * i - Math.Pow(FlagTim - (StartTim + i * 5), 2) / 4
            Else
                wx = x + 8 * Times * i
            End If
            mm = Mid(WText, i + 1, 1)
            DrawText(mm, wx, y, True, Times, Times, 10)
        Next

    End Sub

    ''' <summary>
    ''' Shows the title and version each frame, blinks PUSH BUTTON1, and lets the direction keys
    ''' move DebugLevel. The new value is passed through Cover with the bounds 0 and MaxDebugLevel.
    ''' </summary>
    Sub VersionInfo()

        Dim s As String
        DrawTitle()
        s = "MICRO MONOCHROME SHOOTING"
        DrawText(s, 28, 20, True, 1, 1, 10)
        s = "- MICRO WAR -"
        DrawText(s, 24, 32, True, 2, 2, 10)
        s = "VER 1.2"
        DrawText(s, 130, 52, True, 1, 1, 10)

        If MaxDebugLevel > 0 Then
            s = "DEBUG LEVEL - " & DebugLevel & "-" & MaxDebugLevel
            DrawText(s, 50, 110, True, 1, 1, 10)
        End If

        ' \ binds tighter than Mod, so this is (FlagTim \ 10) Mod 2: the prompt is shown for 10
        ' frames and hidden for the next 10.
        If FlagTim \ 10 Mod 2 = 0 Then
            s = "PUSH BUTTON1"
            DrawText(s, 32, 135, True, 2, 2, 10)
        End If

        RefreshWindow(1)
        ' = binds tighter than And, so each test is KeyU And (PKU = False), which is true only on
        ' the frame the key goes down. Up and Right raise the level; Down and Left lower it.
        If (KeyU And PKU = False) Or (KeyR And PKR = False) Then
            DebugLevel += 1
            DebugLevel = Cover(DebugLevel, 0, MaxDebugLevel)
            ' The level is saved on every change.
            WriteIni("Micro War", "DebugLevel", CStr(DebugLevel))
        ElseIf (KeyD And PKD = False) Or (KeyL And PKL = False) Then
            DebugLevel -= 1
            DebugLevel = Cover(DebugLevel, 0, MaxDebugLevel)
            WriteIni("Micro War", "DebugLevel", CStr(DebugLevel))
        End If

        ' The button is read without its PKS flag, so holding it is enough to leave.
        If KeyS Then
            ActionFlag = 0
            FlagTim = 0
            Exit Sub
        End If


    End Sub


    ''' <summary>
    ''' Runs every frame while ActionFlag is 6. AFlag steps through the ending: 0 the flying texts,
    ''' 1 the result, 2 the name entry, taken only when the run ranks, 3 the question whether to
    ''' save the replay, which leaves for the title. FlagTim restarts at 0 on each step.
    ''' </summary>
    Sub Ending()
        Dim i As Integer
        Dim Score As Integer
        Dim Ratio As Double
        Dim s As String
        Dim SScore As Integer
        Dim SRatio As Single
        Dim SName As String = ""
        Dim KeyChars As String

        ' The score as DrawMisc counts it, Cont plus Destroyed and Damaged, and the ratio as
        ' StageClear counts it, over every stage before PlayStage, which StageClear has moved past
        ' the last stage played. Enemy1 counts the enemies that appeared and Enemy2 those
        ' destroyed; an empty count is treated as 1, so 150 of 200 gives 75.
        Score = Cont : Enemy1 = 0 : Enemy2 = 0
        For i = 0 To PlayStage - 1
            Score = Score + Destroyed(i) + Damaged(i)
            Enemy1 = Enemy1 + AppEnemy(i)
            Enemy2 = Enemy2 + DestEnemy(i)
        Next
        Ratio = 100 * Enemy2 / IIf(Enemy1 = 0, 1, Enemy1)

        ' The ending comes with a stage's or the boss's tune in PreIndex, and OpenMidi(8) makes it
        ' 8 until the title (or File > back to the title) clears it, so the tune starts and the
        ' places are found once per ending. BPos and BStage are the places the run takes in HiScore
        ' and DestRatio for Nan, 5 when out of the five; a tie goes below the entry already there.
        If PreIndex <> 8 Then
            OpenMidi(8)
            AFlag = 0
            BPos = 5 : BStage = 5
            ' Scanning from 4 down to 0 leaves the smallest index the run strictly beats. With
            ' scores 900, 800, 700, 600, 500, a score of 750 beats indexes 4, 3 and 2, so BPos
            ' ends at 2.
            For i = 4 To 0 Step -1
                If Score > HiScore(Nan, i) Then BPos = i
                If Ratio > DestRatio(Nan, i) Then BStage = i
            Next
            KeyBoardKey = "" : APosKey = 0 : AKeyBoard = 0 : YesOrNo = False
        End If

        DrawTitle()

        Select Case AFlag
            Case 0
                ' Each line holds until 300, and the last character of the longest leaves by 430.
                AMessage = "CONGRATULATIONS!"
                DrawEndingString(AMessage, 0, 40, 2, 20, 300)
                ' PS equal to 5 marks the special stage.
                AMessage = IIf(PS = 5, "SPECIAL STAGE CLEAR", "ALL STAGES CLEAR")
                DrawEndingString(AMessage, 0, 80, 1, 80, 300)
                AMessage = "THANK YOU FOR PLAYING"
                DrawEndingString(AMessage, 0, 110, 1, 140, 300)
                ' 440 leaves ten frames after the last character has gone.
                If FlagTim >= 440 Then
                    AFlag = 1 : FlagTim = 0
                End If

            Case 1
                ' A StartTim equal to FlagTim keeps the text from leaving.
                AMessage = "- RESULT -"
                DrawEndingString(AMessage, 0, 15, 2, 10, FlagTim)
                ' Nan 0, 1 and 2 choose NORMAL, HARD and EXPERT.
                AMessage = Choose(Nan + 1, "- NORMAL -", "- HARD -", "- EXPERT -")
                DrawEndingString(AMessage, 0, 40, 2, 30, FlagTim)
                ' Right-aligns the score in seven columns: 1234 becomes three spaces followed by
                ' 1234.
                AMessage = "SCORE " & Right("      " & Score, 7)
                DrawEndingString(AMessage, 0, 75, 2, 50, FlagTim)
                ' The format keeps at least two whole digits and one decimal: 75 shows as 75.0%
                ' and 100 as 100.0%.
                AMessage = "RATIO " & String.Format("{0:00.0}%", Ratio)
                DrawEndingString(AMessage, 0, 100, 2, 70, FlagTim)

                ' Input waits 150 frames, so the four lines (the last arriving from frame 70) have
                ' settled first.
                If FlagTim > 150 Then
                    If FlagTim \ 10 Mod 2 = 0 Then
                        DrawText("PUSH BUTTON1", 80, 150, True, 1, 1, 10)
                    End If
                    If KeyS And PKS = False Then
                        ' Name entry is skipped when the run places on neither list.
                        If BPos < 5 Or BStage < 5 Then AFlag = 2 Else AFlag = 3
                        FlagTim = 0
                    End If
                End If

            Case 2
                ' Keys 0 to 37 are letters and marks, 38 is DEL and 39 END, ten to a row.
                ' AKeyBoard is the key under the cursor, APosKey the place of the next letter in
                ' KeyBoardKey.
                KeyChars = "ABCDEFGHIJKLMNOPQRSTUVWXYZ.-!?+*=#/():"
                ' Left and Right move one key, Up and Down a row of ten. The 40 keys wrap, so Up
                ' from key 5 gives -5, which becomes 35.
                If KeyL And PKL = False Then AKeyBoard -= 1 : PlayResSound(Kin)
                If KeyR And PKR = False Then AKeyBoard += 1 : PlayResSound(Kin)
                If KeyU And PKU = False Then AKeyBoard -= 10 : PlayResSound(Kin)
                If KeyD And PKD = False Then AKeyBoard += 10 : PlayResSound(Kin)
                If AKeyBoard < 0 Then AKeyBoard += 40
                If AKeyBoard > 39 Then AKeyBoard -= 40

                If KeyS And PKS = False Then
                    ' Only three letters are taken; further letters are ignored until DEL or
                    ' Button2 removes one.
                    If AKeyBoard < 38 And APosKey < 3 Then
                        ' Mid is 1-based, hence AKeyBoard + 1.
                        KeyBoardKey = KeyBoardKey & Mid(KeyChars, AKeyBoard + 1, 1)
                        APosKey += 1
                    ElseIf AKeyBoard = 38 And APosKey > 0 Then
                        APosKey -= 1
                        KeyBoardKey = Left(KeyBoardKey, APosKey)
                    ElseIf AKeyBoard = 39 Then
                        If KeyBoardKey = "" Then KeyBoardKey = "---"
                        ' The entry takes its place and the lower ones move down; the fifth
                        ' falls out.
                        If BPos < 5 Then
                            ' Shifting from the bottom up copies each entry before it is
                            ' overwritten. With BPos 2, slot 4 takes 3, then 3 takes 2, and slot 2
                            ' gets the new entry.
                            For i = 4 To BPos + 1 Step -1
                                HiScore(Nan, i) = HiScore(Nan, i - 1)
                                HiScoreName(Nan, i) = HiScoreName(Nan, i - 1)
                            Next
                            HiScore(Nan, BPos) = Score
                            HiScoreName(Nan, BPos) = KeyBoardKey
                        End If
                        If BStage < 5 Then
                            For i = 4 To BStage + 1 Step -1
                                DestRatio(Nan, i) = DestRatio(Nan, i - 1)
                                DestRatioName(Nan, i) = DestRatioName(Nan, i - 1)
                            Next
                            DestRatio(Nan, BStage) = Ratio
                            DestRatioName(Nan, BStage) = KeyBoardKey
                        End If
                        ' Written under the keys Win_Load reads, the ratio in tenths.
                        For i = 0 To 4
                            WriteIni("Micro War", "HiScoreP" & Nan & i, CStr(HiScore(Nan, i)))
                            WriteIni("Micro War", "HiScoreN" & Nan & i, HiScoreName(Nan, i))
                            WriteIni("Micro War", "DestRatioP" & Nan & i, CStr(CInt(DestRatio(Nan, i) * 10)))
                            WriteIni("Micro War", "DestRatioN" & Nan & i, DestRatioName(Nan, i))
                        Next
                        AFlag = 3 : FlagTim = 0
                    End If
                ElseIf KeyC And PKC = False And APosKey > 0 Then
                    APosKey -= 1
                    KeyBoardKey = Left(KeyBoardKey, APosKey)
                End If

                AMessage = "ENTER YOUR NAME"
                DrawEndingString(AMessage, 0, 8, 2, 10, FlagTim)
                s = "SCORE " & Score & String.Format("  RATIO {0:00.0}%", Ratio)
                DrawText(s, (256 - Len(s) * 8) / 2, 32, True, 1, 1, 10)
                ' Math.Min holds this argument at 10 from frame 10 on.
                DrawWindow(128, 104, 124, 44, 10, Math.Min(FlagTim, 10), 100, 1)
                ' The slot for the next letter blinks.
                For i = 0 To 2
                    ' Letters already entered are drawn. The slot at APosKey blinks a dash, and
                    ' the slots after it always show one.
                    If i < APosKey Then
                        DrawText(Mid(KeyBoardKey, i + 1, 1), 104 + i * 16, 66, True, 2, 2, 10)
                    ElseIf i > APosKey Or FlagTim \ 10 Mod 2 = 0 Then
                        DrawText("-", 104 + i * 16, 66, True, 2, 2, 10)
                    End If
                Next
                ' Each key sits at column key Mod 10 with a 24 px pitch and row key \ 10 with a 14
                ' px pitch. DEL and END start 8 px further left because they are three characters
                ' wide; for example, key 38 is at column 8, row 3, so x = 200 and y = 132.
                For AForCount = 0 To 39
                    If AForCount < 38 Then
                        DrawText(Mid(KeyChars, AForCount + 1, 1), 16 + (AForCount Mod 10) * 24, 90 + (AForCount \ 10) * 14, True, 1, 1, 10)
                    Else
                        DrawText(IIf(AForCount = 38, "DEL", "END"), 8 + (AForCount Mod 10) * 24, 90 + (AForCount \ 10) * 14, True, 1, 1, 10)
                    End If
                Next
                SetBrush(0)
                ' The frame around the current key uses the same grid, spanning 28 px across and
                ' 14 px down from 6 px left of the column start.
                Rectangle(TDc, 6 + (AKeyBoard Mod 10) * 24, 87 + (AKeyBoard \ 10) * 14, 34 + (AKeyBoard Mod 10) * 24, 101 + (AKeyBoard \ 10) * 14)

            Case 3
                ' The replay already saved for this difficulty, or replay4.dat for the special
                ' stage, is read once; AMessage stays empty when there is none.
                If FlagTim <= 1 Then
                    AMessage = ""
                    ' Replay file 4 belongs to the special stage; files 1 to 3 match Nan 0 to 2.
                    If PS = 5 Then i = 4 Else i = Nan + 1
                    If Dir(AddPath(My.Application.Info.DirectoryPath) & "replay" & CStr(i) & ".dat") <> "" Then
                        If LoadReplayHeader(i, SScore, SRatio, SName) Then
                            AMessage = SName & " " & Right("      " & SScore, 7) & String.Format(" {0:00.0}%", SRatio)
                        End If
                    End If
                End If

                If (KeyL And PKL = False) Or (KeyR And PKR = False) Then
                    YesOrNo = Not YesOrNo
                    PlayResSound(Kin)
                End If

                s = "SAVE REPLAY?"
                DrawEndingString(s, 0, 30, 2, 10, FlagTim)
                If AMessage <> "" Then
                    DrawText("SAVED - " & AMessage, 28, 60, True, 1, 1, 10)
                End If
                DrawWindow(128, 105, 80, 16, 10, Math.Min(FlagTim, 10), 100, 1)
                DrawText("YES", 76, 98, True, 2, 2, 10)
                DrawText("NO", 156, 98, True, 2, 2, 10)
                ' The cursor sits 20 px left of YES (76) or NO (156), drawn as an AND mask
                ' followed by an OR.
                i = IIf(YesOrNo, 56, 136)
                BitBlt(TDc, i, 102, 16, 8, dc(1), 0, 0, SrcAnd)
                BitBlt(TDc, i, 102, 16, 8, dc(0), 0, 0, SrcPaint)

                If KeyS And PKS = False Then
                    ' When step 2 was skipped, KeyBoardKey is still empty, so the replay is saved
                    ' under "---".
                    If YesOrNo Then SaveReplayFile(IIf(KeyBoardKey = "", "---", KeyBoardKey))
                    CreateOmakeFile()
                    ResetProc()
                End If
        End Select

        RefreshWindow(1)
    End Sub


    ''' <summary>
    ''' Writes omake.txt beside the executable, only when it is not there yet. Resource 43 is
    ''' loaded, every byte is inverted with Xor &amp;HFF, and the result is written as binary. Any
    ''' error jumps to the handler, which closes the file, so Ending goes on without the file.
    ''' </summary>
    Sub CreateOmakeFile()

        Dim omakebuf() As Byte, i As Integer, [of] As String
        On Error GoTo omakeerror
        [of] = AddPath(My.Application.Info.DirectoryPath) & "omake.txt"

        If Dir([of]) <> "" Then Exit Sub

        omakebuf = LoadMyResData(43)
        For i = 0 To UBound(omakebuf)
            omakebuf(i) = omakebuf(i) Xor &HFF
        Next

        FileOpen(1, [of], OpenMode.Binary)
        FilePut(1, omakebuf)
        ' FileClose with no arguments closes every file opened with FileOpen, including number 1.
        FileClose()
        Exit Sub
omakeerror:
        FileClose()
    End Sub

    ''' <summary>
    ''' Music player screen. Button1 on each row plays, raises the tempo by 5, raises the key by 1,
    ''' toggles the note display, or exits. Button2 stops, lowers the tempo by 5, lowers the key by
    ''' 1, or toggles. Right and Left repeat while held on the tempo and key rows but act once per
    ''' press on the tune and note rows.
    ''' </summary>
    Sub MusicPlayer()
        Dim i, j, k As Integer
        Dim mstr As String
        Dim mda As STPlayInfo
        Dim mdab() As Boolean
        ' One flag for each MIDI note number, 0 to 127, filled per channel by MTGetNoteBool.
        ReDim mdab(127)

        mda.Initialize()

        DrawTitle()

        If KeyU And PKU = False Then
            ACursor -= 1
        End If
        If KeyD And PKD = False Then
            ACursor += 1
        End If
        ' Five rows wrap: tune, tempo, key, note and exit.
        If ACursor < 0 Then ACursor = 4
        If ACursor > 4 Then ACursor = 0

        If KeyS And PKS = False Then
            Select Case ACursor
                Case 0
                    ' Starting a tune resets the shown tempo to 100 and the key to 0.
                    MIDPlayTempo = 100
                    MIDPlayKey = 0
                    If BCursor <> 8 Then
                        StopMidi()
                        ' The tunes are numbered 1 to 8 for OpenMidi, so ENDING is 8, the same
                        ' tune Ending opens.
                        OpenMidi(BCursor + 1)
                        If BCursor >= 0 And BCursor <= 4 Then
                            MIDPlayName = "STAGE-" & BCursor + 1
                        End If
                        If BCursor = 5 Then MIDPlayName = "BOSS"
                        If BCursor = 6 Then MIDPlayName = "LAST BOSS"
                        If BCursor = 7 Then MIDPlayName = "ENDING"
                    Else
                        ' The file dialog opens in the last folder used, or in the executable's
                        ' folder the first time. The name is shown in upper case without its path.
                        If MIDPlayDir = "" Then MIDPlayDir = My.Application.Info.DirectoryPath
                        mstr = Trim(GetMIDFileName(MIDPlayDir))
                        If mstr <> "" And Dir(mstr) <> "" Then
                            MIDPlayDir = GetPath(mstr)
                            MIDPlayName = UCase(TakeAwayPath(mstr))
                            StopMidi()
                            MTReadFile(mstr)
                            MTPlay()
                        End If
                        ' Restores the working folder to the executable's folder after the dialog.
                        ChDir(My.Application.Info.DirectoryPath)
                    End If


                Case 1
                    MIDPlayTempo += 5
                    If MIDPlayTempo > 200 Then MIDPlayTempo = 200
                    MTSetTempo(MIDPlayTempo)
                Case 2
                    MIDPlayKey += 1
                    If MIDPlayKey > 12 Then MIDPlayKey = 12
                    MTSetKey(MIDPlayKey)
                Case 3
                    MIDPlayVisible = Not MIDPlayVisible
                Case 4
                    ActionFlag = 0
                    FlagTim = 0
                    StopMidi()
                    Exit Sub
            End Select
        End If


        If KeyC And PKC = False Then
            Select Case ACursor
                Case 0
                    StopMidi()
                    MIDPlayName = ""
                Case 1
                    MIDPlayTempo -= 5
                    If MIDPlayTempo < 50 Then MIDPlayTempo = 50
                    MTSetTempo(MIDPlayTempo)
                Case 2
                    MIDPlayKey -= 1
                    If MIDPlayKey < -12 Then MIDPlayKey = -12
                    MTSetKey(MIDPlayKey)
                Case 3
                    MIDPlayVisible = Not MIDPlayVisible
            End Select
        End If

        ' Without the PKR test, the tempo and key move by 1 on every frame the key is held, inside
        ' the same 50 to 200 and -12 to 12 bounds.
        If KeyR Then
            Select Case ACursor
                Case 0
                    If Not PKR Then
                        BCursor += 1
                        If BCursor > 8 Then BCursor = 0
                    End If
                Case 1
                    MIDPlayTempo += 1
                    If MIDPlayTempo > 200 Then MIDPlayTempo = 200
                    MTSetTempo(MIDPlayTempo)
                Case 2
                    MIDPlayKey += 1
                    If MIDPlayKey > 12 Then MIDPlayKey = 12
                    MTSetKey(MIDPlayKey)
                Case 3
                    If Not PKR Then
                        MIDPlayVisible = Not MIDPlayVisible
                    End If
            End Select
        End If

        If KeyL Then
            Select Case ACursor
                Case 0
                    If Not PKL Then
                        BCursor -= 1
                        If BCursor < 0 Then BCursor = 8
                    End If
                Case 1
                    MIDPlayTempo -= 1
                    If MIDPlayTempo < 50 Then MIDPlayTempo = 50
                    MTSetTempo(MIDPlayTempo)
                Case 2
                    MIDPlayKey -= 1
                    If MIDPlayKey < -12 Then MIDPlayKey = -12
                    MTSetKey(MIDPlayKey)
                Case 3
                    If Not PKL Then
                        MIDPlayVisible = Not MIDPlayVisible
                    End If
            End Select
        End If

        mstr = ""
        If BCursor >= 0 And BCursor <= 4 Then
            mstr = "BGM   - STAGE-" & BCursor + 1
        End If
        If BCursor = 5 Then mstr = "BGM   - BOSS"
        If BCursor = 6 Then mstr = "BGM   - LAST BOSS"
        If BCursor = 7 Then mstr = "BGM   - ENDING"
        If BCursor = 8 Then mstr = "BGM   - OTHER MID FILE"

        DrawText("-MUSIC PLAYER-", 16, 10, True, 2, 2, 10)
        DrawText(mstr, 50, 35, True, 1, 1, 10)
        ' Shows MTGetTempo next to the percentage setting.
        DrawText("TEMPO - " & MTGetTempo() & " * " & String.Format("{0:##0}", MIDPlayTempo), 50, 51, True, 1, 1, 10)
        DrawText("KEY   - " & MIDPlayKey, 50, 67, True, 1, 1, 10)
        mstr = "NOTE  - " + IIf(MIDPlayVisible = True, "VISIBLE", "INVISIBLE")
        DrawText(mstr, 50, 83, True, 1, 1, 10)
        DrawText("EXIT", 50, 99, True, 1, 1, 10)

        ' A mask pass with SrcAnd followed by a SrcPaint pass draws the cursor sprite over the
        ' text without a box around it.
        BitBlt(TDc, 30, ACursor * 16 + 35, 16, 8, dc(1), 0, 0, SrcAnd)
        BitBlt(TDc, 30, ACursor * 16 + 35, 16, 8, dc(0), 0, 0, SrcPaint)


        If MTIsPlay() = 1 Then
            If MIDPlayName <> "" Then
                DrawText("PLAYING - " & MIDPlayName, 30, 118, True, 1.0#, 1.0#, 10)
            End If

            ' A length of 0 skips the progress bar, which would otherwise divide by zero.
            If MTGetLength() = 0 Then GoTo MPJump

            SetBrush(1)
            Rectangle(TDc, 120, 130, 120 + 100, 138)
            SetBrush(2)
            ' The bar fills in proportion to the position: 300 of 1200 gives 25 of the 100 px.
            Rectangle(TDc, 120, 130, 120 + 100 * MTGetPlayCount() / MTGetLength(), 138)
MPJump:
            DrawText("POSITION - " & MTGetPlayCount() & "/" & MTGetLength(), 30, 140, True, 1.0#, 1.0#, 10)

            If MIDPlayVisible Then
                SetBrush(1)
                Rectangle(TDc, -1, 149, 257, 183)
                ' Sixteen channels, one 2-px row each from y = 150. Note k lights a 2x2 white
                ' square at x = 2k, so the 128 notes span the 256-px width.
                For i = 0 To 15
                    MTGetPlayInfo(i, mda)
                    MTGetNoteBool(mda, mdab)
                    j = mda.bbPB / 4096
                    For k = 0 To 127
                        If mdab(k) Then
                            BitBlt(TDc, 2 * k, 150 + i * 2, 2, 2, 0, 0, 0, WhiteNess)
                        End If
                    Next
                Next
            End If
        End If
        RefreshWindow(1)
    End Sub


    ''' <summary>
    ''' Data viewer. AStage 0 is a menu leading to the enemy viewer (1), which draws one enemy by
    ''' id, or to the stage viewer (2), which lists a stage's spawn table loaded from resources.
    ''' Button1 returns to the menu from either viewer; the menu's EXIT goes back to the title.
    ''' </summary>
    Sub EnemyViewer()
        Dim i, j As Integer
        Dim m As String
        Dim P(3) As POINTAPI

        DrawTitle()

        Select Case AStage
            Case 0
                If KeyU And PKU = False Then
                    ACount -= 1
                    PlayResSound(Kin)
                End If
                If KeyD And PKD = False Then
                    ACount += 1
                    PlayResSound(Kin)
                End If
                ' Row 0 is the enemy viewer, rows 1 to 5 the stages, and row 6 EXIT. The stages
                ' are drawn from y = 80 at 10 px apart, so the cursor is at ACount*10 + 70. EXIT
                ' follows a blank line at y = 140.
                If ACount < 0 Then ACount = 6
                If ACount > 6 Then ACount = 0

                DrawText("-DATA VIEWER-", 24, 10, True, 2, 2, 10)
                DrawText("ENEMY VIEWER", 64, 40, True, 1, 1, 10)
                DrawText("-STAGE VIEWER-", 34, 60, True, 1, 1, 10)
                DrawText("STAGE 1" & vbLf & "STAGE 2" & vbLf & "STAGE 3" & vbLf & "STAGE 4" & vbLf & "STAGE 5" & vbLf & vbLf & "EXIT", 64, 80, True, 1, 1, 10)

                If ACount = 0 Then
                    BitBlt(TDc, 30, 40, 16, 8, dc(1), 0, 0, SrcAnd)
                    BitBlt(TDc, 30, 40, 16, 8, dc(0), 0, 0, SrcPaint)
                ElseIf ACount = 6 Then
                    BitBlt(TDc, 30, 140, 16, 8, dc(1), 0, 0, SrcAnd)
                    BitBlt(TDc, 30, 140, 16, 8, dc(0), 0, 0, SrcPaint)
                Else
                    BitBlt(TDc, 30, ACount * 10 + 70, 16, 8, dc(1), 0, 0, SrcAnd)
                    BitBlt(TDc, 30, ACount * 10 + 70, 16, 8, dc(0), 0, 0, SrcPaint)
                End If


                If KeyS And PKS = False Then
                    Select Case ACount
                        Case 0
                            AStage = 1 : APos = 0
                        Case 6
                            ActionFlag = 0
                            FlagTim = 0
                        Case 1 To 5
                            If True Then
                                Dim dat() As Byte
                                ' Stages 1 to 5 are resources 11 to 15. The data is read
                                ' little-endian by BinaryReader: a 4-byte id that is skipped, an
                                ' Int16 count, then count + 1 records of four Int16 values, since
                                ' ReDim AData(n) gives indexes 0 to n.
                                dat = LoadMyResData(10 + ACount)
                                With New IO.BinaryReader(New IO.MemoryStream(dat))
                                    .ReadInt32()            '//id(4byte)
                                    AEnemyNum = .ReadInt16()
                                    ReDim AData(AEnemyNum)
                                    For i = 0 To AEnemyNum
                                        AData(i).EType = .ReadInt16()
                                        AData(i).NumEnemy = .ReadInt16()
                                        AData(i).Timing = .ReadInt16()
                                        AData(i).Delay = .ReadInt16()
                                    Next
                                End With
                            End If
                            AStage = 2 : APos = 0
                    End Select
                End If

            Case 1
                If KeyU And PKU = False Then
                    APos += 1
                    PlayResSound(Kin)
                End If
                If KeyD And PKD = False Then
                    APos -= 1
                    PlayResSound(Kin)
                End If
                ' Left and Right scroll every frame while held. Ids wrap from 0 to 48.
                If KeyL Then APos -= 1
                If KeyR Then APos += 1
                If APos < 0 Then APos = 48
                If APos > 48 Then APos = 0

                If KeyS And PKS = False Then
                    AStage = 0
                End If

                DrawText("-ENEMY VIEWER-", 16, 20, True, 2, 2, 10)
                DrawText("ENEMY  ID  - " & APos, 15, 40, True, 1, 1, 10)

                ' Ids 18, 20, 21, 29, 30 and 32 are drawn with shapes; the rest show their sprite
                ' from the EX, EY, EW, EH tables.
                Select Case APos

                    Case 18
                        SetBrush(0)
                        ' A 16-px-wide ellipse whose half-height grows from 0 to 29 and then
                        ' restarts.
                        Ellipse(TDc, 167, 100 - (FlagTim Mod 30), 183, 100 + (FlagTim Mod 30))

                    Case 20

                        ' A 100-px line through the centre (175, 100), turning 1/12 radian per
                        ' frame.
                        MoveToEx(TDc, CInt(175 + 50 * Math.Cos(FlagTim / 12)), CInt(100 + 50 * Math.Sin(FlagTim / 12)), 0)
                        LineTo(TDc, CInt(175 - 50 * Math.Cos(FlagTim / 12)), CInt(100 - 50 * Math.Sin(FlagTim / 12)))

                    Case 21
                        SetBrush(1)
                        i = 6
                        j = FlagTim * 3

                        ' Corners at angles j ± 6 and j + 180 ± 6 degrees on a radius of 50 make a
                        ' bar along angle j, about 100 px long and 10 px wide, turning 3 degrees
                        ' per frame.
                        P(0).x = CInt(175 + 50 * Math.Cos((i + j) * RADIAN))
                        P(0).y = CInt(100 + 50 * Math.Sin((i + j) * RADIAN))
                        P(1).x = CInt(175 + 50 * Math.Cos((180 - i + j) * RADIAN))
                        P(1).y = CInt(100 + 50 * Math.Sin((180 - i + j) * RADIAN))
                        P(2).x = CInt(175 + 50 * Math.Cos((180 + i + j) * RADIAN))
                        P(2).y = CInt(100 + 50 * Math.Sin((180 + i + j) * RADIAN))
                        P(3).x = CInt(175 + 50 * Math.Cos((0 - i + j) * RADIAN))
                        P(3).y = CInt(100 + 50 * Math.Sin((0 - i + j) * RADIAN))
                        Polygon(TDc, P(0), 4)

                    Case 29
                        SetBrush(0)
                        ' The radius rises from 0 to 8, holds at 8 for frames 8 to 24 of each 32,
                        ' then falls: FlagTim Mod 32 = 28 gives 32 - 28 = 4.
                        i = FlagTim Mod 32
                        If i > 24 Then i = 32 - i
                        If i > 8 Then i = 8
                        Ellipse(TDc, 175 - i, 100 - i, 175 + i, 100 + i)
                    Case 30
                        SetBrush(0)
                        i = CInt(10 + 3 * Math.Sin(FlagTim / 2))
                        Ellipse(TDc, 175 - i, 100 - i, 175 + i, 100 + i)

                    Case 32
                        For i = 0 To 2
                            ' A triangle of radius 60 turning -3 degrees per frame. P(3) repeats
                            ' P(0) so that Polyline closes it.
                            P(i).x = CInt(175 + 60 * Math.Cos((120 * i - FlagTim * 3) * RADIAN))
                            P(i).y = CInt(100 + 60 * Math.Sin((120 * i - FlagTim * 3) * RADIAN))
                        Next
                        P(3) = P(0)
                        Polyline(TDc, P(0), 4)
                        ' EW and EH are half sizes, so the sprite is drawn centred at 175, 100 and
                        ' the shown sizes are doubled: an AND mask from dc(1) followed by an XOR
                        ' from dc(0).
                        BitBlt(TDc, 175 - EW(APos), 100 - EH(APos), EW(APos) * 2, EH(APos) * 2, dc(1), EX(APos), EY(APos), SrcAnd)
                        BitBlt(TDc, 175 - EW(APos), 100 - EH(APos), EW(APos) * 2, EH(APos) * 2, dc(0), EX(APos), EY(APos), SrcInvert)
                        DrawText("HEIGHT - " & EH(APos) * 2, 15, 70, True, 1, 1, 10)
                        DrawText("WIDTH  - " & EW(APos) * 2, 15, 80, True, 1, 1, 10)
                    Case Else
                        ' Id 24 changes its sprite source every 15 frames, alternating between two
                        ' cells. Id 35 is set to a 40x40 cell before drawing.
                        If APos = 24 Then
                            If FlagTim Mod 15 = 0 And (FlagTim \ 15) Mod 2 = 0 Then
                                SetPoint(24, 16, 0, 8, 8)
                            ElseIf FlagTim Mod 15 = 0 And (FlagTim \ 15) Mod 2 = 1 Then
                                SetPoint(24, 32, 96, 8, 8)
                            End If
                        ElseIf APos = 35 Then
                            SetPoint(35, 0, 128, 40, 40)
                        End If
                        BitBlt(TDc, 175 - EW(APos), 100 - EH(APos), EW(APos) * 2, EH(APos) * 2, dc(1), EX(APos), EY(APos), SrcAnd)
                        BitBlt(TDc, 175 - EW(APos), 100 - EH(APos), EW(APos) * 2, EH(APos) * 2, dc(0), EX(APos), EY(APos), SrcInvert)
                        DrawText("HEIGHT - " & EH(APos) * 2, 15, 70, True, 1, 1, 10)
                        DrawText("WIDTH  - " & EW(APos) * 2, 15, 80, True, 1, 1, 10)
                End Select

            Case 2
                If KeyU And PKU = False Then
                    APos -= 1
                End If
                If KeyD And PKD = False Then
                    APos += 1
                End If
                If KeyL Then APos -= 1
                If KeyR Then APos += 1
                ' Keeps the 11 visible rows (0 to 10) inside the table. With fewer than 11
                ' entries, the limit is negative and APos falls back to 0.
                If APos > AEnemyNum - 10 Then APos = AEnemyNum - 10
                If APos < 0 Then APos = 0

                DrawText("-STAGE VIEWER-", 16, 10, True, 2, 2, 10)
                DrawText("-STAGE " & ACount & " -", 88, 30, True, 1, 1, 10)
                DrawText("FORMAT - ID,NUMBER,TIME,DELAY", 10, 40, True, 1, 1, 10)
                SetBrush(1)
                Rectangle(TDc, 60, 60, 200, 178)

                m = ""
                For i = 0 To 10
                    If i + APos <= AEnemyNum Then
                        With AData(i + APos)
                            ' Left-pads each value to three columns, so 7 becomes two spaces
                            ' followed by 7.
                            m = m & New String(" "c, 3 - Len(CStr(.EType))) & .EType & "," & New String(" "c, 3 - Len(CStr(.NumEnemy))) & .NumEnemy & "," & New String(" "c, 3 - Len(CStr(.Timing))) & .Timing & "," & New String(" "c, 3 - Len(CStr(.Delay))) & .Delay & vbLf
                        End With
                    End If
                Next
                DrawText(m, 70, 65, True, 1, 1, 10)

                ' The scroll thumb spans APos to APos + 10 out of AEnemyNum over the 100-px track:
                ' with 40 entries and APos 10, it runs from y = 85 to 110.
                If AEnemyNum > 10 Then
                    SetBrush(0)
                    Rectangle(TDc, 40, 60, 50, 160)
                    SetBrush(2)
                    Rectangle(TDc, 40, CInt(60 + 100 * (APos / AEnemyNum)), 50, CInt(60 + 100 * ((APos + 10) / AEnemyNum)))
                End If

                If KeyS And PKS = False Then
                    AStage = 0
                End If
        End Select

        RefreshWindow(1)


    End Sub
End Module
