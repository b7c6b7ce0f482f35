''' <summary>
''' Shows up to eleven clickable panels on the harbor board. For the request kind, the current
''' island's deliveries come first, followed by open offers, with mDeliveries marking the split.
''' ShowPort sets the kind and calls RefreshPanels, which rebuilds mEntries and redraws every panel.
''' Hovering a panel marks its entry on a mini-map. Clicking either completes a delivery or, after a
''' gold check and confirmation, accepts an offer, then rebuilds the board; each panel's Tag leads
''' back to its entry.
''' </summary>
Public Class HarborPanel
    Inherits ChoiceOverlay

    Private mKind As GameLabels.ActionKind
    Private mPortIndex As Integer

    Private mEntries As Collection
    ''' <summary>Entries before this index are accepted requests to deliver here; the rest are offers.</summary>
    Private mDeliveries As Integer
    ''' <summary>
    ''' The upper bound is 10, so there are eleven panels; entries beyond the eleventh are not
    ''' shown.
    ''' </summary>
    Private mPanels(10) As PictureBox
    ''' <summary>
    ''' Rebuilds the board: hides every panel, then for the request kind reloads mEntries with
    ''' deliveries first and offers after. It draws one panel per entry over a copy of the backdrop
    ''' beneath it. An empty board closes the overlay, and other kinds leave all panels hidden.
    ''' </summary>
    Private Sub RefreshPanels()
        For cnt As Integer = 0 To mPanels.Count - 1
            mPanels(cnt).Visible = False
        Next

        Select Case mKind
            Case GameLabels.ActionKind.Request

                mEntries = Painter.WorldState.GetRequestsByRegion(Painter.CompanyState.CurrentIsland)
                mDeliveries = mEntries.Count
                ' The offers to accept follow the deliveries on the same board.
                For Each k As AttributeStats In Painter.WorldState.GetOffers()
                    mEntries.Add(k)
                Next
                If mEntries.Count > 0 Then
                    Dim cnt As Integer = 0
                    For Each k As AttributeStats In mEntries
                        If cnt > mPanels.Count - 1 Then Exit For
                        With mPanels(cnt)
                            Using gr As Graphics = Graphics.FromImage(mPanels(cnt).Image)
                                gr.DrawImage(DisplayBox.Image, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
                                Painter.DrawDeliveryPanel(gr, k, cnt < mDeliveries)
                            End Using
                            .Refresh()
                            .Visible = True
                        End With
                        cnt += 1
                    Next
                Else
                    HideOverlay()
                End If

        End Select

    End Sub
    Public Sub ShowPort(kind As GameLabels.ActionKind, portId As Integer)
        ShowBackdrop(True)
        ' mKind must be set before RefreshPanels, which picks what to show from it.
        mKind = kind

        mPortIndex = Painter.WorldState.GetSlotKey(Painter.CompanyState.CurrentIsland, portId)

        RefreshPanels()

    End Sub

    Public Sub New(display As PictureBox)
        MyBase.New(display, "埠頭", False, "変更する", False)

        Dim kin As Integer = 3

        Dim pic(mPanels.Count - 1) As Bitmap
        For i As Integer = 0 To mPanels.Count - 1
            pic(i) = CommonUtils.CreateBitmap(250, 100)
            mPanels(i) = New PictureBox
            With mPanels(i)
                ' Three columns 300 pixels apart and rows 120 apart: panel 4 sits at (550, 170),
                ' and panels 9 and 10 form a short fourth row.
                .Location = New Point(250 + (i Mod kin) * 300, 50 + (i \ kin) * 120)
                .Size = New Size(pic(i).Width, pic(i).Height)
                .Image = pic(i)
                ' Tag holds the zero-based index the mouse handlers use to find the entry.
                .Tag = i
                .Visible = False

                AddHandler .MouseEnter, AddressOf Panel_MouseEnter
                AddHandler .MouseLeave, AddressOf Panel_MouseLeave
                AddHandler .MouseClick, AddressOf Panel_MouseClick
            End With
            DisplayBox.Controls.Add(mPanels(i))
        Next
    End Sub
    Private Sub Panel_MouseEnter(sender As Object, e As EventArgs)
        ' Mono delivers the enter and leave of a panel that RefreshPanels has already hidden, whose
        ' entry may be gone from mEntries: a hidden panel is passed over.
        If Not CType(sender, PictureBox).Visible Then Exit Sub
        Dim num As Integer = CType(sender, PictureBox).Tag
        ' mEntries is a one-based Collection, so panel 0 maps to mEntries(1).
        Dim hz As AttributeStats = mEntries(num + 1)

        Select Case mKind
            Case GameLabels.ActionKind.Request
                Using g1 As Graphics = Graphics.FromImage(DisplayBox.Image)
                    ' Marks the entry's Attribute05 on the current island's mini-map; MouseLeave
                    ' redraws it with no mark.
                    Painter.DrawMiniMap(g1, mPanels(0).Left, 430, Painter.CompanyState.CurrentIsland, hz.Attribute05, "埠頭", 0)
                End Using
                DisplayBox.Refresh()
        End Select
    End Sub
    Private Sub Panel_MouseLeave(sender As Object, e As EventArgs)
        If Not CType(sender, PictureBox).Visible Then Exit Sub
        Dim num As Integer = CType(sender, PictureBox).Tag
        Dim hz As AttributeStats = mEntries(num + 1)

        Select Case mKind
            Case GameLabels.ActionKind.Request
                Using g1 As Graphics = Graphics.FromImage(DisplayBox.Image)
                    Painter.DrawMiniMap(g1, mPanels(0).Left, 430, 0, 0, "埠頭", 0)
                End Using
                DisplayBox.Refresh()
        End Select
    End Sub
    Private Sub Panel_MouseClick(sender As Object, e As MouseEventArgs)
        Dim num As Integer = CType(sender, PictureBox).Tag
        Dim hz As AttributeStats = mEntries(num + 1)

        Select Case mKind
            Case GameLabels.ActionKind.Request
                ' zr stays empty only when the player declines the offer prompt. Every other
                ' branch sets a message, which is then shown and triggers a full redraw.
                Dim zr As String = ""
                ' Panels below mDeliveries are deliveries, and the rest map to offers by num -
                ' mDeliveries, e.g. with two deliveries panel 3 is offer 1.
                If num < mDeliveries Then
                    zr = Painter.WorldState.CompleteRequest(hz.Attribute01)
                ElseIf hz.Attribute11 > Painter.CompanyState.Gold Then
                    zr = "お金が足りません"
                ElseIf PromptYesNo(Painter.WorldState.DescribeOffer(hz) & vbCrLf & "この依頼を請けますか？", True) Then
                    ' ResolveOffer takes the offer's zero-based place in GetOffers and charges its fee.
                    Painter.WorldState.ResolveOffer(num - mDeliveries)
                    zr = "依頼を請けました"
                End If
                ' Only a non-empty message from CompleteRequest is shown, after which the backdrop and
                ' panels are redrawn to reflect the change.
                If zr <> "" Then
                    PromptYesNo(zr, False)
                    ShowBackdrop(True)

                    ' mEntries is rebuilt here, so panel indices may now point at different
                    ' entries.
                    RefreshPanels()
                End If
        End Select

    End Sub

End Class
