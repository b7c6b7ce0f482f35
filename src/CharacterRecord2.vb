Partial Public Class CharacterRecord2

    ''' <summary>
    ''' The ten ProtectedLong fields are replaced with new instances on every ParseLine call, so
    ''' none carries over from an earlier line. labelValue is the only field held as a plain String,
    ''' and it is only overwritten, never reset.
    ''' </summary>
    Dim numberValue As ProtectedLong
    Dim labelValue As String
    Dim levelValue As ProtectedLong
    Dim unlockedValue As ProtectedLong
    Dim clearedValue As ProtectedLong
    Dim visitedValue As ProtectedLong
    Dim recruitedValue As ProtectedLong
    Dim markedValue As ProtectedLong
    Dim rankValue As ProtectedLong
    Dim scoreValue As ProtectedLong
    Dim costValue As ProtectedLong

    ''' <summary>
    ''' Needs at least 11 comma-separated fields. Fewer fields throw IndexOutOfRangeException, and a
    ''' non-numeric field throws InvalidCastException from CInt. Fields set before the failing one
    ''' keep their new values. Extra fields are ignored.
    ''' </summary>
    Public Sub ParseLine(ByVal line As String)

        ' Resetting comes first, so if a later CInt throws, every field after the failing one
        ' holds a fresh instance built with 0. Label keeps its earlier text unless str(1) was
        ' already assigned.
        InitializeFields("王国見聞録Ⅲ")

        ' A comma inside the label shifts every later field by one place.
        Dim str() As String = line.Split(","c)

        ' CInt accepts decimal text and rounds halves to even, so "2.5" becomes 2 and "3.5"
        ' becomes 4 rather than throwing.
        numberValue.SetValue(CInt(str(0)))
        ' Kept as plain text, not in a ProtectedLong.
        labelValue = str(1)

        ' Example: "5,Hero,3,1,0,1,0,0,2,120,40" gives Number 5, Level 3, IsUnlocked and IsVisited
        ' True, the other three flags False, Rank 2, Score 120 and Cost 40.
        levelValue.SetValue(CInt(str(2)))
        unlockedValue.SetValue(CInt(str(3)))

        ' Fields 4 to 7 feed IsCleared, IsVisited, IsRecruited and IsMarked, which compare the
        ' stored value with 1.
        clearedValue.SetValue(CInt(str(4)))
        visitedValue.SetValue(CInt(str(5)))
        recruitedValue.SetValue(CInt(str(6)))
        markedValue.SetValue(CInt(str(7)))

        rankValue.SetValue(CInt(str(8)))

        scoreValue.SetValue(CInt(str(9)))
        costValue.SetValue(CInt(str(10)))

    End Sub
    Public ReadOnly Property Number As Integer
        Get
            Return numberValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Label As String
        Get
            Return labelValue
        End Get
    End Property
    Public ReadOnly Property Level As Integer
        Get
            Return levelValue.GetValue
        End Get
    End Property
    ''' <summary>
    ''' Only a stored 1 counts as true, so 0, 2 or -1 all read as False. The same rule holds for the
    ''' four flags below.
    ''' </summary>
    Public ReadOnly Property IsUnlocked As Boolean
        Get
            Dim e As Boolean
            If unlockedValue.GetValue = 1 Then
                e = True
            Else
                e = False
            End If
            Return e
        End Get
    End Property
    Public ReadOnly Property IsCleared As Boolean
        Get
            Dim e As Boolean
            If clearedValue.GetValue = 1 Then
                e = True
            Else
                e = False
            End If
            Return e
        End Get
    End Property
    Public ReadOnly Property IsVisited As Boolean
        Get
            Dim e As Boolean
            If visitedValue.GetValue = 1 Then
                e = True
            Else
                e = False
            End If
            Return e
        End Get
    End Property
    Public ReadOnly Property IsRecruited As Boolean
        Get
            Dim e As Boolean
            If recruitedValue.GetValue = 1 Then
                e = True
            Else
                e = False
            End If
            Return e
        End Get
    End Property
    Public ReadOnly Property IsMarked As Boolean
        Get
            Dim e As Boolean
            If markedValue.GetValue = 1 Then
                e = True
            Else
                e = False
            End If
            Return e
        End Get
    End Property

    ''' <summary>
    ''' Rank, Score and Cost come from fields 8, 9 and 10 in that order, so a shifted line moves
    ''' each value into its neighbour's property.
    ''' </summary>
    Public ReadOnly Property Rank As Integer
        Get
            Return rankValue.GetValue
        End Get
    End Property

    Public ReadOnly Property Score As Integer
        Get
            Return scoreValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Cost As Integer
        Get
            Return costValue.GetValue
        End Get
    End Property
    ''' <summary>
    ''' Each ProtectedLong constructor gets the caller's string together with 0 and an empty string.
    ''' labelValue is not touched here, so it is set only by ParseLine.
    ''' </summary>
    Private Sub InitializeFields(ByRef value As String)
        numberValue = New ProtectedLong(value, 0, "")
        levelValue = New ProtectedLong(value, 0, "")
        unlockedValue = New ProtectedLong(value, 0, "")
        clearedValue = New ProtectedLong(value, 0, "")
        visitedValue = New ProtectedLong(value, 0, "")
        recruitedValue = New ProtectedLong(value, 0, "")
        markedValue = New ProtectedLong(value, 0, "")
        rankValue = New ProtectedLong(value, 0, "")
        scoreValue = New ProtectedLong(value, 0, "")
        costValue = New ProtectedLong(value, 0, "")
    End Sub
End Class
