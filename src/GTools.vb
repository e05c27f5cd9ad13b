' Shared helpers for the rest of the program: Win32 declarations for ini profile files, joystick
' input, MCI sound and the file-open dialog, plus string routines that split paths, file names and
' extensions. GetIni and WriteIni both build their file path with AddPath from the executable's
' folder, so they read and write the same mwar.ini next to the program. The public fields JI, JIE,
' CanJoy, CanWav and WaveID hold state for other code to fill and read. GetMIDFileName fills an
' OPENFILENAME structure, shows the dialog and returns the buffer the dialog wrote into.
Imports System.Runtime.InteropServices

Friend Module GTools
'画面系
Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
Private Declare Function BitBlt Lib "gdi32" (ByVal hDestDC As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As Integer, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As Integer) As Integer
	'キー系
	Public Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As Integer) As Short
	Public JI as JOYINFO
	Public JIE as JOYINFOEX
	Public Declare Function joyGetPosEx Lib "winmm.dll" (ByVal uJoyID As Integer, ByRef pji As JOYINFOEX) As Integer
	Public CanJoy as Integer
	'サウンド系
	Public Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer
	Public CanWav as Integer
	Public WaveID(5) as Integer
	Private MidiFile as string

	'ファイル選択ダイアログ
	Public Declare Function GetOpenFileName Lib "comdlg32.dll" Alias "GetOpenFileNameA" (ByRef pOpenfilename As OPENFILENAME) As Integer

	Public Structure JOYINFO
		Public wXpos As Short
		Public wYpos As Short
		Public wZpos As Short
		Public wButtons As Short
	End Structure

	''' <summary>
	''' The field order and sizes match winmm's JOYINFOEX layout, and dwSize must hold the structure
	''' size before the structure is passed to joyGetPosEx.
	''' </summary>
	Public Structure JOYINFOEX
		Public dwSize As Integer
		Public dwFlags As Integer
		Public dwXpos As Integer
		Public dwYpos As Integer
		Public dwZpos As Integer
		Public dwRpos As Integer
		Public dwUpos As Integer
		Public dwVpos As Integer
		Public dwButtons As Integer
		Public dwButtonNumber As Integer
		Public dwPOV As Integer
		Public dwReserved1 As Integer
		Public dwReserved2 As Integer
	End Structure

	''' <summary>
	''' The field order must match comdlg32's structure because the structure is marshalled ByRef to
	''' GetOpenFileName.
	''' </summary>
	Public Structure OPENFILENAME
		Public lStructSize As Integer
		Public hwndOwner As Integer
		Public hInstance As Integer
		Public lpstrFilter As String
		Public lpstrCustomFilter As String
		Public nMaxCustFilter As Integer
		Public nFilterIndex As Integer
		Public lpstrFile As String
		Public nMaxFile As Integer
		Public lpstrFileTitle As String
		Public nMaxFileTitle As Integer
		Public lpstrInitialDir As String
		Public lpstrTitle As String
		Public Flags As Integer
		Public nFileOffset As Short
		Public nFileExtension As Short
		Public lpstrDefExt As String
		Public lCustData As Integer
		Public lpfnHook As Integer
		Public lpTemplateName As String
	End Structure

	''' <summary>
	''' Scans backward for the last backslash and returns what follows it, for example "C:\a\b.mid"
	''' gives "b.mid". A string with no backslash, or one that ends in a backslash, gives "".
	''' </summary>
	Public Function TakeAwayPath(ByRef PathN As String) As String
		Dim Count As Integer
		Count = Len(PathN)
		Do While Count >= 1
			If Mid(PathN, Count, 1) = "\" Then
				TakeAwayPath = Right(PathN, Len(PathN) - Count)
				Exit Function
			End If
			Count = Count - 1
		Loop
		TakeAwayPath = ""
	End Function

	''' <summary>
	''' Returns the text before the last backslash, for example "C:\a\b.mid" gives "C:\a". The loop
	''' stops at position 2, so a backslash only in position 1 gives "".
	''' </summary>
	Public Function GetPath(ByRef PathN As String) As String
		Dim Count As Integer
		Count = Len(PathN)
		Do While Count >= 2
			If Mid(PathN, Count, 1) = "\" Then
				GetPath = Left(PathN, Count - 1)
				Exit Function
			End If
			Count = Count - 1
		Loop
		GetPath = ""

	End Function


