''' <summary>
''' Runs the frame-level machinery of a small scrolling shooter: Win32 GDI and timer imports, the
''' shared game state, the sprite and font sheets held in memory DCs, title and stage backgrounds,
''' input, and replay recording, playback and file storage. Main shows the form, fills the
''' sprite-rectangle table, builds the images and sound, then enters MainLoop. Each frame,
''' CustomTimer paces and advances the counters, InputProc reads the joystick or keyboard, and
''' KeyBufferProc either records those keys into Replay or overwrites them from it. Drawing goes
''' into TDc, normally the back buffer dc(3), which RefreshWindow stretches onto the picture box.
''' ReadStage loads a stage's spawn list and calls InitStage, which seeds Rnd from the replay seed,
''' so playback regenerates the same random sequence as long as the same Rnd calls happen in the
''' same order.
''' </summary>
Module Tool
    Public Const Ver As String = "v1.2"
    Public Const Ver2 As String = "1.2"
    ''' <summary>
    ''' Written into every saved replay file; LoadReplayFile and LoadReplayHeader reject any file
    ''' whose stored value differs from this one in either direction.
    ''' </summary>
    Public Const ReplayVersion As Short = 120
    Public Const ReplayAvailable As Short = 120

    ''' <summary>
    ''' Win32 imports. Every handle and DC is passed as a 32-bit Integer, which is why window
    ''' handles are converted with Handle.ToInt32 before use.
    ''' </summary>
    Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    Declare Function Polyline Lib "gdi32" (ByVal hdc As Integer, ByRef lpPoint As POINTAPI, ByVal nCount As Integer) As Integer
    Declare Function Polygon Lib "gdi32" (ByVal hdc As Integer, ByRef lpPoint As POINTAPI, ByVal nCount As Integer) As Integer
    Declare Function StretchBlt Lib "gdi32" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As Integer, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal dwRop As Integer) As Integer
    Declare Function SetPixel Lib "gdi32" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer, ByVal crColor As Integer) As Integer
    Declare Function GetPixel Lib "gdi32" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
    Declare Function GetTickCount Lib "kernel32" () As Integer
    Declare Function timeGetTime Lib "winmm.dll" () As Integer

    Declare Function BitBlt Lib "gdi32" (ByVal hDestDC As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As Integer, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As Integer) As Integer
    Declare Function LineTo Lib "gdi32" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
    Declare Function MoveToEx Lib "gdi32" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer, ByVal lpPoint As Integer) As Integer
    Declare Function GetForegroundWindow Lib "user32" () As Integer
    Declare Function Rectangle Lib "gdi32" (ByVal hdc As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
    Declare Function Ellipse Lib "gdi32" (ByVal hdc As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
    Declare Function SelectObject Lib "gdi32" (ByVal hdc As Integer, ByVal hObject As Integer) As Integer
    Declare Function DeleteObject Lib "gdi32" (ByVal hObject As Integer) As Integer
    Declare Function GetStockObject Lib "gdi32" (ByVal nIndex As Integer) As Integer
    Declare Function CreateSolidBrush Lib "gdi32" (ByVal crColor As Integer) As Integer
    Declare Function CreatePen Lib "gdi32" (ByVal nPenStyle As Integer, ByVal nWidth As Integer, ByVal crColor As Integer) As Integer

    Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Public Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer
    Public Declare Function timeEndPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer
    Public Declare Function CreateCompatibleBitmap Lib "gdi32" (ByVal hdc As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer) As Integer
    Public Declare Function CreateCompatibleDC Lib "gdi32" (ByVal hdc As Integer) As Integer
    Public Declare Function GetDC Lib "user32" (ByVal hwnd As Integer) As Integer
    Public Declare Function ReleaseDC Lib "user32" (ByVal hwnd As Integer, ByVal hdc As Integer) As Integer
    ''' <summary>
    ''' One live enemy slot in Enemy(); Shown marks the slot as in use, and InitStage clears it on
    ''' every stage start.
    ''' </summary>
    Structure ShownEnemy
        Dim EType As Integer
        Dim x As Single
        Dim y As Single
        Dim HP As Integer
        Dim MaxHP As Integer
        Dim Param1 As Single
        Dim Param2 As Single
        Dim Param3 As Single
        Dim Param4 As Single
        Dim Param5 As Single
        Dim Param As Object
        Dim Link As Single
        Dim LinkFlag As Integer
        Dim HitShape As Integer
        Dim HitType As Integer
        Dim ActionFlag As Integer
        Dim FlagTim As Integer
        Dim OwnerDraw As Integer
        Dim HitDamage As Integer
        Dim HitFlash As Integer
        Dim DestPoint As Integer
        Dim ZParam As Integer
        Dim Frame As Integer
        Dim Shown As Boolean
    End Structure
    ''' <summary>
    ''' Spawn schedule entry built by ReadStage from EnemyData, with Delay and NumEnemy already
    ''' scaled for difficulty. NowEnemy starts at 0 for each stage.
    ''' </summary>
    Structure PreEnemy
        Dim EType As Short
        Dim NowEnemy As Short
        Dim NumEnemy As Short
        Dim Timing As Short
        Dim Delay As Short
    End Structure
    ''' <summary>
    ''' A bullet or streak. Shoot sets Param1 and Param2 as the per-frame x and y velocity, and
    ''' DrawBack reuses the type for its background streaks. Shown marks a slot as taken.
    ''' </summary>
    Structure Tama
        Dim x As Single
        Dim y As Single
        Dim Param1 As Single
        Dim Param2 As Single
        Dim Param3 As Single
        Dim Shown As Boolean
    End Structure
    ''' <summary>
    ''' Raw stage record, read by ReadStage as four consecutive Int16 values in this field order.
    ''' </summary>
    Structure EnemyData
        Dim EType As Short
        Dim NumEnemy As Short
        Dim Timing As Short
        Dim Delay As Short
    End Structure
    ''' <summary>
    ''' Two 32-bit integers, matching the layout of the GDI POINT that Polyline and Polygon expect
    ''' by reference.
    ''' </summary>
    Structure POINTAPI
        Dim x As Integer
        Dim y As Integer
    End Structure
    ''' <summary>
    ''' Recorded input for one stage. KeySet holds one bit-packed byte per frame, Length is the last
    ''' recorded frame index, and Seed is the Rnd seed that InitStage replays.
    ''' </summary>
    Structure ReplayData
        Dim Seed As Integer
        Dim Length As Integer
        Dim Difficulty As Integer
        Dim KeySet() As Byte
    End Structure
    ''' <summary>
    ''' Inclusive upper bounds, so Enemy() has 61 slots and ETama() has 201.
    ''' </summary>
    Public Const NumE As Short = 60
    Public Const NumT As Short = 200
    Public DE As Integer
    Public Ld As Integer
    Public IsFirst As Boolean
    ''' <summary>
    ''' Key* hold this frame's input. PK* are compared with them, as in "KeyS And Not PKS", so that
    ''' only a fresh press acts and a held button does not repeat.
    ''' </summary>
    Public KeyS As Boolean
    Public KeyL As Boolean
    Public KeyU As Boolean
    Public KeyD As Boolean
    Public KeyR As Boolean
    Public KeyC As Boolean
    Public PKS As Boolean
    Public PKL As Boolean
    Public PKU As Boolean
    Public PKD As Boolean
    Public PKR As Boolean
    Public PKC As Boolean
    Public KeyS2 As Boolean
    Public PKS2 As Boolean
    Public PlayStage As Short
    ''' <summary>
    ''' Scroll offsets and phase accumulators for the title and stage backgrounds. ResetProc and
    ''' InitStage zero them.
    ''' </summary>
    Public Eff(10) As Single
    Public Eff2(5) As Single
    ''' <summary>
    ''' Integer scale from the 256x183 back buffer to the window, used only in RefreshWindow.
    ''' </summary>
    Public Kakudai As Short
    ''' <summary>
    ''' Pause flag, toggled by PauseProc. While it is set, CustomTimer waits 30 ms per frame and
    ''' returns before advancing any counter.
    ''' </summary>
    Public NStop As Boolean

    ''' <summary>
    ''' Setting TimStop holds Tim back for one frame. CustomTimer copies it into PTStop and then
    ''' clears it, so PTStop tells this frame's drawing whether the previous frame was held.
    ''' </summary>
    Public TimStop As Boolean
    Public PTStop As Boolean
    Public NStop2 As Boolean
    ''' <summary>
    ''' Sec is the timeGetTime value of the last FPS update, Delay the start time of the current
    ''' frame, and Inter the frame length in milliseconds.
    ''' </summary>
    Public Sec As Integer
    Public Delay As Integer
    Public Tim As Integer
    Public Inter As Short
    Public FPS As Short
    Public DebugLevel As Integer
    Public MaxDebugLevel As Integer
    Public MMXEnable As Boolean

    ''' <summary>
    ''' FlagTim counts frames since it was last zeroed. Title idling, the game-over sequence and
    ''' replay indexing are all driven by it.
    ''' </summary>
    Public ActionFlag As Integer
    Public FlagTim As Integer
    Public PS As Integer
    Public ReplaySCFlag As Boolean
    ''' <summary>
    ''' Slots 1 to 5 are used, through j = (PlayStage - 1) Mod 5 + 1. Stage 6 therefore maps to slot
    ''' 1; for example, (6 - 1) Mod 5 + 1 = 1.
    ''' </summary>
    Public Replay(5) As ReplayData
    Public ReplayMode As Integer
    Public HiScore(2, 4) As Integer
    Public DestRatio(2, 4) As Double
    Public HiScoreName(2, 4) As String
    Public DestRatioName(2, 4) As String
    Public PMX(5) As Single
    Public PMY(5) As Single
    Public PreIndex As Integer
    Public Cont As Integer
    ''' <summary>
    ''' Per-stage statistics indexed 1 to 6, with index 6 used by the special stage. Replay files
    ''' store and restore these values.
    ''' </summary>
    Public Destroyed(6) As Integer
    Public Damaged(6) As Integer
    Public AppEnemy(6) As Integer
    Public DestEnemy(6) As Integer
    Public Des As Integer
    Public Dam As Integer
    Public PreEnemy_Renamed As Integer
    Public Mag As Integer
    Public PreDamEnemy As Integer
    Public DamCount As Integer
    Public AEnemy As Short
    ''' <summary>
    ''' Resized by ReadStage to AEnemy + 1 entries, because AEnemy is the last index rather than a
    ''' count.
    ''' </summary>
    Public PEnemy() As PreEnemy
    Public EnemyExistance As Integer
    Public Existance As Integer
    Public TamaExistance As Integer
    Public Nan As Integer
    Public Nanido As Integer
    Public Anim As Integer
    Public Enemy(NumE) As ShownEnemy
    ''' <summary>
    ''' Source rectangle on the sprite sheets for each enemy type index, filled by Dainyu through
    ''' SetPoint.
    ''' </summary>
    Public EX(NumE) As Short
    Public EY(NumE) As Short
    Public EW(NumE) As Short
    Public EH(NumE) As Short
    Public ETama(NumT) As Tama
    Public MTama(8) As Tama
    Public MX As Single
    Public MY_Renamed As Single
    Public HP As Short
    Public Flash As Integer
    Public Syou As Boolean
    ''' <summary>
    ''' Six memory DCs with their bitmaps: 0 is the chara sheet, 1 its mask sheet, 2 the font, 3 the
    ''' 900x600 back buffer, 4 the 900x600 background canvas, and 5 the back image.
    ''' </summary>
    Public bmp(5) As Integer
    Public dc(5) As Integer
    ''' <summary>
    ''' Brushes 0 to 2 are GDI stock brushes. Brush(3) caches whichever one is currently selected
    ''' into TDc, and Brush(4) keeps the brush that dc(3) held originally.
    ''' </summary>
    Public Brush(4) As Integer
    ''' <summary>
    ''' Countdowns decremented once per unpaused frame by CustomTimer and zeroed by InitStage. They
    ''' keep going below zero.
    ''' </summary>
    Public TD(2) As Integer
    ''' <summary>
    ''' Target DC for DrawText and most drawing. It is normally dc(3), and InitGraphic switches it
    ''' briefly to dc(4).
    ''' </summary>
    Public TDc As Integer
    Public tstr(10) As String
    ''' <summary>
    ''' Raster operation codes for BitBlt and StretchBlt. BlackNess and WhiteNess ignore the source,
    ''' so calls using them pass 0 as the source DC.
    ''' </summary>
    Public Const SrcCopy As Integer = &HCC0020
    Public Const SrcNotCopy As Integer = &H330008
    Public Const SrcAnd As Integer = &H8800C6
    Public Const SrcInvert As Integer = &H660046
    Public Const SrcPaint As Integer = &HEE0086
    Public Const BlackNess As Integer = &H42
    Public Const WhiteNess As Integer = &HFF0062
    ''' <summary>
    ''' Pi divided by 180, for turning degrees into radians.
    ''' </summary>
    Public Const RADIAN As Double = 0.017453292222222222
    ''' <summary>
    ''' The form must be visible before InitGraphic, because that routine paints loading messages to
    ''' the window through RefreshWindow. Dainyu only fills arrays, so it can run first.
    ''' </summary>
    Public Sub Main()
        PlayStage = 0
        Win.Show()
        ' Requests 1 ms timer resolution so that Sleep(1) and timeGetTime in CustomTimer can pace
        ' frames to the millisecond.
        timeBeginPeriod(1)
        Dainyu()
        InitGraphic()
        InitSound()
        IsFirst = True
        MainLoop()
    End Sub
    ''' <summary>
    ''' Initializes the sound engine against the window handle, creates six numbered wave entries,
    ''' and sets four of them to volume 95.
    ''' </summary>
    Public Sub InitSound()
        STInit(Win.Handle.ToInt32, 0)
        MakeWave(21, Crash, 7)
        MakeWave(22, Damage, 10)
        MakeWave(23, GetItem, 3)
        MakeWave(24, Kin, 10)
        MakeWave(25, Laser, 20)
        MakeWave(26, Meter, 10)
        STSetVolume(Kin, 95)
        STSetVolume(Crash, 95)
        STSetVolume(Damage, 95)
        STSetVolume(Meter, 95)
    End Sub
    ''' <summary>
    ''' Builds the resource name from the number, so 13 looks up "FILE_13". If no such resource
    ''' exists, GetObject yields Nothing and so does this function.
    ''' </summary>
    Public Function LoadMyResData(ByVal num As Integer) As Byte()
        Dim s As Object
        Dim str As String

        str = "FILE_" & CStr(num)
        s = My.Resources.ResourceManager.GetObject(str, My.Resources.Culture)
        Return CType(s, Byte())
    End Function
    ''' <summary>
    ''' Creates memory DC number id with a blank black bitmap of the given size and leaves it ready
    ''' for drawing. Any earlier DC in that slot is replaced.
    ''' </summary>
    Public Sub GetCompatibleImage(ByVal id As Integer, ByVal width As Integer, ByVal height As Integer)
        Dim hdc As Integer

        ' The bitmap is made compatible with the screen DC, not with the new memory DC, because a
        ' fresh memory DC holds a 1x1 monochrome bitmap and a bitmap made compatible with it would
        ' be monochrome too.
        hdc = GetDC(0)
        dc(id) = CreateCompatibleDC(hdc)
        bmp(id) = CreateCompatibleBitmap(hdc, width, height)
        ReleaseDC(0, hdc)
        SelectObject(dc(id), bmp(id))
        ' Fills the whole bitmap black. Later code depends on untouched areas being black, for
        ' example the unused palette cells that InitGraphic copies from.
        BitBlt(dc(id), 0, 0, width, height, 0, 0, 0, BlackNess)
        ' Selects stock object 6, the GDI white pen, so that Rectangle and LineTo outlines on this
        ' DC use it.
        SelectObject(dc(id), GetStockObject(6))
    End Sub
    ''' <summary>
    ''' Copies a .NET bitmap into DC id one pixel at a time. The DC is made scale times larger, but
    ''' pixels land only in the top-left bitmap-sized area, which leaves room for enlarged copies
    ''' made later with StretchBlt.
    ''' </summary>
    Public Sub GetCompatibleImage(ByVal id As Integer, ByRef bm As System.Drawing.Bitmap, Optional ByVal scale As Integer = 1)
        Dim xx, yy As Integer

        GetCompatibleImage(id, bm.Width * scale, bm.Height * scale)
        For yy = 0 To bm.Height - 1
            For xx = 0 To bm.Width - 1
                ' ToArgb is masked with &HFFFFFF to drop the alpha byte, leaving a 24-bit value
                ' for SetPixel.
                SetPixel(dc(id), xx, yy, bm.GetPixel(xx, yy).ToArgb And &HFFFFFF)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Builds all images at startup: it loads the sheets, paints the starfield, the gradient and
    ''' the stage-2 image onto the background canvas dc(4), makes the enlarged font variants and the
    ''' tinted sprite copies, and shows progress text in between.
    ''' </summary>
    Public Sub InitGraphic()
        Dim i, j, x, y, xx, yy As Integer

        ' The font is loaded at scale 3, so dc(2) has spare black space to the right of and below
        ' the 80x48 glyph area for the enlarged copies made further down.
        GetCompatibleImage(0, My.Resources.chara, 1)
        GetCompatibleImage(1, My.Resources.charam, 1)
        GetCompatibleImage(2, My.Resources.font, 3)
        GetCompatibleImage(3, 900, 600)
        GetCompatibleImage(4, 900, 600)
        GetCompatibleImage(5, My.Resources.back, 1)
        ' Loading text is drawn into the back buffer. RefreshWindow(1) copies it to the window
        ' without the Syou inversion.
        TDc = dc(3)
        BitBlt(TDc, 0, 0, 25, 18, dc(0), 0, 0, WhiteNess)
        BitBlt(TDc, 0, 0, 256, 183, 0, 0, 0, BlackNess)
        DrawText("INITIALIZED SETTING", 0, 0, False, 1, 1)
        DrawText("INITIALIZING GRAPHIC・・・", 8, 0, False, 1, 1)
        RefreshWindow(1)
        ' GDI stock indices 5, 4 and 0 are the null, black and white brushes. Selecting the null
        ' brush into dc(3) returns the original brush, which is saved in Brush(4). Brush(3) then
        ' records the null brush as current so that SetBrush can skip redundant selections.
        Brush(0) = GetStockObject(5)
        Brush(1) = GetStockObject(4)
        Brush(2) = GetStockObject(0)
        Brush(4) = SelectObject(dc(3), Brush(0))
        Brush(3) = Brush(0)

        ' Writes a 20-pixel palette in row 0 of dc(4), five groups of four shades from bright to
        ' dim. Each star below is a 4x1 copy of one group.
        SetPixel(dc(4), 0, 0, &HFFFFFF)
        SetPixel(dc(4), 1, 0, &HBBBBBB)
        SetPixel(dc(4), 2, 0, &H777777)
        SetPixel(dc(4), 3, 0, &H333333)
        SetPixel(dc(4), 4, 0, &H8888FF)
        SetPixel(dc(4), 5, 0, &H6666BB)
        SetPixel(dc(4), 6, 0, &H444477)
        SetPixel(dc(4), 7, 0, &H222233)
        SetPixel(dc(4), 8, 0, &HFF8888)
        SetPixel(dc(4), 9, 0, &HBB6666)
        SetPixel(dc(4), 10, 0, &H774444)
        SetPixel(dc(4), 11, 0, &H332222)
        SetPixel(dc(4), 12, 0, &HFFFF)
        SetPixel(dc(4), 13, 0, &HBBBB)
        SetPixel(dc(4), 14, 0, &H7777)
        SetPixel(dc(4), 15, 0, &H3333)
        SetPixel(dc(4), 16, 0, &HFF88FF)
        SetPixel(dc(4), 17, 0, &HBB66BB)
        SetPixel(dc(4), 18, 0, &H774477)
        SetPixel(dc(4), 19, 0, &H332233)

        ' Scatters 201 stars in rows 0 to 149 and 801 in rows 150 to 299, so the two bands that
        ' the backgrounds layer differ in density.
        For i = 0 To 200
            x = CInt(Rnd() * 645)
            y = CInt(Rnd() * 150)
            ' CShort rounds Rnd()*5 to a value from 0 to 5, so j is 0, 4, 8, 12, 16 or 20. With j
            ' = 20 the copy comes from the black pixels past the palette and leaves no visible
            ' star.
            j = CShort(Rnd() * 5) * 4
            BitBlt(dc(4), x, y, 4, 1, dc(4), j, 0, SrcCopy)
        Next
        For i = 0 To 800
            x = CInt(Rnd() * 645)
            y = CInt(150 + Rnd() * 150)
            j = CShort(Rnd() * 5) * 4
            BitBlt(dc(4), x, y, 4, 1, dc(4), j, 0, SrcCopy)
        Next
        ' Blacks out the palette strip so that it does not show up as stars when row 0 is scrolled
        ' on screen.
        BitBlt(dc(4), 0, 0, 20, 1, 0, 0, 0, BlackNess)
        ' Duplicates columns 0 to 249 at x 650. Scroll offsets wrap at 650, so a 256-wide window
        ' that runs past x 650 sees the start of the field again without a seam.
        BitBlt(dc(4), 650, 0, 250, 300, dc(4), 0, 0, SrcCopy)
        ' Doubles the 150x75 back image to 150x150 at (0, 300). DrawBack's stage 2 reads this
        ' area.
        StretchBlt(dc(4), 0, 300, 300, 150, dc(5), 0, 0, 150, 75, SrcCopy)
        ' Copies the star rows into the strip at y 450 (638 wide, then the rest), which stage 4
        ' scrolls with Mod 638.
        BitBlt(dc(4), 0, 450, 638, 102, dc(4), 0, 0, SrcCopy)
        BitBlt(dc(4), 638, 450, 272, 102, dc(4), 0, 0, SrcCopy)
        ' Paints six 8-row grey bands, from &H606060 to white, in rows 552 to 599. Stage 4 uses
        ' them for its parallax strips.
        For yy = 552 To 599
            For xx = 0 To 899
                If yy < 560 Then
                    SetPixel(dc(4), xx, yy, &H606060)
                ElseIf yy < 568 Then
                    SetPixel(dc(4), xx, yy, &H808080)
                ElseIf yy < 576 Then
                    SetPixel(dc(4), xx, yy, &HA0A0A0)
                ElseIf yy < 584 Then
                    SetPixel(dc(4), xx, yy, &HC0C0C0)
                ElseIf yy < 592 Then
                    SetPixel(dc(4), xx, yy, &HE0E0E0)
                ElseIf yy < 600 Then
                    SetPixel(dc(4), xx, yy, &HFFFFFF)
                End If
            Next
        Next
        ' ANDs a 29x16 pattern from the chara sheet across the first three bands, darkening them
        ' where the pattern is dark.
        For i = 0 To 900 Step 29
            BitBlt(dc(4), i, 552, 29, 16, dc(0), 160, 0, SrcAnd)
            BitBlt(dc(4), i, 552 + 16, 29, 16, dc(0), 160, 0, SrcAnd)
            BitBlt(dc(4), i, 552 + 32, 29, 16, dc(0), 160, 0, SrcAnd)
        Next
        ' Makes the enlarged font variants that DrawText chooses between. The 80x48 base glyphs at
        ' (0,0) become a 2x2 copy at (80,0) and a 1x2 copy at (0,48). For example, glyph cell
        ' (8,8) at 2x2 is read from (96,16).
        StretchBlt(dc(2), 80, 0, 160, 96, dc(2), 0, 0, 80, 48, SrcCopy)
        StretchBlt(dc(2), 0, 48, 80, 96, dc(2), 0, 0, 80, 48, SrcCopy)

        ' Draws a line and the LIFE label onto dc(4). TDc is pointed at dc(4) just for DrawText
        ' and is then restored to the back buffer.
        MoveToEx(dc(4), 600, 301, 0)
        LineTo(dc(4), 856, 301)
        TDc = dc(4)
        DrawText("LIFE -", 600 + 15, 300 + 20, False, 1, 1)
        StretchBlt(dc(4), 675, 314, 128, 16, dc(1), 128, 16, 64, 16, SrcCopy)
        TDc = dc(3)
        ' Copies the 16x8 sprite at (0,0) into three rows at x 192 and then recolors each copy in
        ' a single grey shade.
        BitBlt(dc(0), 192, 8, 16, 8, dc(0), 0, 0, SrcCopy)
        BitBlt(dc(0), 192, 16, 16, 8, dc(0), 0, 0, SrcCopy)
        BitBlt(dc(0), 192, 24, 16, 8, dc(0), 0, 0, SrcCopy)
        For yy = 8 To 31
            For xx = 192 To 207
                ' Only non-black pixels are recolored. GetPixel returns 0 for black, and its error
                ' value is negative as an Integer, so neither passes the > 0 test.
                If GetPixel(dc(0), xx, yy) > 0 Then
                    If yy < 16 Then
                        SetPixel(dc(0), xx, yy, &H808080)
                    ElseIf yy < 24 Then
                        SetPixel(dc(0), xx, yy, &HB0B0B0)
                    ElseIf yy < 32 Then
                        SetPixel(dc(0), xx, yy, &HFFFFFF)
                    End If
                End If
            Next
        Next
        ' Tiles an 18 by 9 grid of 16x16 blocks from the sheet, covering x 300 to 587 and y 300 to
        ' 443 of dc(4).
        For i = 0 To 17
            For j = 0 To 8
                BitBlt(dc(4), 300 + i * 16, 300 + j * 16, 16, 16, dc(0), 32, 32, SrcCopy)
            Next
        Next
        ' Clears the loading area again and redraws the progress lines with graphics marked done.
        BitBlt(TDc, 0, 0, 256, 183, 0, 0, 0, BlackNess)
        DrawText("INITIALIZED SETTING", 0, 0, False, 1, 1)
        DrawText("INITIALIZED GRAPHIC", 0, 8, False, 1, 1)
        DrawText("INITIALIZING SOUND・・・", 0, 16, False, 1, 1)
        RefreshWindow(1)

    End Sub
    ''' <summary>
    ''' Stores one sprite source rectangle. CShort throws OverflowException for values outside the
    ''' Short range.
    ''' </summary>
    Public Sub SetPoint(ByVal Num As Integer, ByVal x As Integer, ByVal y As Integer, ByVal W As Integer, ByVal H As Integer)
        EX(Num) = CShort(x)
        EY(Num) = CShort(y)
        EW(Num) = CShort(W)
        EH(Num) = CShort(H)
    End Sub
    ''' <summary>
    ''' Fills the sprite-rectangle table for the enemy types in use. Indices left unset, such as 18,
    ''' 20, 21, 24, 30 and 49 to 60, keep a zero rectangle.
    ''' </summary>
    Public Sub Dainyu()
        SetPoint(0, 0, 80, 8, 8)
        SetPoint(1, 0, 96, 8, 8)
        SetPoint(2, 0, 112, 8, 8)
        SetPoint(3, 16, 0, 8, 8)
        SetPoint(4, 16, 16, 8, 8)
        SetPoint(5, 16, 32, 8, 8)
        SetPoint(6, 16, 48, 8, 8)
        SetPoint(7, 16, 64, 8, 8)
        SetPoint(8, 16, 80, 8, 8)
        SetPoint(9, 16, 96, 8, 4)
        SetPoint(10, 16, 104, 8, 4)
        SetPoint(11, 16, 112, 8, 8)
        SetPoint(12, 32, 64, 8, 8)
        SetPoint(13, 32, 80, 8, 8)
        SetPoint(14, 32, 96, 8, 8)
        SetPoint(15, 32, 112, 8, 8)
        SetPoint(16, 224, 0, 16, 16)
        SetPoint(17, 32, 96, 8, 8)
        SetPoint(19, 224, 32, 12, 12)
        SetPoint(22, 32, 96, 8, 8)
        SetPoint(23, 64, 96, 8, 8)
        SetPoint(25, 64, 112, 8, 8)
        SetPoint(26, 32, 112, 8, 8)
        SetPoint(27, 214, 0, 5, 3)
        SetPoint(28, 212, 8, 6, 6)
        SetPoint(29, 0, 0, 8, 8)
        SetPoint(31, 112, 32, 32, 32)
        SetPoint(32, 48, 32, 32, 32)
        SetPoint(33, 176, 32, 24, 24)
        SetPoint(34, 224, 56, 12, 12)
        SetPoint(35, 0, 128, 40, 40)
        SetPoint(36, 80, 96, 4, 4)
        SetPoint(37, 16, 104, 8, 4)
        SetPoint(38, 80, 112, 8, 8)
        SetPoint(39, 96, 96, 8, 8)
        SetPoint(40, 96, 112, 8, 8)
        SetPoint(41, 112, 96, 8, 8)
        SetPoint(46, 112, 112, 8, 8)
        SetPoint(47, 32, 96, 8, 8)
        SetPoint(48, 224, 0, 16, 16)
        SetPoint(42, 0, 32, 8, 8)
        SetPoint(43, 0, 48, 8, 8)
        SetPoint(44, 0, 64, 8, 8)
        SetPoint(45, 32, 48, 8, 8)
    End Sub
    ''' <summary>
    ''' Clamps Dat into [min, max], so Cover(12, 0, 10) returns 10. The minimum is applied first, so
    ''' if min &gt; max the result is max.
    ''' </summary>
    Public Function Cover(ByVal Dat As Integer, ByRef min As Integer, ByRef max As Integer) As Single
        If Dat < min Then Dat = min
        If Dat > max Then Dat = max
        Return Dat
    End Function
    ''' <summary>
    ''' Draws text from an 8x8 glyph grid in dc(2) that has ten cells per row, advancing 8*XTimes
    ''' pixels per character. Characters without a case, including the "・" in the loading messages,
    ''' use the fallback cell (72,32).
    ''' </summary>
    Public Sub DrawText(ByRef WText As String, ByVal x As Single, ByVal y As Single, ByVal Spr As Boolean, ByVal XTimes As Single, ByVal YTimes As Single, Optional ByVal RetPixel As Integer = 10)
        Dim tx, ty As Integer
        Dim i, t As Integer
        Dim sx, sy As Integer

        tx = CInt(x) : ty = CInt(y)
        For i = 0 To Len(WText) - 1
            t = Asc(Mid(WText, i + 1, 1))
            Select Case t
                ' Digits 1 to 9 sit in cells 0 to 8 of the top row and 0 sits in cell 9. For
                ' example, "3" is 51, giving sx = (51 - 49) * 8 = 16.
                Case 48
                    sx = 72 : sy = 0
                Case 49 To 57
                    sx = ((t - 49) * 8) : sy = 0
                ' Letters run ten per row starting at y 8. For example, "K" (75) is index 10,
                ' giving sx = 0 and sy = 16, and "Z" (90) gives sx = 40 and sy = 24.
                Case 65 To 90
                    sx = ((t - 65) Mod 10) * 8 : sy = ((t - 65) \ 10) * 8 + 8
                Case 43
                    sx = 48 : sy = 24
                Case 45
                    sx = 56 : sy = 24
                Case 33
                    sx = 64 : sy = 24
                Case 63
                    sx = 72 : sy = 24
                Case 47
                    sx = 0 : sy = 32
                Case 46
                    sx = 8 : sy = 32
                Case 91
                    sx = 16 : sy = 32
                Case 93
                    sx = 40 : sy = 32
                Case 125
                    sx = 24 : sy = 32
                Case 123
                    sx = 32 : sy = 32
                Case 42
                    sx = 48 : sy = 32
                Case 61
                    sx = 56 : sy = 32
                Case 35
                    sx = 64 : sy = 32
                Case 40
                    sx = 0 : sy = 40
                Case 41
                    sx = 8 : sy = 40
                Case 37
                    sx = 16 : sy = 40
                Case 60
                    sx = 24 : sy = 40
                Case 62
                    sx = 32 : sy = 40
                Case 44
                    sx = 40 : sy = 40
                Case 58
                    sx = 48 : sy = 40
                Case Else
                    sx = 72 : sy = 32
            End Select

            ' Only the exact scales (1,2) and (2,2) switch to the enlarged glyph copies made by
            ' InitGraphic. Any other scale still reads the 1x1 cell, and BitBlt copies rather than
            ' stretches.
            If XTimes = 1.0 And YTimes = 2.0 Then
                sy = sy * 2 + 48
            End If
            If XTimes = 2.0 And YTimes = 2.0 Then
                sx = sx * 2 + 80
                sy = sy * 2
            End If

            ' Code 10, vbLf, starts a new line RetPixel*YTimes pixels lower, back at the original
            ' x.
            If t = 10 Then
                tx = CInt(x) : ty = CInt(ty + RetPixel * YTimes)
            Else
                ' With Spr set, SrcPaint ORs the glyph in, so the black glyph background leaves
                ' whatever is underneath showing. Otherwise the cell, background included,
                ' overwrites the target.
                If Spr Then
                    BitBlt(TDc, tx, ty, 8 * XTimes, 8 * YTimes, dc(2), sx, sy, SrcPaint)
                Else
                    BitBlt(TDc, tx, ty, 8 * XTimes, 8 * YTimes, dc(2), sx, sy, SrcCopy)
                End If
                tx = tx + 8 * XTimes
            End If
        Next
    End Sub
    ''' <summary>
    ''' Loads the spawn list for PlayStage from resource 10 + PlayStage (stage 3 reads FILE_13),
    ''' scales it by the current Nan, and then resets the stage through InitStage.
    ''' </summary>
    Public Sub ReadStage()
        Dim edat As Byte()
        Dim Edata() As EnemyData

        Dim i As Integer
        edat = LoadMyResData(10 + PlayStage)
        Dim s As IO.MemoryStream = New IO.MemoryStream(edat)
        Dim br As IO.BinaryReader = New IO.BinaryReader(s)
        ' The stream layout is an Int32 that is skipped, an Int16 holding the last record index,
        ' and then AEnemy + 1 records of four Int16 values each.
        br.ReadInt32()
        AEnemy = br.ReadInt16()
        ReDim Edata(AEnemy)
        ReDim PEnemy(AEnemy)
        For i = 0 To AEnemy
            Edata(i).EType = br.ReadInt16
            Edata(i).NumEnemy = br.ReadInt16
            Edata(i).Timing = br.ReadInt16
            Edata(i).Delay = br.ReadInt16
        Next i

        For i = 0 To AEnemy
            With PEnemy(i)
                ' Higher difficulty shortens delays and adds enemies. With Nan = 2, a Delay of 100
                ' becomes 80 and a NumEnemy of 10 becomes 13. The conversion back to Short rounds.
                .Delay = Edata(i).Delay * (1 - Nan * 0.1)
                .EType = Edata(i).EType
                .NumEnemy = Edata(i).NumEnemy * (1 + Nan * 0.15)
                .Timing = Edata(i).Timing
                .NowEnemy = 0
            End With
        Next
        InitStage()
    End Sub
    ''' <summary>
    ''' Resets every per-stage variable for PlayStage, fixes the random sequence, and starts the
    ''' stage music. It runs both for a new stage and for a continue from GameOver.
    ''' </summary>
    Public Sub InitStage()
        Dim i As Short
        Dim j As Integer
        Dim i2 As Short
        ' Statistics are cleared only in live play. In replay modes they keep the values the
        ' replay loader just stored.
        If ReplayMode = 0 Then
            Destroyed(PlayStage) = 0
            Damaged(PlayStage) = 0
            AppEnemy(PlayStage) = 0
            DestEnemy(PlayStage) = 0
        End If
        Des = 0 : Dam = 0
        HP = 20
        MX = 50
        MY_Renamed = 75
        TD(0) = 0
        TD(1) = 0
        TD(2) = 0
        PreEnemy_Renamed = -1
        Mag = 1
        PreDamEnemy = -1
        DamCount = 0
        Flash = 0
        Tim = 0
        FlagTim = 0
        ActionFlag = 0

        ' Maps stages 1 to 6 onto replay slots 1 to 5, with the special stage sharing slot 1.
        j = (PlayStage - 1) Mod 5 + 1
        If ReplayMode = 0 Then
            Replay(j).Seed = timeGetTime()
            ' Rnd with a negative argument reseeds Visual Basic's generator from that number.
            ' Recording stores the seed and playback reuses it, so every later Rnd() call returns
            ' the same values as in the recorded run.
            Rnd(-Replay(j).Seed)
            Replay(j).Difficulty = Nan
            ReDim Replay(j).KeySet(10000)
        Else
            Rnd(-Replay(j).Seed)
            Nan = Replay(j).Difficulty
        End If

        For i = 0 To 10
            tstr(i) = ""
        Next

        ' Combines difficulty and stage into one level number. For example, Nan = 1 on stage 3
        ' gives 4.
        Nanido = Nan * 2 + PlayStage - 1
        For i = 0 To NumE
            Enemy(i).Shown = False
        Next
        For i = 0 To 8
            MTama(i).Shown = False
        Next
        For i = 0 To NumT
            ETama(i).Shown = False
        Next
        For i2 = 0 To AEnemy
            PEnemy(i2).NowEnemy = 0
        Next
        DE = 0
        Ld = 0

        For i = 0 To 10
            Eff(i) = 0
        Next
        For i = 0 To 5
            Eff2(i) = 0
        Next
        ' Stage 2's overlay starts at x 250, and DrawBack moves it 0.05 pixels left each frame.
        If PlayStage = 2 Then
            Eff2(0) = 250
        End If
        Application.DoEvents()
        ' Stages 1 to 5 each open their own music, and the special stage 6 reuses stage 5's.
        If PlayStage <= 5 Then
            OpenMidi(PlayStage)
        Else
            If PlayStage = 6 Then
                OpenMidi(5)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws one title-screen frame and handles the title input: the difficulty and (with debug
    ''' level 2 or more) stage selection, starting a game, watching a saved replay, or starting a
    ''' demo after 600 idle frames.
    ''' </summary>
    Public Sub DrawTitle()
        Static DemoCount As Integer
        Dim i As Integer
        Dim en As Integer

        ' Two starfield layers scroll at 3.5 and 2.5 pixels per frame. The second layer is ORed on
        ' with its halves swapped, rows 75 and on at the top, so the two layers do not line up.
        BitBlt(TDc, 0, 0, 256, 150, dc(4), Eff(4), 0, SrcCopy)
        BitBlt(TDc, 0, 150, 256, 33, dc(4), Eff(4), 0, SrcCopy)
        BitBlt(TDc, 0, 0, 256, 75, dc(4), Eff(5), 75, SrcPaint)
        BitBlt(TDc, 0, 75, 256, 108, dc(4), Eff(5), 0, SrcPaint)

        Eff(4) = Eff(4) + 3.5
        Eff(5) = Eff(5) + 2.5
        If Eff(4) > 650 Then Eff(4) = Eff(4) - 650
        If Eff(5) > 650 Then Eff(5) = Eff(5) - 650

        If ActionFlag >= 3 And ActionFlag <= 6 Then
        Else
            ' The logo bobs at y = 40 + 20·sin(Eff(1)°), that is between 20 and 60. It is drawn as
            ' a mask ANDed in and then the sprite ORed in, which leaves the background visible
            ' around it.
            BitBlt(TDc, 77, CInt(40 + 20 * Math.Sin(Eff(1) * 3.1415926 / 180.0)), 96, 32, dc(1), 32, 0, SrcAnd)
            BitBlt(TDc, 77, CInt(40 + 20 * Math.Sin(Eff(1) * 3.1415926 / 180.0)), 96, 32, dc(0), 32, 0, SrcPaint)

            Eff(0) = Eff(0) + 1
            Eff(1) = Eff(1) + 2.5
            If Eff(0) > 15 Then Eff(0) = Eff(0) - 16
            If Eff(1) > 360 Then Eff(1) = Eff(1) - 360

            ' Eff(1) advances 2.5 degrees per frame, so Eff(1) Mod 180 cycles every 72 frames, and
            ' the prompt shows for 36 frames and then hides for 36.
            If Eff(1) Mod 180 < 90 Then
                DrawText("PUSH BUTTON1!", 76, 110, False, 1, 2.0)
            End If


            ' Every menu key press zeroes FlagTim, which restarts the 600-frame idle countdown to
            ' the demo.
            If KeyD And Not PKD Then
                FlagTim = 0 : Nan = Nan - 1 : PlayResSound(Kin)
            End If
            If KeyU And Not PKU Then
                FlagTim = 0 : Nan = Nan + 1 : PlayResSound(Kin)
            End If
            ' Difficulty wraps around: below 0 goes to 2 (EXPERT) and above 2 goes to 0 (NORMAL).
            If Nan < 0 Then Nan = 2 Else If Nan > 2 Then Nan = 0
            Select Case Nan
                Case 0
                    DrawText("- NORMAL -", 88, 135, True, 1, 2.0)
                Case 1
                    DrawText("-  HARD  -", 88, 135, True, 1, 2.0)
                Case 2
                    DrawText("- EXPERT -", 88, 135, True, 1, 2.0)
            End Select

            ' Stage selection is available only at debug level 2 or more. PS runs from 0 to 5, and
            ' 5 stands for the special stage.
            If MaxDebugLevel >= 2 Then
                If KeyL And Not PKL Then
                    FlagTim = 0 : PS = PS - 1 : PlayResSound(Kin)
                End If
                If KeyR And Not PKR Then
                    FlagTim = 0 : PS = PS + 1 : PlayResSound(Kin)
                End If
                If MaxDebugLevel = 1 Then
                    If PS < 0 Then PS = 4 Else If PS > 4 Then PS = 0
                    DrawText("-STAGE " & CStr(PS + 1) & "-", 92, 160, True, 1, 2.0)
                Else
                    If PS < 0 Then PS = 5 Else If PS > 5 Then PS = 0
                    If PS < 5 Then
                        DrawText("- STAGE " & CStr(PS + 1) & " -", 84, 160, True, 1, 2.0)
                    Else
                        DrawText("- SPECIAL -", 84, 160, True, 1, 2.0)
                    End If
                End If
            End If
            RefreshWindow(1)

            ' The three start paths are mutually exclusive: button S starts live play, button C
            ' loads a saved replay, and idling past 600 frames starts a demo from built-in data.
            If PlayStage = 0 Then
                ' Pressing S and C together on the same frame at debug level 2 or more sets
                ' ActionFlag 5 instead of starting a game.
                If MaxDebugLevel >= 2 And KeyS And Not PKS And KeyC And Not PKC Then
                    ActionFlag = 5 : FlagTim = 0
                    Return
                End If
                If KeyS And Not PKS Then
                    For i = 1 To 6
                        Destroyed(i) = 0
                        Damaged(i) = 0
                        AppEnemy(i) = 0
                        DestEnemy(i) = 0
                    Next

                    ' Cont starts at 0 for stage 1 or the special stage and at 1 when play starts
                    ' from a later stage.
                    Cont = CInt(IIf(PS = 0 Or PS = 5, 0, 1))
                    ReplayMode = 0
                    PlayStage = PS + 1
                    ReadStage()
                ElseIf PlayStage = 0 And KeyC And Not PKC Then
                    Cont = 0
                    For i = 1 To 6
                        Destroyed(i) = 0
                        Damaged(i) = 0
                        AppEnemy(i) = 0
                        DestEnemy(i) = 0
                    Next

                    PlayStage = PS + 1
                    If PS = 5 Then
                        If LoadReplayFile(4) = 1 Then
                            ReplayMode = 1
                            ReadStage()
                        Else
                            ReplayMode = 0
                            PlayStage = 0
                            MsgBox("リプレイデータ読みこみエラー", MsgBoxStyle.Exclamation)
                        End If
                    Else
                        If LoadReplayFile(Nan + 1) = 1 Then
                            ReplayMode = 1
                            ReadStage()
                        Else
                            ReplayMode = 0
                            PlayStage = 0
                            MsgBox("リプレイデータ読みこみエラー", MsgBoxStyle.Exclamation)
                        End If
                    End If
                ElseIf FlagTim > 600 Then
                    ' The demo choice follows the difficulty shown. NORMAL cycles stages 1 to 3
                    ' through DemoCount in mode 2, HARD plays the selected stage in mode 3, and
                    ' EXPERT plays the special stage.
                    Cont = 0
                    For i = 1 To 6
                        Destroyed(i) = 0
                        Damaged(i) = 0
                        AppEnemy(i) = 0
                        DestEnemy(i) = 0
                    Next
                    ReplayMode = 3
                    en = Nan
                    Select Case Nan
                        Case 0
                            PlayStage = DemoCount Mod 3 + 1
                            DemoCount = DemoCount + 1
                            ReplayMode = 2
                        Case 1
                            PlayStage = PS + 1
                        Case 2
                            PlayStage = 6 : PS = 5
                    End Select
                    Nan = 0
                    ' Demos read built-in replay resources 6 (special) or 5, not files. On failure
                    ' the title is restored, including the difficulty that was saved in en.
                    If PS = 5 Then
                        If LoadReplayFile(6) = 1 Then
                            ReadStage()
                        Else
                            ReplayMode = 0 : PlayStage = 0 : FlagTim = 0 : Nan = en
                            MsgBox("リプレイデータ読みこみエラー", MsgBoxStyle.Exclamation)
                        End If
                    Else
                        If LoadReplayFile(5) = 1 Then
                            ReadStage()
                        Else
                            ReplayMode = 0 : PlayStage = 0 : FlagTim = 0 : Nan = en
                            MsgBox("リプレイデータ読みこみエラー", MsgBoxStyle.Exclamation)
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Puts the frame count of the last interval into the window title and starts a new interval.
    ''' CustomTimer calls it once more than 1000 ms have passed.
    ''' </summary>
    Public Sub PerSec()
        Win.Text = "Micro War " & Ver & " - " & CStr(FPS) & " FPS"
        Sec = timeGetTime()
        FPS = 0
    End Sub
    ''' <summary>
    ''' Fills the Key* flags for this frame, from the joystick when CanJoy is 1 and otherwise from
    ''' the keyboard, never both. It then handles pausing on the pause button and on focus loss.
    ''' </summary>
    Public Sub InputProc()
        Static BefPauseButton As Boolean
        Dim PauseButton As Boolean
        Dim sbutt As Short
        Dim Focused As Boolean

        KeyU = False : KeyD = False : KeyR = False : KeyL = False
        KeyS = False : KeyC = False : KeyS2 = False

        Focused = False : PauseButton = False
        If CanJoy = 1 Then
            JIE.dwSize = 52
            JIE.dwFlags = 131
            joyGetPosEx(0, JIE)
            ' Axis readings below 10000 or above 40000 count as a direction. Values in between are
            ' neutral.
            If JIE.dwXpos < 10000 Then KeyL = True
            If JIE.dwXpos > 40000 Then KeyR = True
            If JIE.dwYpos < 10000 Then KeyU = True
            If JIE.dwYpos > 40000 Then KeyD = True
            ' Button bits map to input: bit 0 is S (also S2), bit 1 is C and bit 2 is pause. For
            ' example, dwButtons = 5 gives S and pause.
            sbutt = JIE.dwButtons
            If (sbutt Mod 2) = 1 Then
                KeyS = True
                KeyS2 = True
            End If
            If ((sbutt \ 2) Mod 2) = 1 Then KeyC = True
            If ((sbutt \ 4) Mod 2) = 1 Then PauseButton = True
        Else
            KeyU = False : KeyD = False : KeyR = False : KeyL = False
            KeyS = False : KeyC = False : KeyS2 = False

            ' Space and Z give S, X and Ctrl give C. The high bit 32768 of GetAsyncKeyState means
            ' the key is down now.
            KeyU = KeyU Or (GetAsyncKeyState(System.Windows.Forms.Keys.Up) And 32768)
            KeyD = KeyD Or (GetAsyncKeyState(System.Windows.Forms.Keys.Down) And 32768)
            KeyL = KeyL Or (GetAsyncKeyState(System.Windows.Forms.Keys.Left) And 32768)
            KeyR = KeyR Or (GetAsyncKeyState(System.Windows.Forms.Keys.Right) And 32768)
            KeyS = KeyS Or (GetAsyncKeyState(System.Windows.Forms.Keys.Space) And 32768)
            KeyS = KeyS Or (GetAsyncKeyState(System.Windows.Forms.Keys.Z) And 32768)
            KeyC = KeyC Or (GetAsyncKeyState(System.Windows.Forms.Keys.X) And 32768)
            KeyC = KeyC Or (GetAsyncKeyState(System.Windows.Forms.Keys.ControlKey) And 32768)
            ' KeyS2 keeps the physical shot button. KeyBufferProc later overwrites KeyS but not
            ' KeyS2 during playback, which is how a demo or replay can still be interrupted by the
            ' player.
            KeyS2 = KeyS

        End If
        Focused = (Win.Handle.ToInt32 = GetForegroundWindow)
        ' Pause toggles on the press edge of the third joystick button (F3 pauses through the
        ' menu), but only while the window has focus. When the window loses focus the game
        ' pauses once; the NStop check stops it from toggling back on every frame.
        If (PauseButton And Focused And Not BefPauseButton) Or (Not Focused And Not NStop) Then
            PauseProc()
        End If
        ' Remembering last frame's button makes the pause toggle fire once per press rather than
        ' every frame it is held.
        BefPauseButton = PauseButton
    End Sub
    ''' <summary>
    ''' Returns to the title screen: it clears the pause, stage, flags and effects and restarts the
    ''' title music. PreIndex = 0 also makes PauseProc skip resuming music.
    ''' </summary>
    Public Sub ResetProc()
        Dim i As Integer

        NStop = False : PlayStage = 0 : ActionFlag = 0
        FlagTim = 0 : ReplayMode = 0
        DE = 0 : Ld = 0
        For i = 0 To 10
            Eff(i) = 0
        Next
        For i = 0 To 5
            Eff2(i) = 0
        Next
        StopMidi()
        OpenMidi(0)
        PS = 0
        PreIndex = 0
    End Sub
    ''' <summary>
    ''' Each frame, this either records the current keys into the replay slot or replaces them with
    ''' recorded keys. In the replay modes it also handles the player's button for leaving or
    ''' signalling.
    ''' </summary>
    Public Sub KeyBufferProc()
        Dim s As Short
        Dim j As Integer

        ' ReplaySCFlag lasts one frame only. It is cleared here and set again only on a qualifying
        ' press.
        ReplaySCFlag = False
        ' Any shot press during a demo (mode 2 or 3) returns to the title. Setting PKS makes the
        ' still-held button read as old on the title, so it does not also start a game.
        If ReplayMode >= 2 And KeyS2 Then
            PKS = True
            ResetProc()
            Return
        ElseIf (ReplayMode = 1 And KeyS2 And Not PKS2 And PlayStage < 5 And FlagTim > 100) Then
            ReplaySCFlag = True
            Return
        End If
        ' Nothing is recorded or replayed on the title (stage 0) or while ActionFlag is nonzero,
        ' so frame indices stay aligned only with play frames.
        If PlayStage <= 0 Then Return
        If ActionFlag <> 0 Then Return

        j = (PlayStage - 1) Mod 5 + 1
        If ReplayMode = 0 Then
            ' KeySet starts with bounds 0 to 10000. At FlagTim 10000 it grows to 20000, at 20000
            ' to 30000 and so on, so index FlagTim always exists before the write below.
            If FlagTim Mod 10000 = 0 And FlagTim >= 10000 Then
                ReDim Preserve Replay(j).KeySet(FlagTim + 10000)
            End If
            s = 0
            ' Packs one frame as bits Up 1, Down 2, Left 4, Right 8, S 16 and C 32. For example,
            ' Up + Right + S is 25.
            If KeyU Then s = s + 1
            If KeyD Then s = s + 2
            If KeyL Then s = s + 4
            If KeyR Then s = s + 8
            If KeyS Then s = s + 16
            If KeyC Then s = s + 32
            Replay(j).KeySet(FlagTim) = s
            Replay(j).Length = FlagTim
        Else
            ' Past the recorded length, mode 1 reports the end with a message, demos end silently,
            ' and both return to the title.
            If FlagTim <= Replay(j).Length Then
                s = Replay(j).KeySet(FlagTim)
                KeyU = s And &H1
                KeyD = s And &H2
                KeyL = s And &H4
                KeyR = s And &H8
                KeyS = s And &H10
                KeyC = s And &H20
            Else
                If ReplayMode < 2 Then
                    MsgBox("リプレイデータが終了しています。", MsgBoxStyle.Exclamation, "エラー")
                End If
                ResetProc()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fires an enemy bullet from (SX, SY) into the first free ETama slot. When all 201 slots are
    ''' taken, no bullet is created.
    ''' </summary>
    Public Sub Shoot(ByVal SX As Single, ByVal SY As Single, ByVal SP As Single, ByVal Kaku As Single)
        Dim i As Short
        For i = 0 To NumT
            If Not ETama(i).Shown Then
                With ETama(i)
                    .x = SX
                    .y = SY
                    ' The velocity is the negative of the Kaku direction, so it pairs with Kakudo.
                    ' For an enemy at (100,50) and a player at (50,50), Kakudo gives 0, and SP = 2
                    ' gives Param1 = -2, so the bullet moves left toward the player.
                    .Param1 = -SP * Math.Cos(Kaku * 3.1415926 / 180.0)
                    .Param2 = -SP * Math.Sin(Kaku * 3.1415926 / 180.0)
                    .Shown = True
                    Exit For
                End With
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the angle in degrees of the vector from (MEX, MEY) to (EEX, EEY), in the range -90
    ''' to 270.
    ''' </summary>
    Public Function Kakudo(ByVal EEX As Single, ByVal EEY As Single, ByVal MEX As Single, ByVal MEY As Single) As Single
        Dim DiffX As Single
        Dim DiffY As Single
        Dim Ati As Single
        Dim Angle As Single

        DiffX = EEX - MEX
        DiffY = EEY - MEY
        ' Atan covers only -90 to 90, so 180 is added when DiffX is negative. For example, DiffX =
        ' -10 and DiffY = 10 give atan(-1) = -45, and -45 + 180 = 135.
        If Math.Abs(DiffX) > 0.1 Then
            Ati = Math.Atan(DiffY / DiffX)
            Angle = Ati * 180 / 3.1415926
            ' When |DiffX| is 0.1 or less, 90 or 270 is chosen from DiffY's sign. If DiffY is
            ' exactly 0, Angle stays 0.
            If DiffX < 0 Then Angle = Angle + 180
        Else
            If DiffY > 0 Then Angle = 90
            If DiffY < 0 Then Angle = 270
        End If
        Return Angle
    End Function
    ''' <summary>
    ''' Waits until Inter milliseconds (30 while paused) have passed since the last frame start,
    ''' then advances the per-frame counters unless the game is paused.
    ''' </summary>
    Public Sub CustomTimer()
        Dim a As Boolean
        NStop2 = False
        Do
            ' Sleeps 1 ms while more than 2 ms remain and spins for the rest, with DoEvents
            ' keeping the window responsive. For example, with Inter 16 and Delay 1000, it sleeps
            ' until about 1014 and then spins until 1016.
            a = (timeGetTime() <= Delay + IIf(NStop, 30, Inter) - 2)
            If a Then
                Sleep(1)
            End If
            Application.DoEvents()
            a = (timeGetTime() - Delay < IIf(NStop, 30, Inter))
        Loop While a
        ' Records the frame start, so pacing measures from when the wait ended and not from when
        ' the frame's work finished.
        Delay = timeGetTime()
        ' While paused, Tim, FlagTim, the TD countdowns and the FPS count all freeze.
        If NStop Then Return
        If timeGetTime() - Sec > 1000 Then
            PerSec()
        End If
        FPS = FPS + 1
        Anim = 1 - Anim

        ' PTStop carries the previous frame's hold into this frame. DrawBack reads it to stop new
        ' streaks from appearing.
        PTStop = TimStop
        If Not TimStop Then Tim = Tim + 1
        TimStop = False
        FlagTim = FlagTim + 1

        TD(0) = TD(0) - 1
        TD(1) = TD(1) - 1
        TD(2) = TD(2) - 1
    End Sub

    ''' <summary>
    ''' Clears the top 256x150 of the back buffer and draws the background for PlayStage: the title
    ''' for stage 0, a stage-specific scroll for stages 1 to 6, and the stage banner while Tim is
    ''' between 1 and 439.
    ''' </summary>
    Public Sub DrawBack()
        Static Buf(14) As Tama
        Dim i As Integer
        Dim t, t2 As Integer
        Dim tk, tc As Single
        Dim en As Integer
        Dim tpen As Integer
        Dim s As Integer

        BitBlt(TDc, 0, 0, 256, 150, 0, 0, 0, BlackNess)
        If PlayStage = 0 Then
            DrawTitle()
        ElseIf PlayStage = 2 Then
            BitBlt(TDc, 0, 0, 256, 150, dc(4), Eff(4), 0, SrcCopy)
            Eff(5) = Eff(5) + 1
            tk = Math.Sin(Eff(5) / 10)
            tc = 85 * (2 + tk)
            ' Stage 2's overlay is built in dc(4) scratch space. A rectangle of pulsing grey is
            ' ANDed with the doubled back image at (0,300), and the result is XORed into the frame
            ' at x Eff2(0).
            BitBlt(TDc, Eff2(0), 0, 150, 150, dc(4), 150, 300, SrcAnd)
            ' The brush is selected, used and deselected before DeleteObject, which does not free an
            ' object still selected into a DC. tc is 85 * (2 + sin), so it ranges from 85 to 255.
            t2 = CreateSolidBrush(RGB(tc, tc, tc))
            t = SelectObject(dc(4), t2)
            Rectangle(dc(4), 299, 300, 450, 450)
            SelectObject(dc(4), t)
            DeleteObject(t2)
            BitBlt(dc(4), 300, 300, 150, 150, dc(4), 0, 300, SrcAnd)
            BitBlt(TDc, Eff2(0), 0, 150, 150, dc(4), 300, 300, SrcInvert)
            Eff(4) = Eff(4) + 2.5
            Eff2(0) = Eff2(0) - 0.05
            If Eff(4) > 650 Then Eff(4) = Eff(4) - 650
        ElseIf PlayStage = 1 Then
            BitBlt(TDc, 0, 0, 256, 150, dc(4), Eff(4), 0, SrcCopy)
            ' Stage 1 uses the same two-layer layout as the title screen.
            BitBlt(TDc, 0, 0, 256, 75, dc(4), Eff(3), 75, SrcPaint)
            BitBlt(TDc, 0, 75, 256, 75, dc(4), Eff(3), 0, SrcPaint)
            Eff(4) = Eff(4) + 3.5
            Eff(3) = Eff(3) + 2.5
            If Eff(4) > 650 Then Eff(4) = Eff(4) - 650
            If Eff(3) > 650 Then Eff(3) = Eff(3) - 650
        ElseIf PlayStage = 3 Then
            BitBlt(TDc, 0, 0, 256, 150, dc(4), Eff(4), 150, SrcCopy)
            BitBlt(TDc, 0, 0, 256, 150, dc(4), Eff(3), 150, SrcPaint)
            ' Stage 3's scroll speeds sway with Eff(2): Eff(4) advances by 3.5 to 8.5 pixels per
            ' frame and Eff(3) by 2.5 to 5.5.
            Eff(4) = Eff(4) + 6 + 2.5 * Math.Cos(Eff(2) * 1.4 * RADIAN)
            Eff(3) = Eff(3) + 4 + 1.5 * Math.Sin(Eff(2) * RADIAN)
            Eff(2) = Eff(2) + 2.5
            If Eff(4) > 650 Then Eff(4) = Eff(4) - 650
            If Eff(3) > 650 Then Eff(3) = Eff(3) - 650
            If Eff(2) > 360 Then Eff(2) = Eff(2) - 360
        ElseIf PlayStage = 4 Then
            ' Stage 4 scrolls the 110-row strip at y 450 at speed 1 and five 8-row grey bands at
            ' 1.15 to 1.8 times that, giving a parallax floor. Mod 638 keeps each offset within
            ' the 638-wide copied strip.
            BitBlt(TDc, 0, 0, 256, 110, dc(4), Eff(4) Mod 638, 450, SrcCopy)
            BitBlt(TDc, 0, 110, 256, 8, dc(4), (Eff(4) * 1.15) Mod 638, 552 + 8, SrcCopy)
            BitBlt(TDc, 0, 118, 256, 8, dc(4), (Eff(4) * 1.3) Mod 638, 552 + 16, SrcCopy)
            BitBlt(TDc, 0, 126, 256, 8, dc(4), (Eff(4) * 1.45) Mod 638, 552 + 24, SrcCopy)
            BitBlt(TDc, 0, 134, 256, 8, dc(4), (Eff(4) * 1.6) Mod 638, 552 + 32, SrcCopy)
            BitBlt(TDc, 0, 142, 256, 8, dc(4), (Eff(4) * 1.8) Mod 638, 552 + 40, SrcCopy)
            Eff(4) = Eff(4) + 2.5
            If Eff(4) >= 398311040.0F Then Eff(4) = Eff(4) - 398311040.0F
        ElseIf PlayStage = 5 Or PlayStage = 6 Then

            If FlagTim = 0 Then
                MsgBox("0")
            End If
            Eff(2) = 120 * Math.Sin(Eff(3) * RADIAN)
            Eff(3) = Eff(3) + 0.5
            If Eff(3) > 360 Then Eff(3) = 0

            ' Eff(2) sways between -120 and 120, and this folds it into 0 to 149. For example, -30
            ' gives (-30 Mod 150 + 150) Mod 150 = 120.
            en = (Eff(2) Mod 150 + 150) Mod 150
            Eff(4) = Eff(4) + 4.5 + 2 * Math.Sin(Eff(3) * RADIAN)
            If Eff(4) > 650 Then Eff(4) = Eff(4) - 650
            Eff(5) = Eff(5) + 4.5 - 2 * Math.Cos(Eff(3) * RADIAN)
            If Eff(5) > 650 Then Eff(5) = Eff(5) - 650
            ' Two blits split at row 150 - en scroll the layer vertically with wrap-around. The
            ' second layer uses the complementary split and a horizontal offset shifted by 325,
            ' half of the 650 field.
            BitBlt(TDc, 0, 0, 256, 150 - en, dc(4), Eff(4), en, SrcCopy)
            BitBlt(TDc, 0, 150 - en, 256, en, dc(4), Eff(4), 0, SrcCopy)
            en = 150 - en
            BitBlt(TDc, 0, 0, 256, 150 - en, dc(4), (Eff(5) + 325) Mod 650, en, SrcPaint)
            BitBlt(TDc, 0, 150 - en, 256, en, dc(4), (Eff(5) + 325) Mod 650, 0, SrcPaint)

            Eff(0) = Eff(0) + 1
            tk = Math.Sin(Eff(0) / 20)
            tc = 85 * (2 + tk)
            ' A pen is created each frame in a grey that pulses between 85 and 255. It is selected
            ' for the streaks, and the old pen is put back before DeleteObject frees it.
            Ld = CreatePen(0, 1, RGB(tc, tc, tc))
            tpen = SelectObject(TDc, Ld)
            ' The streak buffer is static across calls, so it is cleared on the first frames of a
            ' stage.
            If FlagTim <= 1 Then
                For i = 0 To 14
                    Buf(i).Shown = False
                Next
            End If

            For i = 0 To 14
                With Buf(i)

                    If .Shown Then
                        .x = .x + .Param1
                        If .x < -50 Or .x > 256 + 44 Then .Shown = False
                    Else
                        ' A free slot is re-rolled every frame, and activated only when the
                        ' previous frame was not held. Rnd is called here once or twice per free
                        ' slot per frame, which is part of the seeded sequence that replays depend
                        ' on.
                        If Not PTStop Then .Shown = True
                        ' s from 0 to 150 spawns a streak at the left edge at row s, and s from
                        ' 151 to 301 spawns one at the right edge at row s - 151. Speed is 2 to 7
                        ' pixels per frame plus Tim/4000.
                        s = CInt(Int(Rnd() * 302))
                        Select Case s
                            Case 0 To 150
                                .x = -10
                                .y = s
                                .Param1 = 2 + 5 * Rnd() + Tim / 4000
                            Case 151 To 256 + 45
                                .x = 256 + 10
                                .y = s - 151
                                .Param1 = -2 - 5 * Rnd() - Tim / 4000
                        End Select
                    End If
                    If .Shown Then
                        MoveToEx(TDc, .x, .y, 0)
                        ' Each streak is drawn as a horizontal line ten frames of its own movement
                        ' long, starting at its position.
                        LineTo(TDc, CInt(.x + .Param1 * 10), CInt(.y))
                    End If
                End With
            Next

            SelectObject(TDc, tpen)
            DeleteObject(Ld)
        End If

        ' The banner box opens and closes over 24 frames at each end of its 440-frame life and is
        ' wider for the special stage.
        If Tim > 0 And Tim < 440 And PlayStage <> 0 Then
            If PlayStage <= 5 Then
                DrawWindow(128, 42, 70, 14, 24, Tim, 440, 1)
            ElseIf PlayStage = 6 Then
                DrawWindow(128, 42, 120, 14, 24, Tim, 440, 1)
            End If
            ' After frame 40, the text shows only while Tim \ 30 is odd. For example, Tim 45 gives
            ' 1 and shows it, while Tim 60 to 89 gives 2 and hides it.
            If Tim > 40 And Tim < 440 And (Tim \ 30) Mod 2 = 1 And PlayStage <> 0 Then
                If PlayStage <= 5 Then
                    DrawText("STAGE " & PlayStage, 72, 34, False, 2, 2)
                ElseIf PlayStage = 6 Then
                    DrawText("SPECIAL STAGE", 24, 34, False, 2.0, 2.0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs one frame of the game-over sequence, driven by FlagTim: the ship blinks and explodes, a
    ''' continue prompt counts down, S continues the stage, and frame 850 returns to the title.
    ''' </summary>
    Public Sub GameOver()
        Dim i As Integer

        ' Clearing Syou makes RefreshWindow draw this screen uninverted.
        Syou = False
        ' The ship blinks faster over time: it is solid before frame 50, shown 2 frames in 3 until
        ' frame 99, and 1 in 3 from 100 to 150. It is masked with dc(1) and then ORed from dc(0).
        If FlagTim < 50 Or (FlagTim >= 50 And FlagTim < 100 And Not (FlagTim Mod 3 = 2)) Or (FlagTim >= 100 And FlagTim <= 150 And FlagTim Mod 3 = 0) Then
            BitBlt(TDc, MX - 16 / 2, MY_Renamed - 8 / 2, 16, 8, dc(1), 0, 0, SrcAnd)
            BitBlt(TDc, MX - 16 / 2, MY_Renamed - 8 / 2, 16, 8, dc(0), 0, 0, SrcPaint)
        End If
        ' On even frames before 150, each frame has a 20 percent chance of an explosion sound and
        ' a Teki type-42 call at the ship. Frame 150 adds five more within ±15 pixels.
        If FlagTim < 150 And (FlagTim Mod 2 = 0) And Rnd() < 0.2 Then
            PlayResSound(Crash)
            Teki(42, MX, MY_Renamed)
        End If
        If FlagTim = 150 Then
            PlayResSound(Crash)
            For i = 0 To 4
                Teki(42, MX + Rnd() * 30 - 15, MY_Renamed + Rnd() * 30 - 15)
            Next
        End If
        ' A continue restarts the current stage through InitStage and adds to Cont, which is
        ' capped at 9.
        If FlagTim > 200 And FlagTim < 800 And KeyS Then
            Cont = Cont + 1
            If Cont >= 10 Then Cont = 9
            InitStage()
            Return
        ElseIf FlagTim >= 800 + 50 Then
            ResetProc()
            Return
        End If
        If FlagTim > 160 And FlagTim < 800 + 40 Then
            DrawWindow(128, 53, 108, 26, 20, FlagTim - 160, 800 - 120, 1)
        End If
        If FlagTim > 200 And FlagTim < 800 Then
            DrawText("GAME OVER", 56, 30, True, 2.0, 2.0)
            ' The countdown digit is (800 - FlagTim) \ 60. FlagTim 201 shows 9, 740 shows 1 and
            ' 799 shows 0.
            DrawText("CONTINUE ?  " & CStr((800 - FlagTim) \ 60), 24, 60, True, 2.0, 2.0)
        End If
        ' The tick sound plays on each frame where the remaining count is a multiple of 60, in
        ' step with the digit changes.
        If FlagTim > 200 And FlagTim < 800 And ((800 - FlagTim) Mod 60 = 0) Then
            PlayResSound(Kin)
        End If
    End Sub
    ''' <summary>
    ''' Draws the HP gauge frame and then a bar 60·NowHP/MaxHP pixels wide. For example, 15 of 20
    ''' gives 45. MaxHP must not be zero.
    ''' </summary>
    Public Sub ShowHP(ByVal NowHP As Integer, ByVal MaxHP As Integer, ByVal Stretch As Boolean)
        BitBlt(TDc, 180, 3, 64, 16, dc(1), 128, 16, SrcCopy)
        If Stretch Then
            ' Stretch squeezes the whole 60-pixel bar image into that width. Otherwise the bar
            ' image is cropped to it.
            StretchBlt(TDc, 180 + 2, 5, 60 * NowHP / MaxHP, 12, dc(0), 130, 18, 60, 12, SrcCopy)
        Else
            BitBlt(TDc, 180 + 2, 5, 60 * NowHP / MaxHP, 12, dc(0), 130, 18, SrcCopy)
        End If
    End Sub
    ''' <summary>
    ''' The back buffer dc(3) is 256x183 and is scaled by Kakudai. Action 0 shows it inverted while
    ''' Syou is set. The picture box's DC comes from GetDC and goes back with ReleaseDC.
    ''' </summary>
    Public Sub RefreshWindow(ByVal Action As Integer)
        Dim hdc As Integer

        hdc = GetDC(Win.Picture1.Handle.ToInt32)

        ' Every action other than 0 always copies uninverted.
        If Action = 0 Then
            If Not Syou Then StretchBlt(hdc, 0, 0, 256 * Kakudai, 183 * Kakudai, dc(3), 0, 0, 256, 183, SrcCopy)
            If Syou Then StretchBlt(hdc, 0, 0, 256 * Kakudai, 183 * Kakudai, dc(3), 0, 0, 256, 183, SrcNotCopy)
        Else
            StretchBlt(hdc, 0, 0, 256 * Kakudai, 183 * Kakudai, dc(3), 0, 0, 256, 183, SrcCopy)
        End If
        ReleaseDC(Win.Picture1.Handle.ToInt32, hdc)
    End Sub
    ''' <summary>
    ''' Draws a double-bordered box centred on (x, y) with half-size W by H. It grows from nothing
    ''' over the first AnimFrame frames, stays full size, and shrinks over the last AnimFrame frames
    ''' before EndFrame.
    ''' </summary>
    Public Sub DrawWindow(ByVal x As Integer, ByVal y As Integer, ByVal W As Integer, ByVal H As Integer, ByVal AnimFrame As Integer, ByVal NowFrame As Integer, ByVal EndFrame As Integer, ByVal Fill As Integer)
        Dim o As Integer
        Dim rate As Single

        ' The white stock pen is selected for the outlines and the previous pen is restored at the
        ' end. The brush is left set to the null brush through SetBrush.
        o = SelectObject(TDc, GetStockObject(6))
        ' The growing case is checked first. With AnimFrame 24 and NowFrame 12, rate is 0.5, so a
        ' W of 70 draws a half-width of 35.
        If NowFrame <= AnimFrame Then
            rate = NowFrame / AnimFrame
            ' Fill 1 blanks the box black and Fill 2 blanks it white. Any other value leaves the
            ' background showing through the outlines.
            If Fill = 1 Then
                BitBlt(TDc, x - W * rate - 1, y - H * rate - 1, 2 * W * rate + 2, 2 * H * rate + 2, 0, 0, 0, BlackNess)
            End If
            If Fill = 2 Then
                BitBlt(TDc, x - W * rate - 1, y - H * rate - 1, 2 * W * rate + 2, 2 * H * rate + 2, 0, 0, 0, WhiteNess)
            End If
            SetBrush(0)
            ' Two rectangles, one pixel inside and one pixel outside the edge, make a double
            ' border. The null brush keeps them from filling the interior.
            Rectangle(TDc, x - W * rate + 1, y - H * rate + 1, x + W * rate - 1, y + H * rate - 1)
            Rectangle(TDc, x - W * rate - 1, y - H * rate - 1, x + W * rate + 1, y + H * rate + 1)
        ElseIf EndFrame - NowFrame <= AnimFrame Then
            rate = (EndFrame - NowFrame) / AnimFrame
            If Fill = 1 Then
                BitBlt(TDc, x - W * rate - 1, y - H * rate - 1, 2 * W * rate + 2, 2 * H * rate + 2, 0, 0, 0, BlackNess)
            End If
            If Fill = 2 Then
                BitBlt(TDc, x - W * rate - 1, y - H * rate - 1, 2 * W * rate + 2, 2 * H * rate + 2, 0, 0, 0, WhiteNess)
            End If
            SetBrush(0)
            Rectangle(TDc, x - W * rate + 1, y - H * rate + 1, x + W * rate - 1, y + H * rate - 1)
            Rectangle(TDc, x - W * rate - 1, y - H * rate - 1, x + W * rate + 1, y + H * rate + 1)

        Else
            If Fill = 1 Then
                BitBlt(TDc, x - W - 1, y - H - 1, 2 * W + 2, 2 * H + 2, 0, 0, 0, BlackNess)
            End If
            If Fill = 2 Then
                BitBlt(TDc, x - W - 1, y - H - 1, 2 * W + 2, 2 * H + 2, 0, 0, 0, WhiteNess)
            End If
            SetBrush(0)
            Rectangle(TDc, x - W + 1, y - H + 1, x + W - 1, y + H - 1)
            Rectangle(TDc, x - W - 1, y - H - 1, x + W + 1, y + H + 1)
        End If
        SelectObject(TDc, o)
    End Sub
    ''' <summary>
    ''' Selects stock brush Col (clamped to 0 to 2) into TDc only when the cached Brush(3) shows it
    ''' is not already selected. The cache is correct only if brushes on TDc are changed through
    ''' this routine.
    ''' </summary>
    Public Sub SetBrush(ByVal Col As Integer)
        If Col < 0 Then Col = 0
        If Col > 2 Then Col = 2
        If Brush(Col) = Brush(3) Then
        Else
            SelectObject(TDc, Brush(Col))
            Brush(3) = Brush(Col)
        End If
    End Sub

    ''' <summary>
    ''' Writes the current replay set. The layout is a 26-byte ASCII tag, the version as Int32, a
    ''' 3-character name, the stage count, the statistics, and then for each stage its Length,
    ''' Difficulty and Seed followed by run-length pairs of (key byte, count).
    ''' </summary>
    Public Sub SaveReplayFile(ByVal EntryName As String)
        On Error GoTo ERREND
        Dim p As Integer
        Dim NowDat As Byte
        Dim BefP As Integer
        Dim fpath As String
        Dim i, j, k As Integer
        Dim r As Byte
        Dim FNum As Integer
        Dim Tag As String = "Micro War Replay Data File"

        ' The special stage goes to replay4.dat. Other replays go to replay1 to replay3, chosen by
        ' slot 1's recorded difficulty.
        fpath = AddPath(My.Application.Info.DirectoryPath)
        If PS = 5 Then
            fpath = fpath & "replay4" & ".dat"
        Else
            fpath = fpath & "replay" & (Replay(1).Difficulty + 1) & ".dat"
        End If
        ' The name is padded or cut to exactly 3 characters, so "AB" becomes "AB " and the loader
        ' can read a fixed 3 bytes.
        EntryName = Left(EntryName & "   ", 3)
        FNum = 5
        If PS = 5 Then FNum = 1
        ' Binary mode does not shorten an existing file, so the file is created, deleted and
        ' reopened. This keeps a shorter replay from leaving stale bytes after it.
        FileOpen(1, fpath, OpenMode.Binary)
        FileClose()
        Kill(fpath)
        FileOpen(1, fpath, OpenMode.Binary)

        FilePut(1, System.Text.Encoding.ASCII.GetBytes(Tag))
        FilePut(1, CInt(ReplayVersion))
        FilePut(1, System.Text.Encoding.ASCII.GetBytes(EntryName))
        FilePut(1, FNum)
        If PS <> 5 Then
            ' The statistics are written in two passes, destroyed and damaged for every stage,
            ' then appeared and destroyed-enemy counts. The loaders read them in this same order.
            For i = 1 To FNum
                FilePut(1, Destroyed(i))
                FilePut(1, Damaged(i))
            Next
            For i = 1 To FNum
                FilePut(1, AppEnemy(i))
                FilePut(1, DestEnemy(i))
            Next
        Else
            FilePut(1, Destroyed(6))
            FilePut(1, Damaged(6))
            FilePut(1, AppEnemy(6))
            FilePut(1, DestEnemy(6))
        End If

        For j = 1 To FNum
            With Replay(j)
                FilePut(1, .Length)
                FilePut(1, .Difficulty)
                FilePut(1, .Seed)
                ' Runs cover frames 1 to Length. For KeySet 0,0,16,16,16 with Length 4, the change
                ' at index 2 writes (0,1) and the tail writes (16,3). The loader then fills frames
                ' 1 to 4 from those pairs.
                NowDat = .KeySet(0)
                BefP = 0
                For i = 0 To .Length - 1
                    If NowDat <> .KeySet(i + 1) Then
                        p = (i - BefP)
                        ' A count must fit in a byte, so long runs are split into 255-frame pairs.
                        ' For example, 600 frames become two (x,255) pairs and one (x,90). A zero
                        ' remainder writes no pair.
                        If p >= 255 Then
                            For k = 1 To p \ 255
                                r = &HFF
                                FilePut(1, NowDat)
                                FilePut(1, r)
                            Next
                        End If
                        If p Mod 255 <> 0 Then
                            r = p Mod 255
                            FilePut(1, NowDat)
                            FilePut(1, r)
                        End If
                        NowDat = .KeySet(i + 1)
                        BefP = i
                    End If
                Next

                p = (.Length - BefP)
                If p >= 255 Then
                    For k = 1 To p \ 255
                        r = &HFF
                        FilePut(1, NowDat)
                        FilePut(1, r)
                    Next
                End If
                If p Mod 255 <> 0 Then
                    r = p Mod 255
                    FilePut(1, NowDat)
                    FilePut(1, r)
                End If
            End With
        Next
        FileClose()
        Return
' Any error while saving lands here, closes the open files and shows an error message instead of
' throwing.
ERREND:
        FileClose()
        MsgBox("リプレイデータを保存できませんでした", MsgBoxStyle.Exclamation, "エラー")
    End Sub
    ''' <summary>
    ''' Loads replay set ReadFrom into Replay() and the statistics arrays and returns 1 on success
    ''' or 0 on failure. Numbers 5 and 6 read built-in resources, and numbers 1 to 4 read
    ''' replayN.dat beside the program after checking its tag, version and stage count.
    ''' </summary>
    Public Function LoadReplayFile(ByVal ReadFrom As Integer) As Integer
        Dim NowDat As Byte
        Dim fpath As String
        Dim fstr As String, Tag As String
        Dim i, j As Integer
        Dim a As Byte
        Dim d As Integer
        Dim tt As Integer
        Dim EN As Integer

        ' The built-in sets skip all header checks and are decoded by LoadReplayRes.
        If ReadFrom = 5 Or ReadFrom = 6 Then
            EN = LoadReplayRes(ReadFrom)
        ElseIf ReadFrom <= 4 And ReadFrom >= 1 Then
            fpath = My.Application.Info.DirectoryPath
            If Not (Right(fpath, 1) = "\") Then fpath = fpath & "\"
            fpath = fpath & "replay" & CStr(ReadFrom) & ".dat"
            ' A missing file shows a message and returns 0. The file is never opened in that case.
            If Dir(fpath) = "" Then
                MsgBox("リプレイデータが見つかりません", MsgBoxStyle.Exclamation, "エラー")
                Return EN
            End If
            FileOpen(1, fpath, OpenMode.Binary)
            Dim ReadByte(25) As Byte

            ' Reads the 26-byte tag, which must match the text SaveReplayFile writes.
            FileGet(1, ReadByte)
            Tag = System.Text.Encoding.ASCII.GetString(ReadByte)
            If Not (Tag = "Micro War Replay Data File") Then
                MsgBox("リプレイデータが異常です", MsgBoxStyle.Exclamation, "エラー")
                FileClose()
                Return EN
            End If
            FileGet(1, i)

            ' Only files whose stored version equals ReplayVersion are accepted.
            If (i < ReplayVersion) Or (i > ReplayVersion) Then
                MsgBox("このバージョンのリプレイは再生できません", MsgBoxStyle.Exclamation, "エラー")
                FileClose()
                Return EN
            End If
            ReDim ReadByte(2)
            FileGet(1, ReadByte)
            fstr = System.Text.Encoding.ASCII.GetString(ReadByte)
            FileGet(1, tt)
            ' replay1 to replay3 must hold 5 stages and replay4 exactly 1. The 3-character name
            ' read just before is not used here.
            If (ReadFrom < 4 And tt <> 5) Or (ReadFrom = 4 And tt <> 1) Then
                MsgBox("リプレイデータが異常です", MsgBoxStyle.Exclamation, "エラー")
                FileClose()
                Return EN
            End If

            If (ReadFrom = 4) Then
                FileGet(1, Destroyed(6))
                FileGet(1, Damaged(6))
                FileGet(1, AppEnemy(6))
                FileGet(1, DestEnemy(6))
            Else
                For i = 1 To 5
                    FileGet(1, Destroyed(i))
                    FileGet(1, Damaged(i))
                Next
                For i = 1 To 5
                    FileGet(1, AppEnemy(i))
                    FileGet(1, DestEnemy(i))
                Next
            End If
            ' Decodes each stage's run-length pairs into KeySet(1 to Length). KeySet(0) stays 0
            ' after the ReDim.
            For j = 1 To tt
                With Replay(j)
                    FileGet(1, .Length)
                    FileGet(1, .Difficulty)
                    FileGet(1, .Seed)
                    ReDim .KeySet(.Length)
                    i = 0
                    Do
                        ' A file that ends before a stage is fully decoded returns 0 with the file
                        ' closed. The stages already decoded stay in Replay().
                        If EOF(1) Then
                            FileClose()
                            Return EN
                        End If
                        FileGet(1, NowDat)
                        FileGet(1, a)
                        ' Fills a frames starting after i. For example, with i = 3 and the pair
                        ' (16, 2), frames 4 and 5 get 16.
                        For d = i + 1 To i + a
                            .KeySet(d) = NowDat
                        Next
                        i = i + a
                    Loop Until i >= .Length
                End With
            Next
            FileClose()
        End If
        EN = 1
        Return EN
    End Function
    ''' <summary>
    ''' Decodes a built-in replay from resource ID + 36 (ID 5 reads FILE_41) using the same layout
    ''' as the replay files, without validating the header.
    ''' </summary>
    Public Function LoadReplayRes(ByVal ID As Integer) As Integer
        Dim spos As Integer
        Dim TextDat As Byte()
        Dim i, EN As Integer
        Dim a As Byte
        Dim d As Byte
        Dim LoadSize As Integer
        Dim j As Integer
        Dim i2 As Integer
        TextDat = LoadMyResData(ID + 36)

        Dim s As IO.MemoryStream = New IO.MemoryStream(TextDat)
        Dim br As IO.BinaryReader = New IO.BinaryReader(s)

        ' Skips the 26-byte tag, the 4-byte version and the 3-byte name, 33 bytes in all, so the
        ' next Int32 is the stage count.
        For i = 1 To 33
            br.ReadSByte()
        Next
        LoadSize = br.ReadInt32
        If ID = 6 Then
            Destroyed(6) = br.ReadInt32
            Damaged(6) = br.ReadInt32
            AppEnemy(6) = br.ReadInt32
            DestEnemy(6) = br.ReadInt32
        Else
            For i = 1 To 5
                Destroyed(i) = br.ReadInt32
                Damaged(i) = br.ReadInt32
            Next
            For i = 1 To 5
                AppEnemy(i) = br.ReadInt32
                DestEnemy(i) = br.ReadInt32
            Next
        End If
        ' Run-length pairs are expanded as in LoadReplayFile. BinaryReader throws
        ' EndOfStreamException if the resource ends early.
        For j = 1 To LoadSize
            With Replay(j)
                .Length = br.ReadInt32
                .Difficulty = br.ReadInt32
                .Seed = br.ReadInt32
                ReDim .KeySet(.Length)
                i = 0
                Do
                    a = br.ReadByte
                    d = br.ReadByte
                    For i2 = i + 1 To i + d
                        .KeySet(i2) = a
                    Next
                    i = i + d
                    If spos > UBound(TextDat) Then
                        GoTo EEND
                    End If
                Loop Until i >= .Length
            End With
        Next
        EN = 1
EEND:
        Return EN

    End Function
    ''' <summary>
    ''' Reads only the summary of replayN.dat for display. It returns the score, the destroy ratio
    ''' and the 3-character name, and gives False for a missing, empty or mismatched file, or on any
    ''' I/O error.
    ''' </summary>
    Public Function LoadReplayHeader(ByVal ReadFrom As Integer, ByRef Score As Integer, ByRef Ratio As Single, ByRef EName As String) As Boolean
        Dim fpath As String
        Dim Tag As String
        Dim i As Integer
        Dim a As Integer
        Dim b As Integer
        Dim tt As Integer
        Dim d As Integer
        Dim e As Integer

        On Error GoTo ERREND
        fpath = My.Application.Info.DirectoryPath
        If Not (Right(fpath, 1) = "\") Then fpath = fpath & "\"
        fpath = fpath & "replay" & CStr(ReadFrom) & ".dat"
        If Dir(fpath) = "" Then
            MsgBox("リプレイデータが見つかりません", , "エラー")
            Return 0
        End If
        ' An empty file returns False silently, without reaching the error handler.
        If FileLen(fpath) = 0 Then
            Return 0
        End If
        FileOpen(1, fpath, OpenMode.Binary)
        Dim ReadByte(25) As Byte

        FileGet(1, ReadByte)
        Tag = System.Text.Encoding.ASCII.GetString(ReadByte)
        If Not (Tag = "Micro War Replay Data File") Then
            FileClose()
            Return 0
        End If
        FileGet(1, i)
        If (i < ReplayVersion) Or (i > ReplayVersion) Then
            FileClose()
            Return 0
        End If
        ReDim ReadByte(2)
        FileGet(1, ReadByte)
        EName = System.Text.Encoding.ASCII.GetString(ReadByte)
        FileGet(1, tt)
        If (ReadFrom < 4 And tt <> 5) Or (ReadFrom = 4 And tt <> 1) Then
            FileClose()
            Return 0
        End If
        ' Score is the sum of the destroyed and damaged figures over the stages in the file. The
        ' ratio is the percentage of appeared enemies that were destroyed.
        If (ReadFrom = 4) Then
            FileGet(1, a)
            FileGet(1, b)
            Score = a + b
            FileGet(1, a)
            FileGet(1, b)
            ' A zero count of appeared enemies is treated as 1 to avoid dividing by zero. For
            ' example, 150 destroyed out of 200 appeared gives 75.
            Ratio = 100 * (b / IIf(a = 0, 1, a))
        Else
            Score = 0
            For i = 1 To 5
                FileGet(1, a)
                FileGet(1, b)
                Score = Score + a + b
            Next
            d = 0 : e = 0
            For i = 1 To 5
                FileGet(1, a)
                FileGet(1, b)
                d = d + a
                e = e + b
            Next
            ' Totals over the five stages before dividing. For example, 40 + 60 + 50 destroyed out
            ' of 200 appeared gives 75.
            Ratio = 100 * (e / IIf(d = 0, 1, d))
        End If
        FileClose()
        Return 1
ERREND:
        FileClose()
        Return 0
    End Function

    ''' <summary>
    ''' Toggles pause: it sets or clears NStop, stops or resumes the music, plays the tick sound and
    ''' updates the window title.
    ''' </summary>
    Public Sub PauseProc()
        If NStop Then
            NStop = False
            Win.Text = "Micro War " & Ver
            ' Music is resumed only when PreIndex is above 0. ResetProc zeroes it.
            If PreIndex > 0 Then
                MTCont()
            End If
            PlayResSound(Kin)
        Else
            NStop = True
            StopMidi()
            PlayResSound(Kin)
            Win.Text = "Micro War " & Ver & " - 一時停止中"
        End If
    End Sub

End Module
