' Lets the player manage one crew member's gear. Selecting a member records _memberId, enables the
' buttons and shows the current weapon, armour and three attack-effect slots. Each button asks
' Finance for a list of options, shows it with PromptChoiceList, applies the choice for _memberId,
' and redraws the labels and the member's slot card. An empty list only shows an empty confirm
' prompt. OnSelectionChanging clears the previous member when another is chosen, and
' ClearSelection or a deselection returns the buttons to their disabled default texts, while the
' action recovery button works without a member.
Partial Public Class FormationScreen
    Inherits FleetPanel
#Region "enum"
#Region "操作 lbWeapon lbArmer lbMedicine"
    Private WithEvents lbWeapon As HoverPictureBox
    Private WithEvents lbArmer As HoverPictureBox
    Private WithEvents lbMedicine As HoverPictureBox
    ''' <summary>
    ''' Three attack-effect slot buttons; each stores its index in Tag for the shared click handler.
    ''' </summary>
    Private lbSkillSlots(2) As HoverPictureBox
    Private WithEvents LearningAttackSkill As HoverPictureBox
    Private WithEvents LvUpSkill As HoverPictureBox
    Private WithEvents lbAPrecover As HoverPictureBox
#End Region
#End Region
    ''' <summary>
    ''' Member being edited; 0 when nobody is selected.
    ''' </summary>
    Private _memberId As Integer
    ''' <summary>
    ''' Toggles every member-dependent button and calls RenderOverlay after each Enabled change;
    ''' lbAPrecover is not touched. When disabling, the texts return to generic labels, and each
    ''' effect slot shows its activation rate from GetAbilityBonus.
    ''' </summary>
    Private Sub SetControlsEnabled(enabled As Boolean)
        lbWeapon.Enabled = enabled
        lbWeapon.RenderOverlay()
        lbArmer.Enabled = enabled
        lbArmer.RenderOverlay()
        lbMedicine.Enabled = enabled
        lbMedicine.RenderOverlay()

        For b As Integer = 0 To lbSkillSlots.Count - 1
            lbSkillSlots(b).Enabled = enabled
            lbSkillSlots(b).RenderOverlay()
        Next

        Me.LearningAttackSkill.Enabled = enabled
        Me.LearningAttackSkill.RenderOverlay()
        Me.LvUpSkill.Enabled = enabled
        Me.LvUpSkill.RenderOverlay()

        If Not enabled Then
            lbWeapon.Text = "武器"
            lbArmer.Text = "防具"
            For i As Integer = 0 To 2
                Me.lbSkillSlots(i).Text = "攻撃の追加効果" & i + 1 & "　発動" & Painter.Finance.GetAbilityBonus(i) & "%"
            Next
        End If
    End Sub
    ' 選んだ仲間の武器・防具と攻撃の追加効果を表示する
    Private Sub ShowMemberEquipment()
        ' Item names come from the member's Level and Rank fields. BuildSkillDetails returns a
        ' Collection, which is indexed from 1, hence i + 1 for slot i.
        Dim mn As PlayerSave = Painter.Finance.FindCharacter(_memberId)
        lbWeapon.Text = "武器　" & Painter.Finance.GetItemName(mn.Level)
        lbArmer.Text = "防具　" & Painter.Finance.GetItemName(mn.Rank)
        Dim details As Collection = Painter.Finance.BuildSkillDetails(_memberId)
        For i As Integer = 0 To 2
            Me.lbSkillSlots(i).Text = CType(details(i + 1), Row).GetText(0)
        Next
    End Sub
    ''' <summary>
    ''' Resets the base view, then puts the buttons back into their disabled state.
    ''' </summary>
    Public Sub ClearSelection()
        Me.ResetView()
        Me.SetControlsEnabled(False)
    End Sub
    ''' <summary>
    ''' Buttons are stacked in rows 30 px apart from y 55, at row index times LBS: weapon 0, armour
    ''' 1, effect slots 2 to 4, learn 5, level up 6, medicine 7 and action recovery 8. So medicine
    ''' sits at 55 + 30 × 7 = 265.
    ''' </summary>
    Public Sub New(display As PictureBox)
        MyBase.New(display, GameLabels.ProjectKind._装備, "編成", False, False)
        Dim MarginX As Integer = 20
        Dim MarginY As Integer = 55
        Dim LBW As Integer = 400
        Dim LBH As Integer = 22
        Dim LBS As Integer = 30
        lbWeapon = New HoverPictureBox(Me.Display) With {.Location = New Point(MarginX, MarginY + LBS * 0), .ImageSize = New Size(LBW, LBH), .TextFont = Painter.MediumFont, .TextColor = Color.White, .BorderColor = Color.White}
        lbWeapon.Text = "武器"
        lbWeapon.HoverColor = Color.Gold
        lbWeapon.TextAlignment = StringAlignment.Near
        lbWeapon.RenderOverlay()

        lbArmer = New HoverPictureBox(Me.Display) With {.Location = New Point(MarginX, MarginY + LBS * 1), .ImageSize = New Size(LBW, LBH), .TextFont = Painter.MediumFont, .TextColor = Color.White, .BorderColor = Color.White}
        lbArmer.Text = "防具"
        lbArmer.HoverColor = Color.Gold
        lbArmer.TextAlignment = StringAlignment.Near
        lbArmer.RenderOverlay()

        lbMedicine = New HoverPictureBox(Me.Display) With {.Location = New Point(MarginX, MarginY + LBS * 7), .ImageSize = New Size(LBW, LBH), .TextFont = Painter.MediumFont, .TextColor = Color.White, .BorderColor = Color.White}
        lbMedicine.Text = "薬を使う"
        lbMedicine.HoverColor = Color.Gold
        lbMedicine.TextAlignment = StringAlignment.Center
        lbMedicine.RenderOverlay()

        ' Array elements cannot be declared WithEvents, so each slot is wired to
        ' SkillSlot_MouseClick with AddHandler and identified by its Tag.
        For b As Integer = 0 To 2
            lbSkillSlots(b) = New HoverPictureBox(Me.Display) With {.Location = New Point(MarginX, MarginY + LBS * (2 + b)), .ImageSize = New Size(LBW, LBH), .TextFont = Painter.MediumFont, .TextColor = Color.White, .BorderColor = Color.White}
            lbSkillSlots(b).Text = "攻撃の追加効果" & b + 1
            lbSkillSlots(b).HoverColor = Color.Gold
            lbSkillSlots(b).TextAlignment = StringAlignment.Near
            lbSkillSlots(b).RenderOverlay()
            lbSkillSlots(b).Tag = b
            AddHandler lbSkillSlots(b).MouseClick, AddressOf SkillSlot_MouseClick
        Next

        LearningAttackSkill = New HoverPictureBox(Me.Display) With {.Location = New Point(MarginX, MarginY + LBS * 5), .ImageSize = New Size(LBW, LBH), .TextFont = Painter.MediumFont, .TextColor = Color.White, .BorderColor = Color.White}
        LearningAttackSkill.Text = "攻撃の追加効果を習得する"
        LearningAttackSkill.HoverColor = Color.Gold
        LearningAttackSkill.TextAlignment = StringAlignment.Center
        LearningAttackSkill.RenderOverlay()


        LvUpSkill = New HoverPictureBox(Me.Display) With {.Location = New Point(MarginX, MarginY + LBS * 6), .ImageSize = New Size(LBW, LBH), .TextFont = Painter.MediumFont, .TextColor = Color.White, .BorderColor = Color.White}
        LvUpSkill.Text = "攻撃の追加効果のレベルアップ"
        LvUpSkill.HoverColor = Color.Gold
        LvUpSkill.TextAlignment = StringAlignment.Center
        LvUpSkill.RenderOverlay()

        Me.lbAPrecover = New HoverPictureBox(Me.Display) With {.Location = New Point(MarginX, MarginY + LBS * 8), .ImageSize = New Size(LBW, LBH), .TextFont = Painter.MediumFont, .TextColor = Color.White, .BorderColor = Color.White}
        Me.lbAPrecover.Text = "行動力回復"
        Me.lbAPrecover.HoverColor = Color.Gold
        Me.lbAPrecover.TextAlignment = StringAlignment.Center

    End Sub
    ''' <summary>
    ''' Reads the slot index from Tag and lists the effects GetSkillRemovalOptions offers for that
    ''' slot. On a choice, it sets that effect into the slot and refreshes the labels.
    ''' </summary>
    Private Sub SkillSlot_MouseClick(sender As Object, e As MouseEventArgs)
        Dim TabNum As Integer = DirectCast(sender, PictureBox).Tag
        Dim SelectList As ArrayList
        SelectList = Painter.Finance.GetSkillRemovalOptions(_memberId, TabNum)
        If SelectList.Count > 0 Then
            Dim SkillNum As Integer = 0
            Dim sText As String = "セットする攻撃の追加効果を選択してください"
            Dim ListTitle As String = "セット追加効果"
            If PromptChoiceList(sText, SelectList, ListTitle, SkillNum, Nothing, "") Then
                Painter.Finance.SetSlotSkill(_memberId, SkillNum, TabNum)
                ShowMemberEquipment()
            End If
        Else
            PromptConfirm("", False)
        End If
    End Sub

    ''' <summary>
    ''' When a member is already selected and another is being selected, the previous slot is
    ''' cleared and redrawn first, so one member is edited at a time.
    ''' </summary>
    Private Sub OnSelectionChanging(CharaIndex As Integer, Enable As Boolean, ByRef ForceEnter As Boolean, ByRef ForceExit As Boolean) Handles MyBase.SelectionChanging
        If CountSelected() > 0 Then
            If Enable AndAlso _selectedSlot >= 0 Then
                Me._slotSelected(_selectedSlot) = False
                Me.RefreshSlot(_selectedSlot, 0, Nothing)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Follows the changed slot: selecting loads and shows that member's gear, and deselecting
    ''' clears _memberId and disables the buttons.
    ''' </summary>
    Private Sub OnSelectionChanged(CharaIndex As Integer) Handles MyBase.SelectionChanged
        If _slotSelected(CharaIndex) Then
            _memberId = _slotIds(CharaIndex)
            Me.SetControlsEnabled(True)
            ShowMemberEquipment()
        Else
            _memberId = 0
            Me.SetControlsEnabled(False)
        End If
    End Sub
    ''' <summary>
    ''' Armour choices come from GetAccessoryOptions and are stored through SetSecondaryWeapon; the
    ''' member's slot card is redrawn before the labels.
    ''' </summary>
    Private Sub lbArmer_MouseClick(sender As Object, e As MouseEventArgs) Handles lbArmer.MouseClick
        Dim SelectList As ArrayList = Painter.Finance.GetAccessoryOptions(_memberId)
        If SelectList.Count > 0 Then
            Dim SkillNum As Integer = 0
            Dim sText As String = "装備する防具を選んでください"
            Dim ListTitle As String = "装備防具リスト"
            If PromptChoiceList(sText, SelectList, ListTitle, SkillNum, Nothing, "") Then
                Painter.Finance.SetSecondaryWeapon(_memberId, SkillNum)
                Me.RefreshSlot(IndexOfSlot(_memberId), 0, Nothing)
                ShowMemberEquipment()
            End If
        Else
            PromptConfirm("", False)
        End If
    End Sub
    ''' <summary>
    ''' Weapon choices come from GetEquipmentOptions and are stored through SetPrimaryWeapon, then
    ''' the slot card and labels are redrawn.
    ''' </summary>
    Private Sub lbWeapon_MouseClick(sender As Object, e As MouseEventArgs) Handles lbWeapon.MouseClick
        Dim SelectList As ArrayList = Painter.Finance.GetEquipmentOptions(_memberId)
        If SelectList.Count > 0 Then
            Dim SkillNum As Integer = 0
            Dim sText As String = "装備する武器を選んでください"
            Dim ListTitle As String = "装備武器リスト"
            If PromptChoiceList(sText, SelectList, ListTitle, SkillNum, Nothing, "") Then
                Painter.Finance.SetPrimaryWeapon(_memberId, SkillNum)
                RefreshSlot(IndexOfSlot(_memberId), 0, Nothing)
                ShowMemberEquipment()
            End If
        Else
            PromptConfirm("", False)
        End If
    End Sub

    ''' <summary>
    ''' Lists the effects this member can learn; after a choice, the labels and then the slot card
    ''' are redrawn.
    ''' </summary>
    Private Sub LearningAttackSkill_MouseClick(sender As Object, e As MouseEventArgs) Handles LearningAttackSkill.MouseClick
        Dim SelectList As ArrayList = Painter.Finance.GetLearnableSkills(_memberId)
        If SelectList.Count > 0 Then
            Dim SkillNum As Integer = 0
            Dim sText As String = "獲得する攻撃の追加効果を選択してください"
            Dim ListTitle As String = "攻撃追加効果"
            If PromptChoiceList(sText, SelectList, ListTitle, SkillNum, Nothing, "") Then
                Painter.Finance.LearnSkill(_memberId, SkillNum)
                ShowMemberEquipment()
                RefreshSlot(IndexOfSlot(_memberId), 0, Nothing)
            End If
        Else
            PromptConfirm("", False)
        End If
    End Sub
    ''' <summary>
    ''' Lists the member's current effects from GetSkillDisplayList; the chosen one is raised by
    ''' UpgradeSkill, then the labels and slot card are redrawn.
    ''' </summary>
    Private Sub LvUpSkill_MouseClick(sender As Object, e As MouseEventArgs) Handles LvUpSkill.MouseClick
        Dim SelectList As ArrayList = Painter.Finance.GetSkillDisplayList(_memberId)
        If SelectList.Count > 0 Then
            Dim SkillNum As Integer = 0
            Dim sText As String = "レベルアップする攻撃の追加効果を選択してください"
            Dim ListTitle As String = "攻撃追加効果"
            If PromptChoiceList(sText, SelectList, ListTitle, SkillNum, Nothing, "") Then
                Painter.Finance.UpgradeSkill(_memberId, SkillNum)
                ShowMemberEquipment()
                RefreshSlot(IndexOfSlot(_memberId), 0, Nothing)
            End If
        Else
            PromptConfirm("", False)
        End If
    End Sub
    ''' <summary>
    ''' ApplyItemEffect returns the message shown to the player; only the member's slot card is
    ''' redrawn, not the gear labels.
    ''' </summary>
    Private Sub lbMedicine_MouseClick(sender As Object, e As MouseEventArgs) Handles lbMedicine.MouseClick
        Dim SelectList As ArrayList = Painter.Finance.GetCraftOptions(_memberId)
        If SelectList.Count > 0 Then
            Dim SkillNum As Integer = 0
            Dim sText As String = "どの薬を使用しますか?"
            Dim ListTitle As String = "薬消費"
            If PromptChoiceList(sText, SelectList, ListTitle, SkillNum, Nothing, "") Then
                Dim Str As String = Painter.Finance.ApplyItemEffect(_memberId, SkillNum)
                PromptConfirm(Str, False)
                RefreshSlot(IndexOfSlot(_memberId), 0, Nothing)
            End If
        Else
            PromptConfirm("", False)
        End If
    End Sub
    ''' <summary>
    ''' Uses GetCookingOptions with no member and applies the item with member id 0, then calls
    ''' ResetView for the whole panel instead of refreshing one slot.
    ''' </summary>
    Private Sub lbAPrecover_MouseClick(sender As Object, e As MouseEventArgs) Handles lbAPrecover.MouseClick
        Dim SelectList As ArrayList = Painter.Finance.GetCookingOptions()
        If SelectList.Count > 0 Then
            Dim SkillNum As Integer = 0
            Dim sText As String = "どの薬を使用しますか?"
            Dim ListTitle As String = "薬消費"
            If PromptChoiceList(sText, SelectList, ListTitle, SkillNum, Nothing, "") Then
                Dim Str As String = Painter.Finance.ApplyItemEffect(0, SkillNum)
                PromptConfirm(Str, False)
                Me.ResetView()
            End If
        Else
            PromptConfirm("", False)
        End If
    End Sub
End Class
