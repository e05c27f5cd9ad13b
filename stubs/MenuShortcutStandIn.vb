' Stand-in for the key pre-processing that Windows' message loop does in Application.DoEvents, compiled
' in only where the build is not for Windows (stubs/stubs.targets). MainLoop runs on DoEvents alone, and
' Mono's DoEvents dispatches key messages without handing them to ProcessCmdKey first, so the menu's
' shortcut keys (F1, F3 to F8, Ctrl+A, Ctrl+Q) would never reach it. A message filter, which Mono's
' DoEvents does call, hands each key press to the form's ProcessCmdKey, as Windows does. Once a modal
' box has closed, Mono sends key presses to no window (HWnd zero), where Windows has made the form
' active again: those go to the form, its shortcuts first, then its KeyDown.
Partial Class Win
    Implements IMessageFilter

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        Application.AddMessageFilter(Me)
    End Sub

    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        ' WM_KEYDOWN and WM_SYSKEYDOWN.
        If m.Msg <> &H100 And m.Msg <> &H104 Then Return False
        Dim ToNoWindow As Boolean = m.HWnd = IntPtr.Zero
        If ToNoWindow Then m.HWnd = Handle
        If ProcessCmdKey(m, CType(m.WParam.ToInt32(), Keys) Or ModifierKeys) Then Return True
        If ToNoWindow Then WndProc(m)
        Return ToNoWindow
    End Function
End Class
