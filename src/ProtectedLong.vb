' Holds a Long that is never kept in a plain field. Each write fills a byte buffer with random
' bytes, encrypts the value's decimal text with the stored key, and scatters the encrypted bytes
' to distinct random slots whose indexes are recorded in positions. Reading gathers those bytes
' back in order, decrypts them and parses the text. Increase and Decrease both go through GetValue
' and SetValue and clamp to Maximum and Minimum. The buffer needs at least as many slots as there
' are encrypted bytes, because each byte takes its own slot.
Imports System.Text

Public Class ProtectedLong
    '{クラス変数定義域}
    Private buffer() As Byte
    Private positions() As Integer
    Private cryptKey As String
    ''' <summary>
    ''' Fourteen nines; SetValue clamps every value to this and to minValue before encoding it.
    ''' </summary>
    Private maxValue As Long = 99999999999999
    Private minValue As Long = 0
    Private note As String


    '{method定義域}
    Public Sub Increase(ByVal amount As Long)
        Dim x As Long

        ' Each change decodes the current value and re-encodes the result, which also moves the
        ' bytes to new random slots.
        x = GetValue()

        '{Up}
        If x + amount > maxValue Then
            '{最大値exceed}
            SetValue(maxValue)
        Else
            SetValue(x + amount)
        End If

    End Sub

    Public Sub Decrease(ByVal amount As Long)
        Dim x As Long

        x = GetValue()

        '{Down}
        If x - amount < minValue Then
            '{最小値exceed}
            SetValue(minValue)
        Else
            SetValue(x - amount)
        End If

    End Sub

    Public Function GetValue() As Long
        '{処理域}
        '{乱数配列を読む}
        Dim i As Integer
        Dim first As Integer
        Dim last As Integer
        Dim decrypted() As Byte
        Dim text As String
        ' positions holds one entry per encrypted byte, so data gets the same size and is filled
        ' in write order.
        Dim data(UBound(positions)) As Byte

        first = 0
        last = UBound(positions)
        For i = first To last
            data(i) = buffer(positions(i))
        Next
        ' The decrypted bytes are read back as UTF-16 text because SetValue encoded the decimal
        ' string with Encoding.Unicode, and CLng then parses that text.
        decrypted = CommonUtils.DecryptBytes(data, cryptKey)
        '{byte arr を文字列に変換する}
        text = Encoding.Unicode.GetString(decrypted)
        '{文字列を整数値に変換する}
        Return CLng(text)
    End Function

    Public Sub SetValue(ByVal value As Long)
        '{初期化}
        Dim i As Integer
        Dim first As Integer
        Dim bytes() As Byte
        Dim encrypted() As Byte
        Dim index As Integer
        Dim duplicated As Boolean
        Dim start As Integer
        Dim p As Integer
        Dim last As Integer
        Dim slot As Integer


        first = 0
        last = UBound(buffer)
        '{初期化}
        For i = first To last
            ' Every call refills all slots with new values from CommonUtils.NextRandom, so the
            ' bytes of the previous value do not stay where they were.
            buffer(i) = CByte(CommonUtils.NextRandom(0, 255))
        Next

        If value > maxValue Then
            value = maxValue
        ElseIf value < minValue Then
            value = minValue
        End If
        ' For 1234 this is the text "1234" as UTF-16, which is 8 bytes before encryption.
        bytes = Encoding.Unicode.GetBytes(value.ToString())

        '{乱数を書き込む}
        encrypted = CommonUtils.EncryptBytes(bytes, cryptKey)
        ' positions is resized on each write because the encrypted length can vary with the number
        ' of digits in the value.
        ReDim positions(UBound(encrypted))

        p = 0
        last = UBound(encrypted)
        For index = p To last
            ' Keeps drawing slots until it finds one that no earlier byte of this value uses, so
            ' no encrypted byte overwrites another.
            Do
                duplicated = False

                slot = CommonUtils.NextRandom(0, UBound(buffer))

                start = 0
                If index > 0 Then
                    '{重複チェック}
                    For i = start To index - 1
                        If positions(i) = slot Then
                            duplicated = True
                            Exit For
                        End If
                    Next
                End If
            Loop While duplicated = True

            buffer(slot) = encrypted(index)
            positions(index) = slot

        Next
    End Sub

    ''' <summary>
    ''' ReDim buffer(size) makes size + 1 slots, while the other constructor makes 251; the key is
    ''' stored before SetValue runs because SetValue needs it.
    ''' </summary>
    Public Sub New(ByVal size As Integer, ByRef key As String, Optional ByVal initialValue As Long = 0, Optional ByVal text As String = "")
        '{初期化}
        ReDim buffer(size)
        cryptKey = key
        note = text
        SetValue(initialValue)

        '{乱数を書き込む}
    End Sub

    Public Sub New(ByRef key As String, Optional ByVal initialValue As Long = 0, Optional ByVal text As String = "")
        '{初期化}
        ReDim buffer(250)
        cryptKey = key
        note = text
        SetValue(initialValue)
        '{乱数を書き込む}
    End Sub

    Public Property Maximum() As Long
        Get
            Return maxValue
        End Get
        Set(ByVal Value As Long)
            maxValue = Value
        End Set
    End Property

    Public Property Minimum() As Long
        Get
            Return minValue
        End Get
        Set(ByVal Value As Long)
            minValue = Value
        End Set
    End Property

End Class
