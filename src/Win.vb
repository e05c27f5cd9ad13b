''' <summary>
''' Hosts the game window: its load handler reads zoom, wait, joystick, debug level and three tables
''' of five high scores and destruction ratios from mwar.ini beside the executable, falling back to
''' built-in defaults. The zoom and joystick menu handlers flip shared flags and write the new value
''' back to the ini, and the loader replays those same handlers to restore saved state. Menu
''' commands for pause, return to title, version and help act on game-wide state only when that
''' state allows, and closing the form stops music and frees GDI brushes before exiting.
''' </summary>
Friend Class Win
	Inherits System.Windows.Forms.Form

	Private Sub Win_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
		Select Case eventArgs.KeyCode
			Case System.Windows.Forms.Keys.Escape
				Me.Close()
		End Select
	End Sub

	Private Sub Win_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		'Startup
		Dim IniPath, StrV, StrS As String
		Dim I, count As Integer


		'Set ini file path
		IniPath = AddPath(My.Application.Info.DirectoryPath) & "mwar.ini"

		'Open ini file
		If Dir(IniPath) = "" Then
			'When undefined
			FileOpen(1, IniPath, OpenMode.Binary)
			FileClose()
		End If

		'Read Data
		count = Val(GTools.GetIni("Micro War", "Zoom", "1"))
		' Kakudai is forced to 1 first so the zoom handler, which toggles by 3 minus Kakudai,
		' moves it to 2 and enlarges the window.
		Kakudai = 1
		If count = 2 Then Call _mnuSettei_0_Click(New Object, New System.EventArgs())
		Inter = Cover(Val(GTools.GetIni("Micro War", "Wait", "17")), 0, 200)
		count = Val(GTools.GetIni("Micro War", "JoyStick", "1"))
		' The toggle flips CanJoy from the 0 just set to 1, so any nonzero saved value enables the
		' joystick.
		CanJoy = 0 : If count <> 0 Then Call _mnuSettei_2_Click(_mnuSettei_2, New System.EventArgs())
		count = Val(GTools.GetIni("Micro War", "MaxDebugLevel", "0"))
		' Only these three exact values raise MaxDebugLevel; any other value leaves it as it was.
		Select Case count
			Case 619783 : MaxDebugLevel = 1
			Case 973054 : MaxDebugLevel = 2
			Case 291034 : MaxDebugLevel = 3
		End Select
		DebugLevel = Cover(Val(GTools.GetIni("Micro War", "DebugLevel", "0")), 0, MaxDebugLevel)
		For I = 0 To 14
			StrS = CStr(Choose(I Mod 5 + 1, "1000000", "900000", "800000", "700000", "600000"))
			StrV = GTools.GetIni("Micro War", "HiScoreP" & CStr(I \ 5) & CStr(I Mod 5), StrS)
			If IsNumeric(StrV) Then HiScore(I \ 5, I Mod 5) = Val(StrV) Else HiScore(I \ 5, I Mod 5) = Choose((I Mod 5) + 1, 1000000, 900000, 800000, 700000, 600000)
			HiScoreName(I \ 5, I Mod 5) = GTools.GetIni("Micro War", "HiScoreN" & CStr(I \ 5) & CStr(I Mod 5), Choose((I Mod 5) + 1, "KON", "TRO", "OYM", "R.W", "MSA"))
			StrS = CStr(Choose(I Mod 5 + 1, "600", "550", "500", "450", "400"))
			StrV = GTools.GetIni("Micro War", "DestRatioP" & CStr(I \ 5) & CStr(I Mod 5), StrS)
			' Ratios are stored as tenths, so "550" loads as 55; a non-numeric entry falls back to
			' 60 down to 40 by rank.
			If IsNumeric(StrV) Then DestRatio(I \ 5, I Mod 5) = Val(StrV) / 10 Else DestRatio(I \ 5, I Mod 5) = Choose((I Mod 5) + 1, 60, 55, 50, 45, 40)
			DestRatioName(I \ 5, I Mod 5) = GTools.GetIni("Micro War", "DestRatioN" & CStr(I \ 5) & CStr(I Mod 5), Choose((I Mod 5) + 1, "KON", "TRO", "OYM", "R.W", "MSA"))
		Next
	End Sub

	Private Sub Win_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Resize
		If Me.WindowState = System.Windows.Forms.FormWindowState.Normal Then
			' The form is re-centred on the primary screen after every resize in Normal state; a
			' 1024-wide screen and a 656-wide form give Left 184.
			Me.Left = (System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2
			Me.Top = (System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2
		End If
	End Sub

	Private Sub Win_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
		'WindowClosing
		StopMidi()
		STEnd()
		' Selecting Brush(4) into TDc first ensures none of the brushes deleted next is still
		' selected into that device context.
		SelectObject(TDc, Brush(4))
		DeleteObject(Brush(0))
		DeleteObject(Brush(1))
		DeleteObject(Brush(2))
		timeEndPeriod(1)
		Application.Exit()
	End Sub

	Private Sub Picture1_Paint(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs) Handles Picture1.Paint
		' At the title screen, where PlayStage is 0, the paint event does not redraw the picture
		' box.
		If PlayStage <> 0 Then RefreshWindow(1)
	End Sub


	Private Sub _mnuSettei_0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _mnuSettei_0.Click
		'Change BGP
		If Kakudai = 1 Then
			Me.Picture1.Width = Me.Picture1.Width + 256
			Me.Picture1.Height = Me.Picture1.Height + 183
			Me.Width = Me.Width + 256
			Me.Height = Me.Height + 183
		Else
			Me.Picture1.Width = Me.Picture1.Width - 256
			Me.Picture1.Height = Me.Picture1.Height - 183
			Me.Width = Me.Width - 256
			Me.Height = Me.Height - 183
		End If
		' Toggles Kakudai between 1 and 2, and the size change above must match its current value
		' so the window grows only from 1 and shrinks only from 2.
		Kakudai = 3 - Kakudai
		Me._mnuSettei_0.Checked = (Kakudai = 2)
		WriteIni("Micro War", "Zoom", CStr(Kakudai))
		Me.Picture1.Refresh()
	End Sub

	Private Sub _mnuHelp_1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _mnuHelp_1.Click
		'Version
		If ActionFlag = 0 And PlayStage = 0 Then
			ActionFlag = 3
			If KeyU And MaxDebugLevel >= 1 Then
				ActionFlag = 4
			End If

			FlagTim = 0
		Else
			Call MsgBox("タイトル画面から見てね！", MsgBoxStyle.Information, "バージョン情報")
			Exit Sub
		End If
	End Sub

	Private Sub _mnuHelp_0_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _mnuHelp_0.Click
		'Help
		Dim FullPath As String

		'ヘルプファイルのフルパス取得
		'(カレントディレクトリのファイルとして指定)
		FullPath = My.Application.Info.DirectoryPath
		If Microsoft.VisualBasic.Strings.Right(FullPath, 1) <> "\" Then
			FullPath = FullPath & "\"
		End If
		FullPath = FullPath & "index.html"

		' The empty verb runs the file's default action, and the show command 1 opens it in a
		' normal window.
		ShellExecute(0, "", FullPath, "", "", 1)
	End Sub

	Private Sub _mnuSettei_1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _mnuSettei_1.Click
		'Wait
		Dim StrS As String

		StrS = InputBox("ウェイトの時間を0-200の間で入れてください。単位は1/1000sです。" & "普通は17程度です。。", "ウェイトの設定", CStr(Inter))
		' A cancelled or non-numeric entry leaves the current wait unchanged and writes nothing.
		If StrS = "" Then Exit Sub
		If Not IsNumeric(StrS) Then Exit Sub
		Inter = Cover(Val(StrS), 0, 200)
		WriteIni("Micro War", "Wait", CStr(Inter))
	End Sub

	Private Sub _mnuSettei_2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _mnuSettei_2.Click
		'JoyStick
		CanJoy = 1 - CanJoy
		Me._mnuSettei_2.Checked = (CanJoy > 0)
		WriteIni("Micro War", "JoyStick", CStr(CanJoy))
	End Sub

	Private Sub _mnuFile_1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _mnuFile_1.Click
		'Pause
		PauseProc()
	End Sub

	Private Sub _mnuFile_2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _mnuFile_2.Click
		'ToTitle
		Dim I As Integer

		NStop = False
		PlayStage = 0
		ActionFlag = 0 : FlagTim = 0
		ReplayMode = 0
		DE = 0 : Ld = 0
		For I = 0 To 10
			Eff(I) = 0
		Next
		For I = 0 To 5
			Eff2(I) = 0
		Next
		Call StopMidi()
		Call OpenMidi(0)
		PreIndex = 0
	End Sub

	Private Sub _mnuFile_3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _mnuFile_3.Click
		'Zihaku
		HP = 0
	End Sub

	Private Sub _mnuFile_5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _mnuFile_5.Click
		'EndProg
		Me.Close()
	End Sub
End Class
