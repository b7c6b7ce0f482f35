Imports System.Runtime.InteropServices

Public Class MouseClickPanel
    Inherits ChoiceOverlay

    ''' <summary>
    ''' These are flag values for the Win32 mouse_event call. A down flag followed by its up flag
    ''' makes one click of that button.
    ''' </summary>
    Private Const MOUSEEVENTF_LEFTUP As Integer = 4
    Private Const MOUSEEVENTF_LEFTDOWN As Integer = 2
    Private Const MOUSEEVENTF_RIGHTUP As Integer = 16
    Private Const MOUSEEVENTF_RIGHTDOWN As Integer = 8

    Private Shared Sub mouse_event(dwFlags As Integer, dx As Integer, dy As Integer, cButtons As Integer, dwExtraInfo As Integer)
        GraphicsHelpers.ReleaseMouseAtCursor(dwFlags)
    End Sub

    Public Sub New(display As PictureBox)
        MyBase.New(display, "埠頭", False, "", False)
    End Sub

    Public Event Pressed As MouseDownHandler
    Public Event Released As MouseUpHandler

    Public Delegate Sub MouseDownHandler()
    Public Delegate Sub MouseUpHandler()

End Class
