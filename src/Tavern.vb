''' <summary>
''' 酒場。この島に来ている仲間候補に会い、頼みごとをかなえると仲間になる
''' (GameWorld の仲間クエスト、酒場テーブル VisitorQuota)。
''' </summary>
Public Class Tavern
    Inherits ChoiceOverlay

    Private mVisitors As Collection
    ''' <summary>
    ''' One 160x160 character card per visitor, three per row. Tag is the zero-based card index;
    ''' the click handler adds one because Collection items start at 1.
    ''' </summary>
    Private mPanels(5) As PictureBox

    Private Sub RefreshPanels()
        For cnt As Integer = 0 To mPanels.Count - 1
            mPanels(cnt).Visible = False
        Next

        ' GetAvailableVisitors also marks the visitors as met.
        mVisitors = Painter.Finance.GetAvailableVisitors(Painter.CompanyState.CurrentIsland)
        If mVisitors.Count > 0 Then
            Dim cnt As Integer = 0
            For Each v As Row In mVisitors
                If cnt > mPanels.Count - 1 Then Exit For
                Painter.DrawShipDetail(mPanels(cnt), CInt(v.GetText(0)), DisplayBox, False, 0, GameLabels.SkillKind.None, Nothing, False)
                mPanels(cnt).Refresh()
                mPanels(cnt).Visible = True
                cnt += 1
            Next
        Else
            ' Nobody (left) to meet, so the overlay closes instead of showing an empty room.
            HideOverlay()
        End If
    End Sub

    Public Sub Show(kind As GameLabels.ActionKind, tileIndex As Integer)
        ShowBackdrop(True)

        If Painter.Finance.GetAvailableVisitors(Painter.CompanyState.CurrentIsland).Count = 0 Then
            PromptYesNo("今は誰もいないようだ", False)
        End If
        ' This runs after ShowBackdrop because the cards copy their background from
        ' DisplayBox.Image.
        RefreshPanels()
    End Sub

    Public Sub New(display As PictureBox)
        MyBase.New(display, "酒場", False, "", False)

        For i As Integer = 0 To mPanels.Count - 1
            mPanels(i) = New PictureBox
            With mPanels(i)
                .Location = New Point(300 + (i Mod 3) * 200, 80 + (i \ 3) * 200)
                .Size = New Size(160, 160)
                .Image = CommonUtils.CreateBitmap(160, 160)
                .Tag = i
                .Visible = False

                AddHandler .MouseClick, AddressOf Panel_MouseClick
            End With
            DisplayBox.Controls.Add(mPanels(i))
        Next
    End Sub

    ''' <summary>
    ''' Shows the visitor's current request. A gift (goods, money) or a showing (treasure,
    ''' equipment) is asked first; a record the company already has counts at once, since
    ''' CompleteVisitorRequest checks the requirement itself.
    ''' </summary>
    Private Sub Panel_MouseClick(sender As Object, e As MouseEventArgs)
        Dim num As Integer = CInt(CType(sender, PictureBox).Tag)
        Dim id As Integer = CInt(CType(mVisitors(num + 1), Row).GetText(0))
        Dim canFulfil As Boolean = False
        Dim request As String = Painter.Finance.GetVisitorRequestText(id, canFulfil)
        If request = "" Then Exit Sub

        Dim name As String = Painter.IslandCatalog.FindDialog(id).Label
        Dim result As String = ""

        If canFulfil Then
            If PromptYesNo("【" & name & "】" & vbCrLf & request, True) Then
                result = Painter.Finance.CompleteVisitorRequest(id)
            End If
        Else
            PromptYesNo("【" & name & "】" & vbCrLf & request, False)
            result = Painter.Finance.CompleteVisitorRequest(id)
        End If

        If result <> "" Then
            PromptYesNo(result, False)
        End If

        ShowBackdrop(True)
        RefreshPanels()
    End Sub

End Class
