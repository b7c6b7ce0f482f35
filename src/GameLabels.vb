''' <summary>
''' 列挙体
''' </summary>
Public Class GameLabels

    ''' <summary>
    ''' Returns the display text for each of the ten StatBuff members, one case per member. A buff
    ''' added to the enum shows as blank until a case is added here too.
    ''' </summary>
    Public Function StatBuffLabel(kind As StatBuff) As String
        ' Every label method in this class follows this shape. The result starts as the empty
        ' string, and the Select Case overwrites it only for a listed member. Any unlisted value
        ' comes back as "" rather than raising an error. That includes zero for an enum whose
        ' members start at 1, or an integer outside the enum that has been cast to it. For
        ' example, CType(0, StatBuff) matches no case and returns "".
        Dim result As String = ""
        Select Case kind
            Case StatBuff.AttackUp
                result = "攻撃アップ"
            Case StatBuff.AttackDown
                result = "攻撃ダウン"
            Case StatBuff.DefenseUp
                result = "防御アップ"
            Case StatBuff.DefenseDown
                result = "防御ダウン"
            Case StatBuff.SpeedUp
                result = "早さアップ"
            Case StatBuff.SpeedDown
                result = "早さダウン"
            Case StatBuff.AccuracyUp
                result = "命中アップ"
            Case StatBuff.AccuracyDown
                result = "命中ダウン"
            Case StatBuff.EvasionUp
                result = "回避アップ"
            Case StatBuff.EvasionDown
                result = "回避ダウン"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has one case for each category from RawMaterial (1) to Ornament (4). The parameter is typed
    ''' as the enum, so a caller holding a stored Integer converts it with CType first, and any
    ''' number outside 1 to 4 gives the empty result.
    ''' </summary>
    Public Function ItemCategoryLabel(kind As ItemCategory) As String
        Dim result As String = ""
        Select Case kind
            Case ItemCategory.RawMaterial
                result = "原材料"
            Case ItemCategory.Food
                result = "食料"
            Case ItemCategory.DailyGoods
                result = "日用品"
            Case ItemCategory.Ornament
                result = "装飾品"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' TagKind has 21 members, numbered 1 to 21, and each has a case here. TagKind.ExplorationUp
    ''' (18) produces the same text as ExplorationEvent.ExplorationUp (4), so the displayed string
    ''' alone cannot tell which enum a value came from.
    ''' </summary>
    Public Function TagKindLabel(kind As TagKind) As String
        Dim result As String = ""
        Select Case kind
            Case TagKind.Mineral
                result = "鉱物"
            Case TagKind.Animal
                result = "動物"
            Case TagKind.Grass
                result = "草"
            Case TagKind.CookedDish
                result = "加熱料理"
            Case TagKind.FermentedFood
                result = "発酵食品"
            Case TagKind.Dessert
                result = "デザート"
            Case TagKind.IngredientDish
                result = "素材料理"
            Case TagKind.BuildingMaterial
                result = "建材"
            Case TagKind.Tool
                result = "道具"
            Case TagKind.LifeGoods
                result = "生活品"
            Case TagKind.Clothing
                result = "衣類"
            Case TagKind.Decor
                result = "装飾"
            Case TagKind.Jewelry
                result = "宝飾"
            Case TagKind.Tree
                result = "樹木"
            Case TagKind.ActionPower
                result = "行動力"
            Case TagKind.AllyExpUp
                result = "仲間の経験値アップ"
            Case TagKind.FormationExpUp
                result = "陣形経験値アップ"
            Case TagKind.ExplorationUp
                result = "探索アップ"
            Case TagKind.ConstructionUp
                result = "建設アップ"
            Case TagKind.NegotiationUp
                result = "交渉アップ"
            Case TagKind.ResearchUp
                result = "研究アップ"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has seven cases for Cabin (1) through SuiteRoom (7). Laboratory (4) produces the same text
    ''' as AchievementStat.Laboratory (10), so matching on the label and matching on the number give
    ''' different results across the two enums.
    ''' </summary>
    Public Function RoomTypeLabel(kind As RoomType) As String
        Dim result As String = ""
        Select Case kind
            Case RoomType.Cabin
                result = "船室"
            Case RoomType.Fridge
                result = "冷蔵庫"
            Case RoomType.Safe
                result = "金庫"
            Case RoomType.Laboratory
                result = "研究室"
            Case RoomType.SecondClassRoom
                result = "二等客室"
            Case RoomType.FirstClassRoom
                result = "一等客室"
            Case RoomType.SuiteRoom
                result = "特等客室"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has three cases, Coast 1, Plain 2 and Mountain 3. A TerrainType left at its default of 0
    ''' displays as "".
    ''' </summary>
    Public Function TerrainTypeLabel(kind As TerrainType) As String
        Dim result As String = ""
        Select Case kind
            Case TerrainType.Coast
                result = "海岸"
            Case TerrainType.Plain
                result = "平地"
            Case TerrainType.Mountain
                result = "山"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Covers all twenty FacilityType members, Mine (1) to Labyrinth (20). Arena (13) shares its
    ''' text with ProjectKind.Arena (9), so the two enums agree in wording but not in number.
    ''' </summary>
    Public Function FacilityTypeLabel(kind As FacilityType) As String
        Dim result As String = ""
        Select Case kind
            Case FacilityType.Mine
                result = "鉱山"
            Case FacilityType.Farm
                result = "農場"
            Case FacilityType.Orchard
                result = "果樹園"
            Case FacilityType.Ranch
                result = "牧場"
            Case FacilityType.GatheringHut
                result = "採取小屋"
            Case FacilityType.Factory
                result = "工場"
            Case FacilityType.ProcessingPlant
                result = "加工場"
            Case FacilityType.Workshop
                result = "工房"
            Case FacilityType.Market
                result = "市場"
            Case FacilityType.Bank
                result = "銀行"
            Case FacilityType.Shipyard
                result = "造船所"
            Case FacilityType.Tavern
                result = "酒場"
            Case FacilityType.Arena
                result = "闘技場"
            Case FacilityType.Smithy
                result = "鍛冶屋"
            Case FacilityType.AgencyOffice
                result = "代行屋"
            Case FacilityType.AntiqueShop
                result = "骨董屋"
            Case FacilityType.Government
                result = "行政府"
            Case FacilityType.TouristSite
                result = "観光施設"
            Case FacilityType.Harbor
                result = "港"
            Case FacilityType.Labyrinth
                result = "迷宮"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has five cases, Figurehead 1 to YardSail 5. MainSail (4) and YardSail (5) have separate
    ''' texts, so the two sail kinds show differently.
    ''' </summary>
    Public Function ShipPartLabel(kind As ShipPart) As String
        Dim result As String = ""
        Select Case kind
            Case ShipPart.Figurehead
                result = "船首像"
            Case ShipPart.Plank
                result = "板"
            Case ShipPart.Crest
                result = "紋章"
            Case ShipPart.MainSail
                result = "縦帆"
            Case ShipPart.YardSail
                result = "横帆"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Material (1) comes first. The sword, spear and bow kinds take 2 to 7, and Clothes, Armor and
    ''' HeavyArmor take 8 to 10. WeaponGroupLabel builds its texts from these same words, so
    ''' changing a word here without changing it there makes the group labels read differently from
    ''' the single kinds.
    ''' </summary>
    Public Function EquipmentKindLabel(kind As EquipmentKind) As String
        Dim result As String = ""
        Select Case kind
            Case EquipmentKind.Material
                result = "素材"
            Case EquipmentKind.Sword
                result = "剣"
            Case EquipmentKind.Greatsword
                result = "長剣"
            Case EquipmentKind.Spear
                result = "槍"
            Case EquipmentKind.Longspear
                result = "長槍"
            Case EquipmentKind.Bow
                result = "弓"
            Case EquipmentKind.Crossbow
                result = "弩"
            Case EquipmentKind.Clothes
                result = "服"
            Case EquipmentKind.Armor
                result = "鎧"
            Case EquipmentKind.HeavyArmor
                result = "重鎧"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has ten cases, HealStamina (1) to HealActionPower (10). The seven ailment cures, HealBurn
    ''' (3) through HealFaint (9), sit exactly three above the matching StatusAilment values, Burned
    ''' (0) through Fainted (6). If the two enums were converted by adding 3, StatusAilment.Frozen
    ''' (7) would land on 10, which is HealActionPower, because Frozen has no cure member.
    ''' </summary>
    Public Function RecoveryKindLabel(kind As RecoveryKind) As String
        Dim result As String = ""
        Select Case kind
            Case RecoveryKind.HealStamina
                result = "体力回復"
            Case RecoveryKind.HealFatigue
                result = "疲労回復"
            Case RecoveryKind.HealBurn
                result = "火傷回復"
            Case RecoveryKind.HealPoison
                result = "毒回復"
            Case RecoveryKind.HealParalysis
                result = "麻痺回復"
            Case RecoveryKind.HealCurse
                result = "呪い回復"
            Case RecoveryKind.HealDarkness
                result = "暗闇回復"
            Case RecoveryKind.HealBleeding
                result = "流血回復"
            Case RecoveryKind.HealFaint
                result = "気絶回復"
            Case RecoveryKind.HealActionPower
                result = "行動力回復"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' TicketGrade starts at 0, so a TicketGrade that was never assigned is PinkTicket and displays
    ''' its label, not "". GoldTicket is 4.
    ''' </summary>
    Public Function TicketGradeLabel(kind As TicketGrade) As String
        Dim result As String = ""
        Select Case kind
            Case TicketGrade.PinkTicket
                result = "ピンクチケット"
            Case TicketGrade.GreenTicket
                result = "グリーンチケット"
            Case TicketGrade.BlueTicket
                result = "ブルーチケット"
            Case TicketGrade.SilverTicket
                result = "シルバーチケット"
            Case TicketGrade.GoldTicket
                result = "ゴールドチケット"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' The letters in these texts are full-width characters. ShopGoodsLabel repeats the D, C and B
    ''' strings exactly, so they compare equal as strings. The numbers still differ:
    ''' ResourceGrade.ResourceD is 0, while ShopGoods.ResourceD is 5. Casting a ResourceGrade to
    ''' ShopGoods therefore does not carry the grade across; ResourceD becomes 0, which has no
    ''' ShopGoods case and displays "".
    ''' </summary>
    Public Function ResourceGradeLabel(kind As ResourceGrade) As String
        Dim result As String = ""
        Select Case kind
            Case ResourceGrade.ResourceD
                result = "Ｄ資源"
            Case ResourceGrade.ResourceC
                result = "Ｃ資源"
            Case ResourceGrade.ResourceB
                result = "Ｂ資源"
            Case ResourceGrade.ResourceA
                result = "Ａ資源"
            Case ResourceGrade.ResourceS
                result = "Ｓ資源"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has four cases, Spring 1 to Winter 4. Season 0 displays as "".
    ''' </summary>
    Public Function SeasonLabel(kind As Season) As String
        Dim result As String = ""
        Select Case kind
            Case Season.Spring
                result = "春"
            Case Season.Summer
                result = "夏"
            Case Season.Autumn
                result = "秋"
            Case Season.Winter
                result = "冬"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has one case for each of Sunny (1) through Storm (5). A Weather of 0 displays as "".
    ''' </summary>
    Public Function WeatherLabel(kind As Weather) As String
        Dim result As String = ""
        Select Case kind
            Case Weather.Sunny
                result = "晴れ"
            Case Weather.Cloudy
                result = "曇り"
            Case Weather.Rain
                result = "雨"
            Case Weather.Snow
                result = "雪"
            Case Weather.Storm
                result = "嵐"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has four cases, HeadWind 1 to FairWind 4. A WindKind of 0 displays as "".
    ''' </summary>
    Public Function WindKindLabel(kind As WindKind) As String
        Dim result As String = ""
        Select Case kind
            Case WindKind.HeadWind
                result = "向かい風"
            Case WindKind.TailWind
                result = "追い風"
            Case WindKind.Calm
                result = "凪"
            Case WindKind.FairWind
                result = "順風"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has thirteen cases from Hp (0) to Accuracy (12). Two of the texts, for Hp and WorkPoints
    ''' (9), are Latin letters, while the rest are Japanese words.
    ''' </summary>
    Public Function SkillKindLabel(kind As SkillKind) As String
        Dim result As String = ""
        Select Case kind
            Case SkillKind.Hp
                result = "HP"
            Case SkillKind.Negotiation
                result = "交渉"
            Case SkillKind.Construction
                result = "建設"
            Case SkillKind.Research
                result = "研究"
            Case SkillKind.Management
                result = "運営"
            Case SkillKind.Observation
                result = "観察"
            Case SkillKind.Luck
                result = "運"
            Case SkillKind.Attack
                result = "攻撃"
            Case SkillKind.Defense
                result = "防御"
            Case SkillKind.WorkPoints
                result = "WP"
            Case SkillKind.Evasion
                result = "回避"
            Case SkillKind.Speed
                result = "早さ"
            Case SkillKind.Accuracy
                result = "命中"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has twenty-three cases, Purchase (1) to Discard (23). Build (3) and Negotiate (4) share
    ''' their texts with ProjectKind.Build (2) and ProjectKind.Negotiate (1). A number stored from
    ''' one enum cannot be read back as the other even where the labels match.
    ''' </summary>
    Public Function ActionKindLabel(kind As ActionKind) As String
        Dim result As String = ""
        Select Case kind
            Case ActionKind.Purchase
                result = "購入"
            Case ActionKind.Sell
                result = "売却"
            Case ActionKind.Build
                result = "建設"
            Case ActionKind.Negotiate
                result = "交渉"
            Case ActionKind.Renovate
                result = "改修"
            Case ActionKind.Manage
                result = "経営"
            Case ActionKind.Demolish
                result = "解体"
            Case ActionKind.Change
                result = "変更"
            Case ActionKind.Invest
                result = "投資"
            Case ActionKind.Borrow
                result = "借入"
            Case ActionKind.Repay
                result = "返済"
            Case ActionKind.Exchange
                result = "交換"
            Case ActionKind.Repair
                result = "修理"
            Case ActionKind.Register
                result = "登録"
            Case ActionKind.Create
                result = "作成"
            Case ActionKind.Request
                result = "依頼"
            Case ActionKind.BuyBack
                result = "買取"
            Case ActionKind.Permit
                result = "許可"
            Case ActionKind.Depart
                result = "出航"
            Case ActionKind.Explore
                result = "探索"
            Case ActionKind.Lottery
                result = "くじ"
            Case ActionKind.Command
                result = "指令"
            Case ActionKind.Discard
                result = "破棄"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has nine cases, Negotiate (1) to Arena (9). The enum's tenth member, at 10, has no case, so
    ''' it displays as "".
    ''' </summary>
    Public Function ProjectKindLabel(kind As ProjectKind) As String
        Dim result As String = ""
        Select Case kind
            Case ProjectKind.Negotiate
                result = "交渉"
            Case ProjectKind.Build
                result = "建設"
            Case ProjectKind.Research
                result = "研究"
            Case ProjectKind.Manage
                result = "経営"
            Case ProjectKind.Explore
                result = "探索"
            Case ProjectKind.Renovate
                result = "改修"
            Case ProjectKind.Restore
                result = "修復"
            Case ProjectKind.MedicineCraft
                result = "薬作成"
            Case ProjectKind.Arena
                result = "闘技場"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Unlike most labels here, the texts are short past-tense phrases, not bare nouns. None (-1)
    ''' has no case, so it displays as "". A StatusAilment left at its default of 0 is Burned and
    ''' gets the Burned text.
    ''' </summary>
    Public Function StatusAilmentLabel(kind As StatusAilment) As String
        Dim result As String = ""
        Select Case kind
            Case StatusAilment.Burned
                result = "火傷を負った"
            Case StatusAilment.Poisoned
                result = "毒に侵された"
            Case StatusAilment.Paralyzed
                result = "麻痺した"
            Case StatusAilment.Cursed
                result = "呪いを受けた"
            Case StatusAilment.Blinded
                result = "暗闇になった"
            Case StatusAilment.Bleeding
                result = "流血した"
            Case StatusAilment.Fainted
                result = "気絶した"
            Case StatusAilment.Frozen
                result = "氷になった"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has twelve cases, AbsoluteDefense (1) to SuperRegen (12). A Perk of 0 displays as "".
    ''' </summary>
    Public Function PerkLabel(kind As Perk) As String
        Dim result As String = ""
        Select Case kind
            Case Perk.AbsoluteDefense
                result = "絶対防御"
            Case Perk.GreatDefense
                result = "大防御"
            Case Perk.SaintPrayer
                result = "聖女の祈り"
            Case Perk.AngelGuard
                result = "天使の守り"
            Case Perk.ArchangelBreath
                result = "大天使の息吹"
            Case Perk.DemonWhisper
                result = "悪魔の囁き"
            Case Perk.SpiritBlessing
                result = "精霊の加護"
            Case Perk.HaggleMaster
                result = "吹っかけ名人"
            Case Perk.StrongArm
                result = "豪腕"
            Case Perk.Debater
                result = "論客"
            Case Perk.CostCutter
                result = "コストカッター"
            Case Perk.SuperRegen
                result = "超回復"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has fourteen cases. TrapKind.None has no case, so an avoided trap passed here displays as
    ''' "". BigRockfall (2) and BigLandmine (10) each follow their smaller versions, Rockfall (1)
    ''' and Landmine (9).
    ''' </summary>
    Public Function TrapKindLabel(kind As TrapKind) As String
        Dim result As String = ""
        Select Case kind
            Case TrapKind.Rockfall
                result = "落石"
            Case TrapKind.BigRockfall
                result = "大落石"
            Case TrapKind.Confusion
                result = "混乱"
            Case TrapKind.BearTrap
                result = "トラバサミ"
            Case TrapKind.WoodenArrow
                result = "木の矢"
            Case TrapKind.IronArrow
                result = "鉄の矢"
            Case TrapKind.PoisonArrow
                result = "毒の矢"
            Case TrapKind.SleepGas
                result = "眠りガス"
            Case TrapKind.Landmine
                result = "地雷"
            Case TrapKind.BigLandmine
                result = "大地雷"
            Case TrapKind.TripStone
                result = "転び石"
            Case TrapKind.AlarmSwitch
                result = "警報スイッチ"
            Case TrapKind.Summon
                result = "召還"
            Case TrapKind.Curse
                result = "呪い"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has four cases, ItemFound 1 to ExplorationUp 4. ExplorationEvent.None (0) has no case and
    ''' returns "".
    ''' </summary>
    Public Function ExplorationEventLabel(kind As ExplorationEvent) As String
        Dim result As String = ""
        Select Case kind
            Case ExplorationEvent.ItemFound
                result = "アイテム発見"
            Case ExplorationEvent.MonsterEncounter
                result = "モンスターと遭遇"
            Case ExplorationEvent.Trap
                result = "罠"
            Case ExplorationEvent.ExplorationUp
                result = "探索アップ"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has five cases, Lumber 1 to Treasure 5. Several of these texts also appear in LootKindLabel
    ''' and RewardItemLabel, but under different numbers.
    ''' </summary>
    Public Function RewardKindLabel(kind As RewardKind) As String
        Dim result As String = ""
        Select Case kind
            Case RewardKind.Lumber
                result = "木材"
            Case RewardKind.Resource
                result = "資源"
            Case RewardKind.Ticket
                result = "チケット"
            Case RewardKind.ShipItem
                result = "船アイテム"
            Case RewardKind.Treasure
                result = "財宝"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Values rise from Lowest (1) through Normal (3) to Highest (5). The number order matches the
    ''' order of the labels, and 0 displays as "".
    ''' </summary>
    Public Function QualityRankLabel(kind As QualityRank) As String
        Dim result As String = ""
        Select Case kind
            Case QualityRank.Lowest
                result = "最低"
            Case QualityRank.Bad
                result = "悪い"
            Case QualityRank.Normal
                result = "普通"
            Case QualityRank.Good
                result = "良い"
            Case QualityRank.Highest
                result = "最高"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Shares four texts with RewardKindLabel, but the numbers differ. For example, Lumber is 7
    ''' here and 1 in RewardKind, so a value cast from one enum to the other displays a different
    ''' word.
    ''' </summary>
    Public Function LootKindLabel(kind As LootKind) As String
        Dim result As String = ""
        Select Case kind
            Case LootKind.Ticket
                result = "チケット"
            Case LootKind.ShipItem
                result = "船アイテム"
            Case LootKind.Resource
                result = "資源"
            Case LootKind.Hammer
                result = "ハンマー"
            Case LootKind.Item
                result = "アイテム"
            Case LootKind.BrokenItem
                result = "壊れたアイテム"
            Case LootKind.Lumber
                result = "木材"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has three cases, BrokenItem 1, Item 2 and Medicine 3. LootKind puts BrokenItem at 6 and Item
    ''' at 5 with the same texts, so the two enums are not interchangeable by number.
    ''' </summary>
    Public Function ItemConditionLabel(kind As ItemCondition) As String
        Dim result As String = ""
        Select Case kind
            Case ItemCondition.BrokenItem
                result = "壊れたアイテム"
            Case ItemCondition.Item
                result = "アイテム"
            Case ItemCondition.Medicine
                result = "薬"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has twelve cases, Dish (1) to TotalPassengerCount (12). Money (3) uses the same text as
    ''' RewardItem.Money (3) and InventoryKind.Money (0).
    ''' </summary>
    Public Function AchievementStatLabel(kind As AchievementStat) As String
        Dim result As String = ""
        Select Case kind
            Case AchievementStat.Dish
                result = "料理"
            Case AchievementStat.Treasure
                result = "財宝"
            Case AchievementStat.Money
                result = "お金"
            Case AchievementStat.Profit
                result = "利益"
            Case AchievementStat.TotalSoldCount
                result = "合計売却数"
            Case AchievementStat.Weapon
                result = "武器"
            Case AchievementStat.OwnedTileCount
                result = "所有タイル数"
            Case AchievementStat.TotalOwnedPropertyLevel
                result = "合計自社物件Lv"
            Case AchievementStat.LabyrinthClearCount
                result = "迷宮探索完了数"
            Case AchievementStat.Laboratory
                result = "研究室"
            Case AchievementStat.VisitedIslandCount
                result = "訪問島数"
            Case AchievementStat.TotalPassengerCount
                result = "合計乗客数"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has seven cases, Letter 1 to Hammer 7. Money (3), Resource (4), Ticket (5), Lumber (6) and
    ''' Hammer (7) share their texts with InventoryKind, whose values are each lower by one or more.
    ''' </summary>
    Public Function RewardItemLabel(kind As RewardItem) As String
        Dim result As String = ""
        Select Case kind
            Case RewardItem.Letter
                result = "手紙"
            Case RewardItem.TradeGoods
                result = "交易品"
            Case RewardItem.Money
                result = "お金"
            Case RewardItem.Resource
                result = "資源"
            Case RewardItem.Ticket
                result = "チケット"
            Case RewardItem.Lumber
                result = "木材"
            Case RewardItem.Hammer
                result = "ハンマー"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' InventoryKind starts at 0, so an unassigned InventoryKind is Money and displays its label,
    ''' not "". Medicine is 6, while ItemCondition.Medicine is 3.
    ''' </summary>
    Public Function InventoryKindLabel(kind As InventoryKind) As String
        Dim result As String = ""
        Select Case kind
            Case InventoryKind.Money
                result = "お金"
            Case InventoryKind.Item
                result = "アイテム"
            Case InventoryKind.Resource
                result = "資源"
            Case InventoryKind.Ticket
                result = "チケット"
            Case InventoryKind.Lumber
                result = "木材"
            Case InventoryKind.Hammer
                result = "ハンマー"
            Case InventoryKind.Medicine
                result = "薬"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' FleetStat starts at 0 and has twelve cases, FleetCost (0) to TradeGoodsHandledCount (11).
    ''' Sales (10) has the same text as ReportMetric.Sales (2).
    ''' </summary>
    Public Function FleetStatLabel(kind As FleetStat) As String
        Dim result As String = ""
        Select Case kind
            Case FleetStat.FleetCost
                result = "船団コスト"
            Case FleetStat.Hammer
                result = "ハンマー"
            Case FleetStat.PassengerCount
                result = "乗客数"
            Case FleetStat.TotalSoldWeight
                result = "合計売却重量"
            Case FleetStat.ShipItemCount
                result = "船アイテム数"
            Case FleetStat.RecipeCount
                result = "レシピ数"
            Case FleetStat.RandomRequestsCompleted
                result = "ランダム依頼達成数"
            Case FleetStat.SubGroupLevel
                result = "サブグループLv"
            Case FleetStat.TradeGoodsSoldCount
                result = "交易品売却数"
            Case FleetStat.Cash
                result = "所持金"
            Case FleetStat.Sales
                result = "売り上げ"
            Case FleetStat.TradeGoodsHandledCount
                result = "交易品取り扱い数"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has seven cases, numbered from 0 (TotalIslandsVisited) to 6 (TotalFares). A LifetimeStat
    ''' left at its default of 0 therefore displays the islands-visited text.
    ''' </summary>
    Public Function LifetimeStatLabel(kind As LifetimeStat) As String
        Dim result As String = ""
        Select Case kind
            Case LifetimeStat.TotalIslandsVisited
                result = "合計訪問した島数"
            Case LifetimeStat.TotalSales
                result = "合計売り上げ"
            Case LifetimeStat.RandomRequestsDone
                result = "達成したランダム依頼数"
            Case LifetimeStat.TotalSailDistance
                result = "合計航行距離"
            Case LifetimeStat.TotalActionPowerUsed
                result = "合計消費行動力"
            Case LifetimeStat.TotalPassengers
                result = "合計乗客数"
            Case LifetimeStat.TotalFares
                result = "合計運賃"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has four cases, Management 1 to ComplaintResolution 4. Management and Renovation reuse the
    ''' texts of ActionKind.Manage and ActionKind.Renovate.
    ''' </summary>
    Public Function FacilityActionLabel(kind As FacilityAction) As String
        Dim result As String = ""
        Select Case kind
            Case FacilityAction.Management
                result = "経営"
            Case FacilityAction.Renovation
                result = "改修"
            Case FacilityAction.Restoration
                result = "修復"
            Case FacilityAction.ComplaintResolution
                result = "不満解消"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Each text joins the EquipmentKindLabel words for the kinds in the group. For example,
    ''' ClothesAndArmor lists Clothes, Armor and HeavyArmor, the three kinds numbered 8 to 10. The
    ''' member at 0 has no case and displays as "".
    ''' </summary>
    Public Function WeaponGroupLabel(kind As WeaponGroup) As String
        Dim result As String = ""
        Select Case kind
            Case WeaponGroup.SwordAndGreatsword
                result = "剣と長剣"
            Case WeaponGroup.SpearAndLongspear
                result = "槍と長槍"
            Case WeaponGroup.BowAndCrossbow
                result = "弓と弩"
            Case WeaponGroup.ClothesAndArmor
                result = "服と鎧と重鎧"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has five cases, Eruption 1 to HeavySnow 5. A DisasterKind of 0 displays as "".
    ''' </summary>
    Public Function DisasterKindLabel(kind As DisasterKind) As String
        Dim result As String = ""
        Select Case kind
            Case DisasterKind.Eruption
                result = "噴火"
            Case DisasterKind.Tsunami
                result = "津波"
            Case DisasterKind.StrongWind
                result = "強風"
            Case DisasterKind.Landslide
                result = "土砂崩れ"
            Case DisasterKind.HeavySnow
                result = "大雪"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' ReportMetric starts at 0, so TradeGoodsSoldQuantity is both the first case and the default
    ''' value. Fare (5) is the last case.
    ''' </summary>
    Public Function ReportMetricLabel(kind As ReportMetric) As String
        Dim result As String = ""
        Select Case kind
            Case ReportMetric.TradeGoodsSoldQuantity
                result = "交易品売却数量"
            Case ReportMetric.TradeGoodsSoldWeight
                result = "交易品売却重量"
            Case ReportMetric.Sales
                result = "売り上げ"
            Case ReportMetric.SailDistance
                result = "航行距離"
            Case ReportMetric.PassengerCount
                result = "乗客数"
            Case ReportMetric.Fare
                result = "運賃"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' SeaEvent starts at 0, so an unassigned SeaEvent is LumberFound and displays its text.
    ''' DivineWind (6) is the last case.
    ''' </summary>
    Public Function SeaEventLabel(kind As SeaEvent) As String
        Dim result As String = ""
        Select Case kind
            Case SeaEvent.LumberFound
                result = "木材発見"
            Case SeaEvent.Reef
                result = "岩礁"
            Case SeaEvent.TradeGoodsLeak
                result = "交易品流出"
            Case SeaEvent.TradeGoodsDamage
                result = "交易品破損"
            Case SeaEvent.Spoilage
                result = "腐敗"
            Case SeaEvent.Theft
                result = "窃盗"
            Case SeaEvent.DivineWind
                result = "神風"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has three cases, NearRange 1, MidRange 2 and FarRange 3. A Distance of 0 displays as "".
    ''' </summary>
    Public Function DistanceLabel(kind As Distance) As String
        Dim result As String = ""
        Select Case kind
            Case Distance.NearRange
                result = "近距離"
            Case Distance.MidRange
                result = "中距離"
            Case Distance.FarRange
                result = "遠距離"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Has four cases, Bounty 1 to Ticket 4. Medicine (3) has the same text as
    ''' ItemCondition.Medicine and InventoryKind.Medicine.
    ''' </summary>
    Public Function RequestRewardLabel(kind As RequestReward) As String
        Dim result As String = ""
        Select Case kind
            Case RequestReward.Bounty
                result = "賞金"
            Case RequestReward.Resource
                result = "資源"
            Case RequestReward.Medicine
                result = "薬"
            Case RequestReward.Ticket
                result = "チケット"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' The ungraded Resource (2) and the graded ResourceD, ResourceC and ResourceB (5 to 7) are
    ''' separate goods. There are no A or S grade members, so ResourceGrade.ResourceA and
    ''' ResourceGrade.ResourceS have no shop counterpart here.
    ''' </summary>
    Public Function ShopGoodsLabel(kind As ShopGoods) As String
        Dim result As String = ""
        Select Case kind
            Case ShopGoods.Ticket
                result = "チケット"
            Case ShopGoods.Resource
                result = "資源"
            Case ShopGoods.Hammer
                result = "ハンマー"
            Case ShopGoods.Lumber
                result = "木材"
            Case ShopGoods.ResourceD
                result = "Ｄ資源"
            Case ShopGoods.ResourceC
                result = "Ｃ資源"
            Case ShopGoods.ResourceB
                result = "Ｂ資源"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Increases and decreases alternate, so each Up member is odd and its Down partner is the next
    ''' even number. For example, DefenseUp is 3 and DefenseDown is 4.
    ''' </summary>
    Public Enum StatBuff
        AttackUp = 1
        AttackDown
        DefenseUp
        DefenseDown
        SpeedUp
        SpeedDown
        AccuracyUp
        AccuracyDown
        EvasionUp
        EvasionDown
    End Enum

    ''' <summary>
    ''' ItemCategory runs from RawMaterial 1 to Ornament 4, and 0 gets "". 生産施設 (5, with no label)
    ''' is the kind that BountyBoard's CountProductionFacilities counts; its number is not settled.
    ''' </summary>
    Public Enum ItemCategory
        RawMaterial = 1
        Food
        DailyGoods
        Ornament
        生産施設
    End Enum

    ''' <summary>
    ''' Only the first member has an explicit value. Each later member takes the next integer, so
    ''' inserting a member in the middle shifts every later number. Any tag numbers already stored
    ''' elsewhere would then read as different tags.
    ''' </summary>
    Public Enum TagKind
        Mineral = 1
        Animal
        Grass
        CookedDish
        FermentedFood
        Dessert
        IngredientDish
        BuildingMaterial
        Tool
        LifeGoods
        Clothing
        Decor
        Jewelry
        Tree
        ActionPower
        AllyExpUp
        FormationExpUp
        ExplorationUp
        ConstructionUp
        NegotiationUp
        ResearchUp
    End Enum

    ''' <summary>
    ''' Coast is fixed at 1, and Plain and Mountain follow as 2 and 3.
    ''' </summary>
    Public Enum TerrainType
        Coast = 1
        Plain
        Mountain
    End Enum

    ''' <summary>
    ''' The cure members start at HealBurn (3), after HealStamina (1) and HealFatigue (2). This
    ''' start is what gives the offset of three from StatusAilment.
    ''' </summary>
    Public Enum RecoveryKind
        HealStamina = 1
        HealFatigue
        HealBurn
        HealPoison
        HealParalysis
        HealCurse
        HealDarkness
        HealBleeding
        HealFaint
        HealActionPower
    End Enum

    ''' <summary>
    ''' Negotiate to Arena run 1 to 9 and are all labelled. The last member takes 10 and has no
    ''' label.
    ''' </summary>
    Public Enum ProjectKind
        Negotiate = 1
        Build
        Research
        Manage
        Explore
        Renovate
        Restore
        MedicineCraft
        Arena
        _装備
    End Enum

    ''' <summary>
    ''' Values run from Eruption 1 to HeavySnow 5, with no member at 0.
    ''' </summary>
    Public Enum DisasterKind
        Eruption = 1
        Tsunami
        StrongWind
        Landslide
        HeavySnow
    End Enum

    ''' <summary>
    ''' Values run from 0 to 5 in declaration order.
    ''' </summary>
    Public Enum ReportMetric
        TradeGoodsSoldQuantity
        TradeGoodsSoldWeight
        Sales
        SailDistance
        PassengerCount
        Fare
    End Enum

    ''' <summary>
    ''' The real ailments run from Burned 0 to Frozen 7 in declaration order.
    ''' </summary>
    Public Enum StatusAilment
        Burned
        Poisoned
        Paralyzed
        Cursed
        Blinded
        Bleeding
        Fainted
        Frozen
        ''' <summary>
        ''' None is placed outside the 0-to-7 range of real ailments. As a result, a StatusAilment
        ''' left at its default is Burned, not None.
        ''' </summary>
        None = -1
    End Enum

    ''' <summary>
    ''' Values run from LumberFound 0 to DivineWind 6 in declaration order.
    ''' </summary>
    Public Enum SeaEvent
        LumberFound
        Reef
        TradeGoodsLeak
        TradeGoodsDamage
        Spoilage
        Theft
        DivineWind
    End Enum

    ''' <summary>
    ''' Values run from NearRange 1 to FarRange 3.
    ''' </summary>
    Public Enum Distance
        NearRange = 1
        MidRange
        FarRange
    End Enum

    ''' <summary>
    ''' Grades run from PinkTicket 0 to GoldTicket 4 in declaration order.
    ''' </summary>
    Public Enum TicketGrade
        PinkTicket
        GreenTicket
        BlueTicket
        SilverTicket
        GoldTicket
    End Enum

    ''' <summary>
    ''' Values run from AbsoluteDefense 1 to SuperRegen 12.
    ''' </summary>
    Public Enum Perk
        AbsoluteDefense = 1
        GreatDefense
        SaintPrayer
        AngelGuard
        ArchangelBreath
        DemonWhisper
        SpiritBlessing
        HaggleMaster
        StrongArm
        Debater
        CostCutter
        SuperRegen
    End Enum

    ''' <summary>
    ''' Values run from Bounty 1 to Ticket 4.
    ''' </summary>
    Public Enum RequestReward
        Bounty = 1
        Resource
        Medicine
        Ticket
    End Enum

    ''' <summary>
    ''' The first four members (1 to 4) are ungraded goods, and the three graded resources follow at
    ''' 5, 6 and 7.
    ''' </summary>
    Public Enum ShopGoods
        Ticket = 1
        Resource
        Hammer
        Lumber
        ResourceD
        ResourceC
        ResourceB
    End Enum

    ''' <summary>
    ''' TrapKind values run from Rockfall 1 to Curse 14. None (0) marks an avoided trap, so a
    ''' triggered trap is always above zero.
    ''' </summary>
    Public Enum TrapKind
        Rockfall = 1
        BigRockfall
        Confusion
        BearTrap
        WoodenArrow
        IronArrow
        PoisonArrow
        SleepGas
        Landmine
        BigLandmine
        TripStone
        AlarmSwitch
        Summon
        Curse
        None = 0
    End Enum

    ''' <summary>
    ''' Values run from Mine 1 to Labyrinth 20, each one higher than the member before.
    ''' </summary>
    Public Enum FacilityType
        Mine = 1
        Farm
        Orchard
        Ranch
        GatheringHut
        Factory
        ProcessingPlant
        Workshop
        Market
        Bank
        Shipyard
        Tavern
        Arena
        Smithy
        AgencyOffice
        AntiqueShop
        Government
        TouristSite
        Harbor
        Labyrinth
    End Enum

    ''' <summary>
    ''' Grades run from ResourceD 0 up to ResourceS 4, so a higher grade letter has a higher number.
    ''' </summary>
    Public Enum ResourceGrade
        ResourceD
        ResourceC
        ResourceB
        ResourceA
        ResourceS
    End Enum

    ''' <summary>
    ''' The four events take 1 to 4, and None is pinned to 0, so an unassigned ExplorationEvent is
    ''' None.
    ''' </summary>
    Public Enum ExplorationEvent
        ItemFound = 1
        MonsterEncounter
        Trap
        ExplorationUp
        None = 0
    End Enum

    ''' <summary>
    ''' Values run from Lumber 1 to Treasure 5.
    ''' </summary>
    Public Enum RewardKind
        Lumber = 1
        Resource
        Ticket
        ShipItem
        Treasure
    End Enum

    ''' <summary>
    ''' Values run from Spring 1 to Winter 4 in calendar order.
    ''' </summary>
    Public Enum Season
        Spring = 1
        Summer
        Autumn
        Winter
    End Enum

    ''' <summary>
    ''' Lowest 1 to Highest 5 means a greater number is a better rank.
    ''' </summary>
    Public Enum QualityRank
        Lowest = 1
        Bad
        Normal
        Good
        Highest
    End Enum

    ''' <summary>
    ''' Values run from Ticket 1 to Lumber 7. The same names appear in RewardKind and RewardItem
    ''' under different numbers.
    ''' </summary>
    Public Enum LootKind
        Ticket = 1
        ShipItem
        Resource
        Hammer
        Item
        BrokenItem
        Lumber
    End Enum

    ''' <summary>
    ''' Values run from Cabin 1 to SuiteRoom 7.
    ''' </summary>
    Public Enum RoomType
        Cabin = 1
        Fridge
        Safe
        Laboratory
        SecondClassRoom
        FirstClassRoom
        SuiteRoom
    End Enum

    ''' <summary>
    ''' Values run from Figurehead 1 to YardSail 5.
    ''' </summary>
    Public Enum ShipPart
        Figurehead = 1
        Plank
        Crest
        MainSail
        YardSail
    End Enum

    ''' <summary>
    ''' Sunny through Storm take the values 1 to 5, and these are the members WeatherLabel handles.
    ''' </summary>
    Public Enum Weather
        Sunny = 1
        Cloudy
        Rain
        Snow
        Storm
        アダマンタイト = 1
        ミスリル = 2
        ゴールド = 3
        シルバー = 4
        伝説 = 5
    End Enum

    ''' <summary>
    ''' Values run from BrokenItem 1 to Medicine 3.
    ''' </summary>
    Public Enum ItemCondition
        BrokenItem = 1
        Item
        Medicine
    End Enum

    ''' <summary>
    ''' Values run from Dish 1 to TotalPassengerCount 12.
    ''' </summary>
    Public Enum AchievementStat
        Dish = 1
        Treasure
        Money
        Profit
        TotalSoldCount
        Weapon
        OwnedTileCount
        TotalOwnedPropertyLevel
        LabyrinthClearCount
        Laboratory
        VisitedIslandCount
        TotalPassengerCount
    End Enum

    ''' <summary>
    ''' Values run from HeadWind 1 to FairWind 4.
    ''' </summary>
    Public Enum WindKind
        HeadWind = 1
        TailWind
        Calm
        FairWind
    End Enum

    ''' <summary>
    ''' Values run from Letter 1 to Hammer 7.
    ''' </summary>
    Public Enum RewardItem
        Letter = 1
        TradeGoods
        Money
        Resource
        Ticket
        Lumber
        Hammer
    End Enum

    ''' <summary>
    ''' Values run from Money 0 to Medicine 6, so the default is Money.
    ''' </summary>
    Public Enum InventoryKind
        Money
        Item
        Resource
        Ticket
        Lumber
        Hammer
        Medicine
    End Enum

    ''' <summary>
    ''' Values run from Material 1 to HeavyArmor 10. WeaponGroup pairs these kinds, but it does not
    ''' share their numbers.
    ''' </summary>
    Public Enum EquipmentKind
        Material = 1
        Sword
        Greatsword
        Spear
        Longspear
        Bow
        Crossbow
        Clothes
        Armor
        HeavyArmor
    End Enum

    ''' <summary>
    ''' Hp takes 0, and Accuracy ends the sequence at 12.
    ''' </summary>
    Public Enum SkillKind
        Hp
        Negotiation
        Construction
        Research
        Management
        Observation
        Luck
        Attack
        Defense
        WorkPoints
        Evasion
        Speed
        Accuracy
        None = 0
    End Enum

    ''' <summary>
    ''' Values run from FleetCost 0 to TradeGoodsHandledCount 11.
    ''' </summary>
    Public Enum FleetStat
        FleetCost
        Hammer
        PassengerCount
        TotalSoldWeight
        ShipItemCount
        RecipeCount
        RandomRequestsCompleted
        SubGroupLevel
        TradeGoodsSoldCount
        Cash
        Sales
        TradeGoodsHandledCount
    End Enum

    ''' <summary>
    ''' Values run from TotalIslandsVisited 0 to TotalFares 6.
    ''' </summary>
    Public Enum LifetimeStat
        TotalIslandsVisited
        TotalSales
        RandomRequestsDone
        TotalSailDistance
        TotalActionPowerUsed
        TotalPassengers
        TotalFares
    End Enum

    ''' <summary>
    ''' Values run from Purchase 1 to Discard 23.
    ''' </summary>
    Public Enum ActionKind
        Purchase = 1
        Sell
        Build
        Negotiate
        Renovate
        Manage
        Demolish
        Change
        Invest
        Borrow
        Repay
        Exchange
        Repair
        Register
        Create
        Request
        BuyBack
        Permit
        Depart
        Explore
        Lottery
        Command
        Discard
    End Enum

    ''' <summary>
    ''' Values run from Management 1 to ComplaintResolution 4.
    ''' </summary>
    Public Enum FacilityAction
        Management = 1
        Renovation
        Restoration
        ComplaintResolution
    End Enum

    ''' <summary>
    ''' The four groups take 1 to 4. Sword-type and spear-type equipment pair up, but bow and
    ''' crossbow form the third group, and the fourth covers all three wearable kinds.
    ''' </summary>
    Public Enum WeaponGroup
        SwordAndGreatsword = 1
        SpearAndLongspear
        BowAndCrossbow
        ClothesAndArmor
        全て = 0
    End Enum

End Class
