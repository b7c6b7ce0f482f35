Imports Game

' The enum values that the screens show, through GameLabels' own label functions.
Public Class LabelTests
    <Fact>
    Public Sub RemappedValuesShowTheLabelsTheirCallersMean()
        Dim labels As New GameLabels
        ' MapView's Buy, ShipyardScreen's 購入 and AntiqueShopPanel's buy_curios
        Assert.Equal("購入", labels.ActionKindLabel(GameLabels.ActionKind.Purchase))
        ' Painter's Appease and BountyBoard's 不満
        Assert.Equal("不満解消", labels.FacilityActionLabel(GameLabels.FacilityAction.ComplaintResolution))
        ' BountyBoard's 剣 ("剣、長剣")
        Assert.Equal("剣と長剣", labels.WeaponGroupLabel(GameLabels.WeaponGroup.SwordAndGreatsword))
        ' BattleSystem's LongSword
        Assert.Equal("長剣", labels.EquipmentKindLabel(GameLabels.EquipmentKind.Greatsword))
        ' GameWorld's 火傷, DungeonScreen's and BattleSystem's Burn
        Assert.Equal("火傷を負った", labels.StatusAilmentLabel(GameLabels.StatusAilment.Burned))
    End Sub
End Class
