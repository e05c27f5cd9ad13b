' Wraps the native stools.dll sound library: MT-prefixed entry points drive MIDI music,
' ST-prefixed ones handle sampled sounds, and helper routines sit on top. Resource bytes come from
' Tool.LoadMyResData and go to the DLL as one buffer. MakeWave does this for sound effects and
' OpenMidi does it for music, after which playback runs inside the DLL. OpenMidi also records the
' requested track in Tool.PreIndex. MTGetNoteBool turns the note bitmap returned in STPlayInfo
' into one flag per key.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Module Stools
    Public Const Crash As Short = 1
    Public Const Damage As Short = 2
    Public Const GetItem As Short = 3
    Public Const Kin As Short = 4
    Public Const Laser As Short = 5
    Public Const Meter As Short = 6

    Declare Function MTReadFile Lib "stools.dll" Alias "MTReadFile" (ByVal pFileName As String) As Integer

    ''' <summary>
    ''' Callers pass the first element of a Byte array ByRef, so the DLL receives the address of the
    ''' whole buffer rather than a single byte.
    ''' </summary>
    Declare Function MTReadBytes Lib "stools.dll" Alias "MTReadBytes" (ByRef lpByte As Byte) As Integer
    'MIDI
    Declare Function MTPlay Lib "stools.dll" Alias "MTPlay" () As Integer
    Declare Function MTCont Lib "stools.dll" Alias "MTCont" () As Integer
    Declare Function MTStop Lib "stools.dll" Alias "MTStop" () As Integer
    Declare Function MTFadeIn Lib "stools.dll" Alias "MTFadeIn" (ByVal nTime As Integer) As Integer
    Declare Function MTFadeOut Lib "stools.dll" Alias "MTFadeOut" (ByVal nTime As Integer) As Integer
    Declare Sub MTSetLoop Lib "stools.dll" Alias "MTSetLoop" (ByVal bLoop As Integer)
    Declare Sub MTSetLoopTop Lib "stools.dll" Alias "MTSetLoopTop" (ByVal dwlLoopSearch As Integer)
    Declare Sub MTSetTempo Lib "stools.dll" Alias "MTSetTempo" (ByVal nRelativeTempo As Integer)
    Declare Sub MTSetKey Lib "stools.dll" Alias "MTSetKey" (ByVal nRelativeKey As Integer)
    Declare Sub MTSetPlayCount Lib "stools.dll" Alias "MTSetPlayCount" (ByVal Count As Integer)
    Declare Sub MTSetVolume Lib "stools.dll" Alias "MTSetVolume" (ByVal Volume As Integer)

    Declare Function MTGetPlayCount Lib "stools.dll" Alias "MTGetPlayCount" () As Integer
    Declare Function MTGetLength Lib "stools.dll" Alias "MTGetLength" () As Integer
    Declare Function MTGetTempo Lib "stools.dll" Alias "MTGetTempo" () As Integer
    Declare Function MTGetTitle Lib "stools.dll" Alias "MTGetTitle" (ByVal Title As String) As Integer
    Declare Function MTGetPlayInfo Lib "stools.dll" Alias "MTGetPlayInfo" (ByVal nChn As Integer, ByRef SPI As STPlayInfo) As Integer
    Declare Function MTGetHeader Lib "stools.dll" Alias "MTGetHeader" (ByRef STH As STHeader) As Integer
    Declare Function MTIsPlay Lib "stools.dll" Alias "MTIsPlay" () As Integer
    'Sound
    Declare Function STInit Lib "stools.dll" Alias "STInit" (ByVal hwnd As Integer, ByVal Reserved As Integer) As Integer
    Declare Function STEnd Lib "stools.dll" Alias "STEnd" () As Integer

    Declare Function STReadFile Lib "stools.dll" Alias "STReadFile" (ByVal SoundID As Integer, ByVal FileName As String, ByVal MixCount As Integer) As Integer
    ''' <summary>
    ''' Takes the same first-element-ByRef buffer convention as MTReadBytes, with SoundID choosing
    ''' the slot the new sound is stored in.
    ''' </summary>
    Declare Function STReadBytes Lib "stools.dll" Alias "STReadBytes" (ByVal SoundID As Integer, ByRef lpdword As Byte, ByVal MixCount As Integer) As Integer
    Declare Sub STPlay Lib "stools.dll" Alias "STPlay" (ByVal SoundID As Integer)
    Declare Sub STLoop Lib "stools.dll" Alias "STLoop" (ByVal SoundID As Integer)
    Declare Sub STStop Lib "stools.dll" Alias "STStop" (ByVal SoundID As Integer, ByVal Flags As Integer)

    Declare Sub STPitch Lib "stools.dll" Alias "STPitch" (ByVal SoundID As Integer, ByVal Value As Integer)
    Declare Sub STSetPitch Lib "stools.dll" Alias "STSetPitch" (ByVal SoundID As Integer, ByVal Value As Integer)
    Declare Function STGetPitch Lib "stools.dll" Alias "STGetPitch" (ByVal SoundID As Integer) As Integer
    Declare Sub STPan Lib "stools.dll" Alias "STPan" (ByVal SoundID As Integer, ByVal Value As Integer)
    Declare Sub STSetPan Lib "stools.dll" Alias "STSetPan" (ByVal SoundID As Integer, ByVal Value As Integer)
    Declare Sub STVolume Lib "stools.dll" Alias "STVolume" (ByVal SoundID As Integer, ByVal Value As Integer)
    Declare Sub STSetVolume Lib "stools.dll" Alias "STSetVolume" (ByVal SoundID As Integer, ByVal Value As Integer)
    Declare Function STGetPosition Lib "stools.dll" Alias "STGetPosition" (ByVal SoundID As Integer, ByVal CurrentSound As Integer) As Integer
    Declare Sub STSetPosition Lib "stools.dll" Alias "STSetPosition" (ByVal SoundID As Integer, ByVal CurrentSound As Integer, ByVal Value As Integer)
    Declare Function STGetBufferSize Lib "stools.dll" Alias "STGetBufferSize" (ByVal SoundID As Integer) As Integer
    '音声を再生する
    Public Sub PlayResSound(ByVal Index As Integer)
        STPlay(Index)
    End Sub
    Public Structure STHeader
        Dim dwBytes As Integer
        Dim wFormat As Short
        Dim wTracks As Short
        Dim wCount As Short
    End Structure
    Public Structure STPlayInfo
        ''' <summary>
        ''' The marshaller copies exactly 16 inline bytes here, which gives 128 bits, one per MIDI
        ''' key, as read by MTGetNoteBool.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> _
        Dim bbNote() As Byte
        Dim bbPC As Byte
        Dim bbCC As Byte
        Dim bbPan As Byte
        Dim bbRev As Byte
        Dim bbCos As Byte
        Dim bbVolume As Byte
        Dim bbPB As Short
        ''' <summary>
        ''' An array field in a structure starts as Nothing, so call this before using bbNote or
        ''' passing the structure to MTGetPlayInfo.
        ''' </summary>
        Public Sub Initialize()
            ReDim bbNote(15)
        End Sub


    End Structure
    '再生時間取得の引数
    Public Structure TrackTime
        Dim sm As Integer 'Start
        Dim ss As Integer
        Dim sf As Integer
        Dim lm As Integer 'Loop
        Dim ls As Integer
        Dim lf As Integer
    End Structure

    Public IDtoRes(20) As Integer
    Public MidiFile As String
    Public TrackNum As Integer 'Value Main Track
    '再生時間を取得する為の値
    Private TempTrackFrom As Integer
    Private TempTrackTo As Integer
    ''' <summary>
    ''' Declared without bounds, so it stays Nothing until something ReDims it.
    ''' </summary>
    Public TrackData() As TrackTime
    Public PauseData As TrackTime
    ''' <summary>
    ''' Index selects the resource, ID is the sound slot and Mix is forwarded as MixCount; an empty
    ''' resource array would fail when element 0 is taken.
    ''' </summary>
    Public Sub MakeWave(ByRef Index As Integer, ByRef ID As Integer, ByRef Mix As Short)
        '音声ファイルをバイト列に直し、
        'バイト列からサウンドを作成する
        Dim MyData() As Byte = Tool.LoadMyResData(Index)
        STReadBytes(ID, MyData(0), Mix)

    End Sub
    Public Sub OpenMidi(ByVal ID As Integer)
        ' The ID is stored before the zero check, so a request for silence is also recorded.
        Tool.PreIndex = ID
        If ID = 0 Then
            MTStop()
            Exit Sub
        End If

        'バイト列からMIDIを作成する
        If ID <= 8 Then
            Dim MyData() As Byte = Tool.LoadMyResData(30 + ID)
            Trace.Write(MTReadBytes(MyData(0)))
        End If
        '演奏ファイルをセット
        Select Case ID
            Case 1, 2, 4, 5, 6, _
            7, 8
                ' 15 * 256 = 3840 is the loop search value for every track except 3, which uses 0.
                MTSetLoopTop(15 * 256)
            Case 3
                MTSetLoopTop(0)
        End Select
        ' Return codes from the read and the play calls go only to trace output and never change
        ' the flow.
        Trace.Write(MTPlay())

    End Sub
    Public Sub PlayMidi()
        MTPlay()
    End Sub
    '音楽を停止する
    Public Sub StopMidi()
        MTStop()
    End Sub
    '再生可能なキーをを返す
    Public Sub MTGetNoteBool(ByRef SPI As STPlayInfo, ByRef PNB() As Boolean)
        ' The bit layout needs slots 0 to 127, so a smaller array is left untouched and no flags
        ' are set.
        If UBound(PNB) < 127 Then Exit Sub
        Dim i, j As Integer
        For i = 0 To 15
            For j = 0 To 7
                ' Bit j of byte i becomes key i*8+j; for example, bbNote(2) = 5 (binary 101) sets
                ' keys 16 and 18 True and key 17 False.
                If CLng(SPI.bbNote(i)) \ 2 ^ (j) Mod 2 = 1 Then
                    PNB(i * &H8 + j) = True
                Else
                    PNB(i * &H8 + j) = False
                End If
            Next
        Next

    End Sub
    '再生時間取得
    Public Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer


End Module
