''' <summary>
''' Draws a formation-selection screen on its own PictureBox laid over a caller's box, with a grid
''' of parties, a preview of one party's layout and two labels (back, decide). The constructor must
''' run first: it builds the hidden surface, the grid that paints into the same bitmap, and the
''' labels. ShowFormation then repaints the background, loads the grid rows for a set number and
''' draws the preview of the given party. Hovering a grid row previews that row's ID, and leaving a
''' row restores the current party. Checking a row makes it current and enables the decide label.
''' Clicking a label hides the surface and raises BackRequested or DecisionMade with CurrentPartyID.
''' </summary>
Public Class FormationPanel2

#Region "定義・ENUM"

    Private Const _Name As String = "編成"

#End Region

#Region "宣言"

    ''' <summary>戻る</summary>
    Public Event BackRequested As BackHandler
    ''' <summary>決定</summary>
    Public Event DecisionMade As DecideHandler


    ''' <summary>
    ''' The panel's own surface; its Image is the one bitmap that Display, ShowFormation and the
    ''' grid all draw into.
    ''' </summary>
    Private Dispose As PictureBox

    ''' <summary>
    ''' Index 0 is the back label and index 1 the decide label; each label's Tag holds this index.
    ''' </summary>
    Private Controls() As System.Windows.Forms.Label

