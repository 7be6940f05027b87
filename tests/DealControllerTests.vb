Imports Calrevel.Common.FBPriceBook.Deals

Public Class DealControllerTests

    ''' <summary>
    ''' COMBO: a popcorn (item POP) for 4.00 and a drink (class DRINK) at half price.
    ''' </summary>
    Private Shared Function ComboController() As DealController
        ' Going by the assertions below, a fourth argument of 1 with 4D sells the item at 4.00,
        ' and 3 with 50D takes half off. 11 and 12 are the component ids that AddItemToDeal uses
        ' later.
        Dim data As New DealData()
        data.Deal("COMBO")
        data.Concession("COMBO", 1, 11, 1, 4D, itemId:="POP")
        data.Concession("COMBO", 2, 12, 3, 50D, classCode:="DRINK")
        Return data.Controller()
    End Function

    Private Shared Function Combo() As Order
        Return New Order(ComboController())
    End Function

    ''' <summary>
    ''' Joins the codes in list order, so every comparison also checks the order of the deals.
    ''' </summary>
    Private Shared Function Codes(ByVal deals As IEnumerable(Of Deal)) As String
        Return String.Join(",", deals.Select(Function(deal) deal.Code))
    End Function

    <Fact>
    Public Sub LoadDealTypes_BuildsGroupsAndComponents_DropsADealWithAnEmptyGroup()
        Dim site As New SiteDb()
        ' POP's row price is 5.00 but the price list gives 4.50, and the loaded price book
        ' supplies the value that free items are worth.
        site.Item("POP", 5D)
        site.PriceList("PL", "POP", 4.5D, 0, 0)
        Dim data As New DealData()
        data.Deal("SNACK")
        data.Concession("SNACK", 1, 11, 1, 4D, itemId:="POP", max:=3)
        data.Concession("SNACK", 1, 12, 1, 4D, classCode:="DRINK", max:=3)
        data.Concession("SNACK", 1, 13, 1, 4D, discountCode:="DISC", max:=3)
        data.Deal("MOVIE")
        data.Ticket("MOVIE", 1, 21, 2D, "F1", "ADULT")
        data.Concession("MOVIE", 2, 22, 7, 5D, itemId:="POP")
        data.Deal("BROKEN")
        ' BROKEN's only component gets groupKind T, and the first assertion expects this deal to
        ' be left out.
        data.Concession("BROKEN", 1, 31, 1, 4D, itemId:="POP", groupKind:="T")

        Dim controller = data.Controller(site.Load())

        Assert.Equal("SNACK,MOVIE", String.Join(",", controller.DealTypes.Select(Function(deal) deal.Code)))
        Dim snack = controller.DealTypes(0).Groups.Single().Components.Cast(Of ConcessionComponent)()
        ' An item id makes a single-item component, a class code a class component, and a discount
        ' code neither.
        Assert.Equal({("POP", True, False), ("DRINK", False, True), ("DISC", False, False)},
                     snack.Select(Function(c) (c.Code, c.IsConcession, c.IsConcessionClass)))
        ' All three components share one group, whose maximum is 3.
        Assert.Equal(3, controller.DealTypes(0).Groups(0).MaximumQuantityAvailable)
        Dim movie = controller.DealTypes(1).Groups
        Assert.Equal("F1", CType(movie(0).Components.Single(), TicketComponent).FilmCode)
        ' The free popcorn is worth its best price, 4.50, not the row's 5.00.
        Assert.Equal(0.5D, movie(1).Components.Single().GetDiscountedValue(5D, 2))

        ' A reader over the Components table alone, with no Headers result set, makes
        ' LoadDealTypes throw.
        Dim headerless As New DealController()
        Dim reader As New Calrevel.Data.DCDataReader(data.Data.Tables("Components").CreateDataReader())
        Assert.Throws(Of DataException)(Sub() headerless.LoadDealTypes(reader, Nothing))
    End Sub

    <Fact>
    Public Sub ApplyDealToItem_AppliesACompleteDealAsItemsAreSold()
        Dim order = Combo()
        Dim pop As New Concession("POP", 6D)
        Dim cola As New Concession("COLA", 3D, "DRINK")

        order.Sell(pop)
        ' POP alone fills only the first group, so COMBO is offered in AvailableDeals but not yet
        ' applied.
        Assert.Equal(0, order.Applied)
        Assert.Equal("COMBO", Codes(order.Controller.AvailableDeals))
        order.Sell(cola)

        Assert.Equal(1, order.Applied)
        Dim deal = order.Controller.ActiveDeals.Single()
        Assert.True(deal.IsActive)
        Assert.Same(deal, pop.Deal)
        Assert.Same(deal, cola.Deal)
        ' POP falls from 6.00 to the fixed 4.00, saving 2.00. COLA falls from 3.00 to half, 1.50,
        ' saving 1.50. Together that is 3.50.
        Assert.Equal((4D, 1.5D, 3.5D), (pop.NewValue, cola.NewValue, deal.Savings))

        ' A popcorn dearer in the deal (4.00 for a 3.00 one) is refused while the drink's group can
        ' save no more than 0.50 of that.
        Dim dear As New Order(ComboController())
        ' Groups(1) is the DRINK group, the second one in ComboController.
        dear.Controller.DealTypes(0).Groups(1).MaximumSavings = 0.5D
        dear.Sell(New Concession("POP", 3D))
        Assert.Empty(dear.Controller.AvailableDeals)
    End Sub

    <Fact>
    Public Sub ApplyDealToItem_TimeRangeVoucherAndPackageRulesKeepDealsOff()
        Dim data As New DealData()
        data.Deal("SUNDAY", days:="YNNNNNN")
        data.Concession("SUNDAY", 1, 1, 1, 1D, itemId:="S")
        data.Deal("EVENING", startTime:=1700, endTime:=2000)
        data.Concession("EVENING", 1, 2, 1, 1D, itemId:="E")
        data.Deal("VOUCHER", exclusiveTo:="V")
        data.Concession("VOUCHER", 1, 3, 1, 1D, itemId:="V")
        data.Deal("NOPACK", excludeInPackages:="Y")
        data.Concession("NOPACK", 1, 4, 1, 1D, itemId:="P")
        data.Deal("PACK")
        data.Concession("PACK", 1, 5, 1, 1D, itemId:="Q")
        data.Deal("AFTERNOON", startTime:=1400, endTime:=1500)
        data.Concession("AFTERNOON", 1, 6, 1, 1D, itemId:="A")
        ' For AFTERNOON to apply while EVENING and SUNDAY do not, the time the controller checks
        ' must fall between 1400 and 1500, on a day outside SUNDAY's mask.
        Dim order As New Order(data.Controller())
        Dim meal As New Concession("MEAL", 10D)

        ' P and Q are both sold inside the MEAL package, which NOPACK refuses and PACK allows. V
        ' gets no deal because of VOUCHER's exclusiveTo.
        order.Sell(New Concession("S", 3D), New Concession("E", 3D), New Concession("V", 3D),
                   New Concession("P", 3D, package:=meal), New Concession("Q", 3D, package:=meal), New Concession("A", 3D))

        Assert.Equal("PACK,AFTERNOON", Codes(order.Controller.ActiveDeals))
    End Sub

    <Fact>
    Public Sub ApplyDealToItem_LimitPerOrderCountsTheOrdersDeals()
        Dim data As New DealData()
        data.Deal("ONCE", limit:=1)
        data.Concession("ONCE", 1, 1, 1, 1D, itemId:="L")
        Dim order As New Order(data.Controller())
        Dim first As New Concession("L", 3D), second As New Concession("L", 3D)

        ' Each L item could complete ONCE on its own, but the limit of 1 lets only the first one
        ' do so.
        order.Sell(first, second)

        Assert.Equal(1, order.Controller.ActiveDeals.Count)
        Assert.NotNull(first.Deal)
        Assert.Null(second.Deal)
    End Sub

    <Theory>
    <InlineData(ReplacementMethod.HighestSavings, "LARGE")>
    <InlineData(ReplacementMethod.LowestSavings, "SMALL")>
    Public Sub ItemReplacementMethod_DecidesWhetherALaterItemTakesAnAppliedDealsSlot(ByVal method As ReplacementMethod, ByVal kept As String)
        Dim data As New DealData()
        data.Deal("COMBO")
        ' Both groups are half price, so SMALL saves 2.00 and LARGE 3.00. With only one drink,
        ' just one of the two popcorns can join the deal.
        data.Concession("COMBO", 1, 11, 3, 50D, classCode:="POPCORN")
        data.Concession("COMBO", 2, 12, 3, 50D, classCode:="DRINK")
        Dim controller = data.Controller()
        controller.ItemReplacementMethod = method
        Dim order As New Order(controller)
        Dim small As New Concession("SMALL", 4D, "POPCORN"), large As New Concession("LARGE", 6D, "POPCORN")

        ' LARGE is sold after the deal has formed with SMALL. The method decides whether LARGE
        ' takes SMALL's place: HighestSavings lets it, LowestSavings does not.
        order.Sell(small, New Concession("COLA", 3D, "DRINK"), large)

        Dim deal = controller.ActiveDeals.Single()
        Assert.Equal(kept, If(small.Deal Is deal, "SMALL", If(large.Deal Is deal, "LARGE", "")))
        ' The popcorn that lost the slot is left with no deal.
        Assert.Null(If(kept = "SMALL", large, small).Deal)
    End Sub

    <Fact>
    Public Sub SelectDeal_AsksForTheMissingItemsAndSellsThem_ACancelRollsBack()
        Dim order = Combo()
        Dim controller = order.Controller
        Dim pop As New Concession("POP", 6D)
        ' This item is added to Items without Sell, so no deal is applied to it yet.
        order.Items.Add(pop)
        Dim asked As New List(Of Integer)
        AddHandler controller.SelectConcession, Sub(sender, e)
                                                    asked.Add(e.Group.Sequence)
                                                    ' Answers each group with POP or COLA according to
                                                    ' its sequence, and hands back the group's first
                                                    ' component.
                                                    e.Item = If(e.Group.Sequence = 1, "POP", "COLA")
                                                    e.SalePrice = If(e.Group.Sequence = 1, 6D, 3D)
                                                    e.Component = e.Group.Components(0)
                                                End Sub
        Dim cancel As Boolean
        Dim sold As New List(Of OrderItem)
        AddHandler controller.SellConcession, Sub(sender, e)
                                                  ' Every sold item is built as a DRINK at 3.00,
                                                  ' whatever was asked for. Once cancel is set, the
                                                  ' COLA sale is refused.
                                                  e.OrderItem = New Concession(CStr(e.ItemToSell), 3D, "DRINK")
                                                  sold.Add(e.OrderItem)
                                                  e.Cancel = cancel AndAlso CStr(e.ItemToSell) = "COLA"
                                              End Sub
        Dim deleted As New List(Of OrderItem)
        AddHandler controller.DeleteSoldItems, Sub(sender, e) deleted.AddRange(e.Items)

        Dim deal = controller.CreateDeal(controller.DealTypes(0))
        controller.SelectDeal(deal, True)
        ' POP already fills group 1, so only group 2 is asked for.
        Assert.Equal({2}, asked)
        Assert.True(deal.IsActive)
        Assert.Same(deal, pop.Deal)
        Assert.Same(deal, sold(0).Deal)
        ' The sold drink is priced at half of 3.00.
        Assert.Equal(1.5D, sold(0).NewValue)

        ' Both are missing now, and the sale of the second is refused.
        cancel = True
        Dim refused = controller.CreateDeal(controller.DealTypes(0))
        controller.SelectDeal(refused, False)
        ' POP now belongs to the first deal, so this call adds questions for group 1 and then
        ' group 2.
        Assert.Equal({2, 1, 2}, asked)
        Assert.False(refused.IsActive)
        ' The POP sold for the refused deal is handed to DeleteSoldItems once the COLA sale is
        ' cancelled.
        Assert.Equal("POP", CType(deleted.Single(), Concession).ItemId)
        Assert.Throws(Of ArgumentNullException)(Sub() controller.SelectDeal(Nothing, False))
    End Sub

    <Fact>
    Public Sub DeleteDealItem_RefillsFromTheGroup_ElseBreaksTheDealAndRetriesItsItems()
        Dim data As New DealData()
        data.Deal("TWO")
        ' Group 1 can hold two popcorns, each at half price.
        data.Concession("TWO", 1, 11, 3, 50D, classCode:="POPCORN", max:=2)
        data.Concession("TWO", 2, 12, 1, 1D, classCode:="DRINK")
        Dim order As New Order(data.Controller())
        Dim controller = order.Controller
        Dim first As New Concession("POP", 4D, "POPCORN"), second As New Concession("POP", 4D, "POPCORN"), cola As New Concession("COLA", 3D, "DRINK")
        order.Sell(first, second, cola)
        Dim deal = controller.ActiveDeals.Single()

        order.Items.Remove(first)
        ' first was at 2.00 in the deal and goes back to 4.00. second stays in the deal and
        ' becomes its first item.
        controller.DeleteDealItem(first, controller.ActiveDeals.ToList())
        Assert.True(deal.IsActive)
        Assert.Null(first.Deal)
        Assert.Equal(4D, first.NewValue)
        Assert.Same(deal, second.Deal)
        Assert.Equal(second, deal.Items(0).OrderItem)

        order.Items.Remove(cola)
        ' Without its drink the deal cannot stand, so it is broken and its remaining popcorn is
        ' tried again.
        controller.DeleteDealItem(cola, controller.ActiveDeals.ToList())
        Assert.Empty(controller.ActiveDeals)
        Assert.Null(second.Deal)
        ' The freed popcorn starts a new deal; the broken one is no longer available.
        Dim retried = controller.AvailableDeals.Single()
        Assert.NotSame(deal, retried)
        Assert.Equal(second, retried.Items(0).OrderItem)
        Assert.Throws(Of ArgumentNullException)(Sub() controller.DeleteDealItem(Nothing, controller.ActiveDeals))
    End Sub

    <Fact>
    Public Sub RestoringASavedOrder_CreateDealAddItemToDealAndApplyExistingDeals()
        Dim order = Combo()
        Dim controller = order.Controller
        Dim pop As New Concession("POP", 6D), cola As New Concession("COLA", 3D, "DRINK"), tea As New Concession("TEA", 2D)

        Dim deal = controller.CreateDeal(controller.DealTypes(0))
        ' 11 and 12 are the component ids of ComboController's two groups.
        controller.AddItemToDeal(pop, True, 11, deal)
        controller.AddItemToDeal(cola, True, 12, deal)
        ' A deal that the deal types no longer hold keeps its items as tracking items.
        Dim old = controller.CreateDeal("OLD", "Old", "A deal of old")
        controller.AddItemToDeal(tea, True, 99, old)
        ' The Nothing entry sits among the deals, and the assertions show that it is passed over.
        controller.ApplyExistingDeals({deal, Nothing, old}, True)

        Assert.Equal("COMBO,OLD", Codes(controller.ActiveDeals))
        Assert.Equal("COMBO", Codes(controller.AvailableDeals))
        ' The saved prices stand: POP 4.00, COLA 1.50, and TEA keeps 2.00 under the old deal.
        Assert.Equal((4D, 1.5D, 2D), (pop.NewValue, cola.NewValue, tea.NewValue))
        Assert.Same(old, tea.Deal)
        Assert.True(old.Immutable)
    End Sub

    <Fact>
    Public Sub ClearOrder_EmptiesTheDealLists_AndRevokesOnlyWhenAsked()
        Dim order = Combo()
        Dim pop As New Concession("POP", 6D), cola As New Concession("COLA", 3D, "DRINK")
        order.Sell(pop, cola)
        Dim deal = pop.Deal

        ' With no argument, ClearOrder empties both lists and deactivates the deal, yet the items
        ' keep their reference to it.
        order.Controller.ClearOrder()
        Assert.Empty(order.Controller.ActiveDeals)
        Assert.Empty(order.Controller.AvailableDeals)
        Assert.False(deal.IsActive)
        Assert.Same(deal, pop.Deal)

        Dim pop2 As New Concession("POP", 6D), cola2 As New Concession("COLA", 3D, "DRINK")
        ' The earlier items are cleared so that only pop2 and cola2 can form the new deal.
        order.Items.Clear()
        order.Sell(pop2, cola2)
        ' With True, the items lose the deal and go back to their sold prices, 6.00 and 3.00.
        order.Controller.ClearOrder(True)
        Assert.Null(pop2.Deal)
        Assert.Equal((6D, 3D), (pop2.NewValue, cola2.NewValue))
    End Sub

    <Fact>
    Public Sub Serialization_LoadedDealTypesSurvive_WithNewEmptyOrderLists()
        Dim controller = ComboController()
        ' The point-of-sale's handlers, of a class that is not serializable, stay behind.
        Dim subscribed As New Order(controller)
        ' The copy keeps the loaded deal types, but not the handlers that subscribed added.
        Dim copy = SiteDb.RoundTrip(controller)

        Assert.Empty(copy.AvailableDeals)
        Assert.Empty(copy.ActiveDeals)
        Dim order As New Order(copy)
        order.Sell(New Concession("POP", 6D), New Concession("COLA", 3D, "DRINK"))
        Assert.Equal(3.5D, copy.ActiveDeals.Single().Savings)
        ' Sales through the copy count only on the copy's own order, never on the one subscribed
        ' to the original.
        Assert.Equal((1, 0), (order.Applied, subscribed.Applied))
    End Sub

End Class
