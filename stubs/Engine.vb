' Stand-in for the native engine that the program hands its main window to at start
' (Engine.STInit(handle, 0), MainForm.vb) and closes at the end (Engine.STEnd()).
' The engine itself is not part of this source and can't be had here; this stand-in
' only remembers the handle and does nothing else.
Module Engine
    Private windowHandle As Integer

    Public Sub STInit(ByVal hWnd As Integer, ByVal flag As Integer)
        windowHandle = hWnd
    End Sub

    Public Sub STEnd()
        windowHandle = 0
    End Sub
End Module