#End Region

    ''' <summary>編成I/F初期表示処理</summary>
    Private Sub Display(Optional PartyID As Integer = 0)


        ' The preview is a 5×5 grid of 100×60 cells with 5 px gaps, starting at (550,200). The
        ' framed area is (100+5)*5+2-5 = 522 wide and (60+5)*5+2-5 = 322 high, starting 1 px
        ' before X and Y.
        Dim X As Integer = 550
        Dim Y As Integer = 200
        Dim minusX As Integer = 100
        Dim minusY As Integer = 60
        Dim marginX As Integer = 5
        Dim marginY As Integer = 5
        ' A header strip 400×60 at (550,100) holds up to three names, each on a 20 px line.
        Dim X1 = X
        Dim Y1 As Integer = 100
        Dim X2 = 400
        Dim H As Integer = 60


        Using g As Graphics = Graphics.FromImage(Dispose.Image)
            ' Repainting this region from the background bitmap erases the previous preview's
            ' cells and text before the new one is drawn.
            g.DrawImage(Painter.ImageStore.GetBitmap("編成"), X, Y, New Rectangle(X - 1, Y - 1, ((minusX + marginX) * 5) + 2 - marginX, ((minusY + marginY) * 5) + 2 - marginY), GraphicsUnit.Pixel)
            CommonUtils.DrawBorder(g, New Rectangle(X - 1, Y - 1, ((minusX + marginX) * 5) + 2 - marginX, ((minusY + marginY) * 5) + 2 - marginY), 1, Color.White)

            ' The name strip is cleared the same way, so a party with fewer names leaves no old
            ' text behind.
            g.DrawImage(Painter.ImageStore.GetBitmap("編成"), X1, Y1, New Rectangle(X1, Y1, X2, H), GraphicsUnit.Pixel)

            ' With PartyID 0 only the cleared background and frame remain.
            If PartyID > 0 Then 'パーティデータ
                Dim Col As Collection = Painter.IslandCatalog.SkillList()
                Dim Parties As Collection = Painter.IslandCatalog.QuestList()
                Dim p As FourteenFieldRecord = Painter.IslandCatalog.FindItem(PartyID)
                Dim pA As IntStringIntRecord

                ' Value4, Value5 and Value6 are looked up as monster IDs; a value of 0 or less
                ' skips that line.
                If p.Value4 > 0 Then
                    pA = Painter.IslandCatalog.FindMonster(p.Value4)

                    CommonUtils.DrawText(g, pA.Label, Painter.MediumFont, New RectangleF(X1, Y1, X2, 20), Color.White, StringAlignment.Near, StringAlignment.Near, True)
                End If

                If p.Value5 > 0 Then
                    pA = Painter.IslandCatalog.FindMonster(p.Value5)

                    CommonUtils.DrawText(g, pA.Label, Painter.MediumFont, New RectangleF(X1, Y1 + 20, X2, 20), Color.White, StringAlignment.Near, StringAlignment.Near, True)
                End If

                If p.Value6 > 0 Then
                    pA = Painter.IslandCatalog.FindMonster(p.Value6)

                    CommonUtils.DrawText(g, pA.Label, Painter.MediumFont, New RectangleF(X1, Y1 + 40, X2, 20), Color.White, StringAlignment.Near, StringAlignment.Near, True)
                End If

                ' Each member number i from 1 to p.Value2 is placed by the first SkillList row
                ' whose Second matches the party and whose Third is i. That row's Fourth and Fifth
                ' give the column and row, e.g. Fourth 2 and Fifth 1 give bX = 550+105*2 = 760 and
                ' bY = 200+65*1 = 265.
                For i As Integer = 1 To p.Value2
                    For Each sm As FiveFieldRow In Col
                        With sm
                            If .Second = PartyID AndAlso .Third = i Then
                                Dim bX As Integer = X + ((minusX + marginX) * .Fourth)
                                Dim bY As Integer = Y + ((minusY + marginY) * .Fifth)

                                CommonUtils.DrawBorder(g, New Rectangle(bX, bY, minusX, minusY), 1, Color.Aqua)

                                ' The member number sits in a 20 px wide strip at the cell's left
                                ' edge, and the buff labels start 15 px in.
                                CommonUtils.DrawText(g, CStr(.Third), Painter.MediumFont, New RectangleF(bX, bY, 20, minusY), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                                ' t counts the buff lines drawn in this cell, and each line sits
                                ' 15 px below the previous one, starting 4 px from the top.
                                Dim t = 0

                                For Each lp As QuadFieldRow In Parties
                                    If lp.Second = PartyID AndAlso lp.Third = i Then
                                        ' Odd buff values are drawn white and even ones red.
                                        If lp.Fourth Mod 2 = 1 Then
                                            CommonUtils.DrawText(g, Painter.Labels.StatBuffLabel(CType(lp.Fourth, GameLabels.StatBuff)), Painter.BodyFont, New RectangleF(bX + 15, bY + (t * 15) + 4, minusX, minusY), Color.White, StringAlignment.Near, StringAlignment.Near, True)
                                        Else
                                            CommonUtils.DrawText(g, Painter.Labels.StatBuffLabel(CType(lp.Fourth, GameLabels.StatBuff)), Painter.BodyFont, New RectangleF(bX + 15, bY + (t * 15) + 4, minusX, minusY), Color.Red, StringAlignment.Near, StringAlignment.Near, True)
                                        End If
                                        t += 1
                                    End If
                                Next
                                ' Only the first matching cell row is used for a member, so a
                                ' second row for the same member is never drawn.
                                Exit For
                            End If
                        End With

                    Next
                Next
            End If
        End Using


        ' Drawing straight into the Image does not repaint the control, so it is refreshed here.
        Dispose.Refresh()
    End Sub

    ''' <summary>
    ''' 部隊の表示開始
    ''' </summary>
    ''' <param name="SetNumber"></param>
    ''' <param name="PartyID">0の場合Noのみで検索し、１件目を取得</param>
    ''' <remarks></remarks>
    Public Sub ShowFormation(ByVal SetNumber As Integer, Optional ByVal PartyID As Integer = 0, Optional ByVal DeadFree As Boolean = False)
        With Dispose
            .Visible = True
            .Enabled = True
            .BringToFront()
            .Refresh()
        End With


        Using g As Graphics = Graphics.FromImage(Dispose.Image)
            ' The whole 1120×630 background is repainted, wiping the last grid contents and
            ' preview.
            g.DrawImage(Painter.ImageStore.GetBitmap("編成"), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
        End Using


        Dispose.Visible = True

        ' DecisionMade reports this value unless a checked grid row replaces it.
        Me.CurrentPartyID = PartyID

        ' With no party given, the decide label stays disabled until a row is checked.
        If PartyID = 0 Then
            Controls(1).Enabled = False
        Else
            Controls(1).Enabled = True
        End If


        ' The set number, party ID and DeadFree flag are handed through unchanged to build the
        ' rows.
        Dim listDatas As ArrayList = Painter.Expedition.BuildCharacterRows(SetNumber, PartyID, DeadFree)

        ' The grid is hidden first and shown again only when rows exist, so an empty result leaves
        ' it hidden.
        List.Visible = False


        If listDatas.Count > 0 Then
            List.LoadGrid(Painter.LocalText.GetGroupHeaders("陣形"), listDatas, True)
            List.Visible = True
            List.Refresh()
        End If


        ' The preview is drawn last so it sits over the freshly painted background.
        Display(CurrentPartyID)
    End Sub

    ''' <summary>
    ''' 部隊表示用
    ''' </summary>
    ''' <remarks></remarks>
    Private CurrentPartyID As Integer


    ''' <summary>編成I/Fコンストラクター
    ''' 
    ''' </summary>
    ''' <param name="target">ピクチャーボックス</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal target As PictureBox)

        ' An upper bound of 1 gives two elements, indices 0 and 1.
        Controls = New System.Windows.Forms.Label(1) {}

        Dispose = New PictureBox()

        ' The bitmap matches the target's size and becomes the shared drawing surface for the
        ' panel and the grid.
        Dim img As Bitmap = CommonUtils.CreateBitmap(target.Width, target.Height)


        Using g As Graphics = Graphics.FromImage(img)
            g.DrawImage(Painter.ImageStore.GetBitmap("編成"), 0, 0, New Rectangle(0, 0, img.Width, img.Height), GraphicsUnit.Pixel)
        End Using


        With Dispose
            .Location = New Point(0, 0)
            .Size = New Size(target.Width, target.Height)
            .Image = img
            ' The surface starts hidden and disabled, and ShowFormation turns it on.
            .Enabled = False
            .Visible = False
        End With

        target.Controls.Add(Dispose)

        ' The grid draws into Dispose.Image at (20,55) rather than owning its own bitmap.
        List = New GraphicalGrid(New Point(20, 55), Dispose.Image, False)

        With List
            .IsLocked = False
            .LiveUpdate = False
            .RowHeight = 21
            .VisibleRows = 21

            .SetScrollBackImage(Painter.ImageStore.GetBitmap("スクロール"))

            .Visible = False
        End With

        Dispose.Controls.Add(List)


        Dim Y As Integer = 600

        ' The back label sits at x 20 and the decide label at x 1000, both at y 600 and 120 px
        ' wide.
        Dim XXX() As Integer = {20, 1000}
        Dim YY As Integer = 120

        Dim txt As String() = {
            "戻る",
            "陣形決定"
        }


        For j As Integer = 0 To Controls.Count - 1

            Controls(j) = New Label()

            With Controls(j)
                .Location = New Point(XXX(j), Y)
                .Size = New Size(YY, 28) ' Mono のラベルは高さに収まらない行を描かないので、16pt の太字が入る高さ
                .TextAlign = ContentAlignment.MiddleCenter
                .ForeColor = Color.White
                .BackColor = Color.Transparent
                .Font = Painter.BoldTitleFont
                .Text = txt(j)
                ' The handlers read this Tag back to find the label's slot in Controls.
                .Tag = j
                AddHandler .MouseEnter, AddressOf ChangeForeColor_MouseEnter
                AddHandler .MouseLeave, AddressOf ChangeForeColor_MouseLeave
                AddHandler .MouseClick, AddressOf Controls_Click
            End With

            Dispose.Controls.Add(Controls(j))

        Next


    End Sub


    Private Sub ChangeForeColor_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        ' CType to Integer relies on Tag holding the index set in the constructor.
        Dim num As Integer = CType(CType(sender, Label).Tag, Integer)

        Controls(num).ForeColor = Color.Gold
    End Sub

    Private Sub ChangeForeColor_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        Dim num As Integer = CType(CType(sender, Label).Tag, Integer)

        Controls(num).ForeColor = Color.White
    End Sub

    Private Sub Controls_Click(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim num As Integer = CType(CType(sender, Label).Tag, Integer)

        ' The surface is hidden before either event is raised, so listeners see the screen already
        ' closed.
        Dispose.Visible = False

        Select Case num
            Case 0
                RaiseEvent BackRequested()
            Case 1
                RaiseEvent DecisionMade(CurrentPartyID)
        End Select

    End Sub

    Private Sub List_RowLeave() Handles List.RowLeave
        ' Leaving a hovered row brings the preview back to the current party.
        Display(CurrentPartyID)
    End Sub


    Private Sub List_SelectChanged(ByVal PositionNumber As Integer, ByVal RowNumber As Integer) Handles List.MouseRowChanged
        ' The hovered row's "ID" cell is converted with CInt, so text that is not a number throws.
        Display(CInt(List.GetCellTextByHeader(PositionNumber, "ID")))
    End Sub


    Private Sub List_SelectableChanged(ByVal PositionNumber As Integer, ByVal RowNumber As Integer) Handles List.RowSelected
        ' Unchecking any row resets the current party to 0 and disables decide.
        If List.IsRowChecked(PositionNumber) = True Then

            CurrentPartyID = CInt(List.GetCellTextByHeader(PositionNumber, "ID"))
            Controls(1).Enabled = True
        Else
            Controls(1).Enabled = False
            CurrentPartyID = 0
        End If
    End Sub

#Region "リスト"
    ''' <summary>リスト</summary>
    Private WithEvents List As GraphicalGrid
#End Region

    Public Delegate Sub BackHandler()

    ''' <summary>
    ''' LineID receives CurrentPartyID from the decide click.
    ''' </summary>
    Public Delegate Sub DecideHandler(LineID As Integer)
End Class
