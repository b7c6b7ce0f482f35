''' <summary>
''' Keeps an hours:minutes:seconds count that is read from text and written to text without zero
''' padding. AddSeconds adds a number of seconds with carries between the fields and caps hours at
''' 9999.
''' </summary>
Public Class ElapsedTime
    '{メンバー変数定義域}
    Private hours As Integer
    Private minutes As Integer
    Private seconds As Integer

    Public Function ToText() As String
        '{変数定義}
        Return CStr(hours) & ":" & CStr(minutes) & ":" & CStr(seconds)
    End Function

    Public Sub Reset()
        '{初期化}
        hours = 0
        minutes = 0
        seconds = 0
    End Sub

    ''' <summary>
    ''' Only text with exactly three colon-separated parts is applied; anything else leaves the
    ''' fields unchanged, and a non-numeric part makes CInt throw.
    ''' </summary>
    Public Sub Parse(ByVal text As String)
        Dim parts() As String = text.Split(":")
        If UBound(parts) = 2 Then
            hours = CInt(parts(0))
            minutes = CInt(parts(1))
            seconds = CInt(parts(2))
        End If
    End Sub

    ''' <summary>
    ''' Splits totalSeconds into h/m/s and then adds field by field with carry. From 0:59:50, adding
    ''' 75 gives 0/1/15; seconds 65 carry to 5 with minutes 2, and minutes 61 carry to 1 with an
    ''' extra hour, so the result is "1:1:5".
    ''' </summary>
    Public Function AddSeconds(ByVal totalSeconds As Long) As Object
        '{変数定義域}
        Dim TempHour As Integer
        Dim TempMin As Integer
        Dim TempSec As Integer

        TempHour = CInt(totalSeconds \ 3600)
        TempMin = CInt((totalSeconds - (3600 * TempHour)) \ 60)
        TempSec = CInt(totalSeconds Mod 60)

        '{処理域}
        If seconds + TempSec > 59 Then
            TempMin = TempMin + 1
            seconds = seconds + (TempSec - 60)
        Else
            seconds = seconds + TempSec
        End If

        If minutes + TempMin > 59 Then
            TempHour = TempHour + 1
            minutes = minutes + (TempMin - 60)
        Else
            minutes = minutes + TempMin
        End If

        hours = hours + TempHour

        If hours > 9999 Then
            hours = 9999
        End If

        Return CStr(hours) & ":" & CStr(minutes) & ":" & CStr(seconds)
    End Function
End Class
