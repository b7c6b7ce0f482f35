Imports Game

' GameWorld: the companions' ailments, crafting and the agency's orders.
Public Class CompanionTests
    <Fact>
    Public Sub AnAilmentLastsItsTurnsAndThenWearsOff()
        TestGame.NewGame()
        Dim world As GameWorld = Painter.Finance
        ' Ailments are kept per character and per kind, so poisoning character 1 leaves character
        ' 2 unpoisoned and character 1 unparalyzed.
        world.ApplyStatusEffect(1, GameLabels.StatusAilment.Poisoned)
        Assert.True(world.HasStatusEffect(1, GameLabels.StatusAilment.Poisoned))
        Assert.False(world.HasStatusEffect(2, GameLabels.StatusAilment.Poisoned))
        Assert.False(world.HasStatusEffect(1, GameLabels.StatusAilment.Paralyzed))

        Dim recovered As New List(Of String)
        ' Eight ticks bound the ailment's length. It must still hold after the fourth tick and be
        ' gone after the eighth, and TickStatusEffects must yield exactly one item across all
        ' eight calls, which is the single recovery.
        For turn As Integer = 1 To 8
            For Each item As Object In world.TickStatusEffects()
                recovered.Add(turn.ToString())
            Next
            If turn = 4 Then Assert.True(world.HasStatusEffect(1, GameLabels.StatusAilment.Poisoned))
        Next
        Assert.False(world.HasStatusEffect(1, GameLabels.StatusAilment.Poisoned))
        Assert.Equal(1, recovered.Count)
    End Sub

    <Fact>
    Public Sub ARecipeIsOfferedOnlyWithItsMaterials()
        TestGame.NewGame()
        Dim world As GameWorld = Painter.Finance
        ' Unlocking a recipe alone leaves the craft menu empty. Only once AddFacility(1, 3) puts
        ' three of item 1 in stock does one row appear, and column 5 of that row reads "1".
        world.UnlockRecipe(1)
        Assert.Empty(world.GetCraftMenu())
        world.AddFacility(1, 3)
        Dim menu As ArrayList = world.GetCraftMenu()
        Assert.Single(menu)
        Assert.Equal("1", CType(menu(0), Row).GetText(5))
        Dim before As Integer = world.GetCraftStock(1)
        ' Crafting raises the craft stock of 1 and uses up material, so item 1's stock ends below
        ' the 3 that were added.
        world.CraftItemBatch(1, 0)
        Assert.True(world.GetCraftStock(1) > before)
        Assert.True(world.GetStock(1) < 3)
    End Sub

    <Fact>
    Public Sub AnAgencyOrderDeliversTenWhenItsTurnsAreDone()
        TestGame.NewGame()
        Dim world As GameWorld = Painter.Finance
        Dim stock As Integer = world.GetStock(1)
        ' AddProxyTask(5, 1) makes proxy 5 busy. Each CompleteProxyTasks call stands for one turn,
        ' and item 1's stock must stay unchanged until the call that returns a message, within 20
        ' calls.
        world.AddProxyTask(5, 1)
        Assert.False(world.IsProxyFree(5))
        Dim done As Messages = Nothing
        For turn As Integer = 1 To 20
            done = world.CompleteProxyTasks()
            If done.Count > 0 Then Exit For
            Assert.Equal(stock, world.GetStock(1))
        Next
        Assert.Equal(1, done.Count)
        Assert.EndsWith("を10個採取しました", done(0))
        ' The finished order adds exactly 10 of item 1 to the stock counted before it and frees
        ' proxy 5 again.
        Assert.Equal(stock + 10, world.GetStock(1))
        Assert.True(world.IsProxyFree(5))
    End Sub

    <Fact>
    Public Sub ResearchThatReachesAHundredUnlocksItsRecipe()
        TestGame.NewGame()
        Dim world As GameWorld = Painter.Finance
        world.AddFacility(1, 5)
        Dim messages As New Collection
        ' Progress is capped: 40 reads back as 40 and offers no recipe yet, while a further 1000
        ' stops at 100 and unlocks the recipe. Item 1's stock falls from the 5 added to 3 over the
        ' two calls.
        world.ProgressResearch(1, 40, messages)
        Assert.Equal(40, world.GetResearchProgress(1))
        Assert.Empty(world.GetCraftMenu())
        world.ProgressResearch(1, 1000, messages)
        Assert.Equal(100, world.GetResearchProgress(1))
        Assert.Equal(3, world.GetStock(1))
        Assert.Single(world.GetCraftMenu())
    End Sub

    <Fact>
    Public Sub TheSmithyRepairsABrokenItemForResourcesAndGold()
        TestGame.NewGame()
        Dim world As GameWorld = Painter.Finance
        Dim company As EconomyState = Painter.CompanyState
        world.AddBrokenItem(2, 1)
        ' The broken item can't be built at first. After gold and workshop level 0 are raised,
        ' BuildFacility adds one to the stock, leaves the secondary stock at 0 and takes exactly
        ' the GetCost(Create, 2) gold.
        Assert.False(world.CanBuild(2))
        company.Gold = 100000
        company.AddWorkshopLevel(0, 100)
        Assert.True(world.CanBuild(2))
        Dim cost As Integer = world.GetCost(GameLabels.ActionKind.Create, 2)
        Dim stock As Integer = world.GetStock(2)
        world.BuildFacility(2)
        Assert.Equal(stock + 1, world.GetStock(2))
        Assert.Equal(0, world.GetSecondaryStock(2))
        Assert.Equal(100000 - cost, company.Gold)
    End Sub
End Class