'API宣言 iniファイルの作成&読み込み
	Public Function GetIni(ByRef AppName As String, ByRef Key As String, ByRef [Default] As String) As String
	Dim n As Integer, ss As String, buf As String
	ss = AddPath(My.Application.Info.DirectoryPath) & "mwar.ini"
	' The API writes the value and a terminating null into this 255-space buffer. Trim drops the
	' padding, and cutting at the first Chr(0) removes the terminator.
	buf = New String(" "c, 255)
	GetPrivateProfileString(AppName, Key, [Default], buf, 255, ss)
	buf = Trim(buf)
	n = InStr(buf, Chr(0))
	If n Then buf = Left(buf, n - 1)
	GetIni = buf
	End Function

	Public Sub WriteIni(ByRef AppName As String, ByRef Key As String, ByRef WriteText As String)
		Dim ss As String
		ss = AddPath(My.Application.Info.DirectoryPath) & "mwar.ini"
		WritePrivateProfileString(AppName, Key, WriteText, ss)

	End Sub


'ファイルの拡張子を取り出す
	Public Function ExExtension(ByRef FileName As String) As String
		Dim Count As Integer
		Count = Len(FileName)
		Do While Count >= 1
			If Mid(FileName, Count, 1) = "." Then
				ExExtension = Right(FileName, Len(FileName) - Count + 1)
				Exit Function
			End If
			Count = Count - 1
		Loop
		ExExtension = ""
	End Function


'文字を削除する
	Public Function LeftWord(ByRef Text As String, ByRef Length As Integer) As String

		' Drops Length characters from the end, for example ("abcde", 2) gives "abc".
		LeftWord = Left(Text, Len(Text) - Length)
	End Function

	Public Function RightWord(ByRef Text As String, ByRef Length As Integer) As String

		' Drops Length characters from the start, for example ("abcde", 2) gives "cde".
		RightWord = Right(Text, Len(Text) - Length)
	End Function

'リソースファイル読み込んでファイルに書き出す
	Public Sub MakeFileFromRes(ByRef Index As Integer, ByRef FileName As String)
		Dim RB() As Byte
		Dim Count As Integer
		RB = LoadMyResData(Index)
		' An existing file is deleted first, so that a longer old file leaves no bytes after the
		' new data.
		If Dir(FileName) <> "" Then Kill(FileName)
		FileOpen(1, FileName, OpenMode.Binary)
		For Count = 0 To UBound(RB)
			' Each byte is written at the next position in file number 1. FileClose with no
			' arguments then closes every open file.
			FilePut(1, RB(Count))
		Next
		FileClose()
	End Sub

'パス名の末尾に\の無いときにつける
Public Function AddPath(ByRef PathName as String ) As string
	' For example, "C:\a" gives "C:\a\". An empty string gives "\".
	If Right(PathName,1) <> "\" Then
		AddPath = PathName & "\"
	Else
		AddPath = PathName
	End If
End Function

	'////////////////////////////////////////////////////////////////////////////////
	'///　ファイル選択ダイアログを表示　戻り値は選択されたファイル名
	'///　InitDirは初期フォルダを示します　ディレクトリが与えられない時
	'///　カレントディレクトリが表示されます。
	'////////////////////////////////////////////////////////////////////////////////

	Public Function GetMIDFileName(ByRef InitDir As String) As String
		Dim O As OPENFILENAME
		With O
			.lStructSize = Marshal.SizeOf(O)
			.hwndOwner = 0&
			.lpstrInitialDir = InitDir
			.hInstance = Marshal.GetHINSTANCE(Reflection.Assembly.GetExecutingAssembly.GetModules()(0)).ToInt32
			.lpstrFilter = "MIDファイル" & vbNullChar & "*.mid" & vbNullChar
			.nFilterIndex = 1
			' The dialog writes the chosen path into this 512-character null buffer, and nMaxFile
			' must state the same length.
			.lpstrFile = New String(Chr(0), 512)
			.nMaxFile = 512
			.lpstrTitle = "画像ファイル名"
			' These are the well-known OFN flags: hide read-only, file must exist, Explorer style
			' and long names.
			.Flags = &H4 Or &H1000 Or &H80000 Or &H200000
			.lpstrDefExt = "mid"
			GetOpenFileName(O)
		End With
		Return O.lpstrFile
	End Function
End Module
