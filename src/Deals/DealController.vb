' Coordinates promotion deals for an order. It loads deal definitions, fits incoming order items
' into deals already on the order or into new ones, picks and applies the best deal, and
' dismantles deals when items are deleted. Deal instances sit in m_AvailableDeals while they are
' candidates holding an item, and join m_ActiveDeals once ApplyDeal applies them. Choosing and
' selling extra items is delegated to the point of sale through events, with DeleteSoldItems used
' for rollback. LoadDealTypes must run before ApplyDealToItem(orderItem), which iterates
' m_DealTypes. Only settings and deal types survive serialization.
Imports System.Runtime.Serialization

Namespace Deals
	<Serializable> Public Class DealController
		' Events; their handlers are the point-of-sale's and are not serialized.
		<NonSerialized()> Public Event GetOrderItems As EventHandler(Of GetOrderItemsEventArgs)
		<NonSerialized()> Public Event DealApplied As EventHandler
		<NonSerialized()> Public Event SelectConcession As EventHandler(Of SelectItemEventArgs)
		<NonSerialized()> Public Event SelectTicket As EventHandler(Of SelectItemEventArgs)
		<NonSerialized()> Public Event SellConcession As EventHandler(Of SellDealItemEventArgs)
		<NonSerialized()> Public Event SellTicket As EventHandler(Of SellDealItemEventArgs)
		<NonSerialized()> Public Event DeleteSoldItems As EventHandler(Of DeleteSoldItemEventArgs)

		' Configurable Properties
		Public Property CurrencyScale As Integer
		Public Property StartOfDayHours As Integer
		''' <summary>
		''' Decides both which deal slot an item joins in GetMatchingAvailableDeals and which
		''' complete deal AutoSelectDeal applies.
		''' </summary>
		Public Property ItemReplacementMethod As ReplacementMethod = ReplacementMethod.HighestSavings

		' Members
		Private m_DealTypes As DealInfoCollection
		''' <summary>
		''' Field initializers do not run when an object is deserialized, so these lists are rebuilt
		''' in OnDeserialized.
		''' </summary>
		<NonSerialized()> Private m_AvailableDeals As New DealCollection
		<NonSerialized()> Private m_ActiveDeals As New ActiveDealCollection

		' Private Structures
		Private Structure MatchingDeal
			Public Code As String
			Public Deal As Deal
			Public DealItem As Item
			Public Component As Component
			Public ActiveItems As Boolean
			Public Savings As Decimal
			Public Margin As Decimal
		End Structure

		' Public properties
		Public ReadOnly Property DealTypes() As DealInfoCollection
			Get
				Return m_DealTypes
			End Get
		End Property
		Public ReadOnly Property AvailableDeals As DealCollection
			Get
				Return m_AvailableDeals
			End Get
		End Property
		Public ReadOnly Property ActiveDeals As DealCollection
			Get
				Return m_ActiveDeals
			End Get
		End Property

		' Public methods
		Public Sub LoadDealTypes(reader As Data.IDCDataReader, priceBook As clsPriceBook)
			' Reads two result sets. The first has one row per component, grouped by promotion
			' code and group number, and a Group is built from the first row seen for each group
			' number. The second has one row per deal header, and a DealInfo is built only for
			' codes whose groups all received at least one component. The loaded set replaces
			' m_DealTypes as a whole.
			Dim tempGroups As New Dictionary(Of String, List(Of Tuple(Of Group, List(Of Component))))
			Dim groupComps As List(Of Component)
			Dim groupInfo As Tuple(Of Group, List(Of Component))
			Dim groupsset As List(Of Tuple(Of Group, List(Of Component)))
			Do While reader.Read
				Dim code As String = reader.GetString("PromotionH_strCode")
				Dim groupSeq As Integer = reader.GetInt32("PromotionDG_intGroupNo")
				If tempGroups.ContainsKey(code) Then
					groupsset = tempGroups(code)
				Else
					groupsset = New List(Of Tuple(Of Group, List(Of Component)))
					tempGroups.Add(code, groupsset)
				End If

				groupInfo = Nothing
				For Each tmpInfo In groupsset
					If tmpInfo.Item1.Sequence = groupSeq Then
						groupInfo = tmpInfo
						Exit For
					End If
				Next

				If groupInfo Is Nothing OrElse groupInfo.Item1.Sequence <> groupSeq Then
					groupComps = New List(Of Component)
					Dim group As New Group(reader, groupComps)
					groupInfo = Tuple.Create(group, groupComps)
					groupsset.Add(groupInfo)
				End If

				Dim itemID As Integer = reader.GetInt32("PromotionD_intID")
				Dim comp As Component
				' A nonzero detail id marks a concession row and zero marks a ticket row. Rows
				' whose kind does not match their group's kind are skipped, which can leave a
				' group empty.
				If itemID Then
					If groupInfo.Item1.IsTicketGroup Then Continue Do
					comp = New ConcessionComponent(reader, priceBook)
				Else
					If Not groupInfo.Item1.IsTicketGroup Then Continue Do
					comp = New TicketComponent(reader)
				End If
				groupInfo.Item2.Add(comp)
			Loop

			' The header rows are required. Without a second result set, this throws before the
			' assignment, so m_DealTypes keeps its previous value.
			If Not reader.NextResult Then Throw New DataException("Unable to retrieve deal components")

			Dim newDeals As New List(Of DealInfo)
			Do While reader.Read
				Dim code As String = reader.GetString("PromotionH_strCode")
				If tempGroups.ContainsKey(code) Then
					Dim groups As New List(Of Group)
					For Each group In tempGroups(code)
						' One empty group drops the whole deal. Example: a code whose group 2 is a
						' ticket group but received only concession rows is never added.
						If group.Item2.Count = 0 Then
							GoTo next_deal
						Else
							groups.Add(group.Item1)
						End If
					Next
					newDeals.Add(New DealInfo(Me, reader, groups))
				End If
next_deal:
			Loop
			m_DealTypes = New DealInfoCollection(newDeals)
		End Sub
		Public Sub ClearOrder(Optional revokeDealItems As Boolean = False)
			' Walks each deal's items from the last index. Applied pricing is revoked only for
			' active deals, and then the order item is detached. Without revokeDealItems, order
			' items keep whatever was applied and only the lists are cleared.
			If revokeDealItems Then
				For Each deal In m_AvailableDeals
					For index As Integer = deal.Items.Count - 1 To 0 Step -1
						Dim item As Item = deal.Items(index)
						If deal.IsActive Then item.RevokeDeal()
						item.DetachOrderItem()
					Next
				Next
			End If
			m_ActiveDeals.Clear()
			m_AvailableDeals.Clear()
		End Sub
		Public Sub ApplyDealToItem(orderItem As OrderItem)
			' Collects each deal type with at least one component this item matches, each at most
			' once. It then runs the full matching with auto-selection and replacements enabled.
			Dim deals As New List(Of DealInfo)
			For Each deal In m_DealTypes
				Dim matchFound As Boolean = False
				For Each group In deal.Groups
					For Each comp In group.Components
						If orderItem.IsMatch(comp) Then
							deals.Add(deal)
							matchFound = True
							Exit For
						End If
					Next
					If matchFound Then Exit For
				Next
			Next
			ApplyDealToItem(orderItem, deals, True, True)
		End Sub
		Public Sub ApplyDealToItem(orderItem As OrderItem, potentialDeals As IList(Of DealInfo))
			ApplyDealToItem(orderItem, potentialDeals, True, True)
		End Sub
		Public Sub ApplyDealToItem(orderItem As OrderItem, potentialDeals As IList(Of DealInfo), autoselect As Boolean)
			ApplyDealToItem(orderItem, potentialDeals, autoselect, True)
		End Sub
		''' <summary>
		''' First fits the item into deals that are already available. It then tries to start one
		''' new deal for each remaining potential deal type, and finally auto-selects among every
		''' deal the item joined. Invalid items are ignored.
		''' </summary>
		Friend Sub ApplyDealToItem(orderItem As OrderItem, potentialDeals As IList(Of DealInfo), autoSelect As Boolean, allowReplacements As Boolean)
			If Not orderItem.IsValid Then Exit Sub

			Dim matchingDeals As IList(Of Deal) = GetMatchingAvailableDeals(orderItem, potentialDeals, allowReplacements)
			For Each dealInfo In potentialDeals
				If dealInfo.RequireVoucher Then Continue For
				If Not dealInfo.VerifyTimeRange(orderItem.SaleDateTime) Then Continue For
				If orderItem.IsPackageItem Then
					Dim allowed As Boolean = False
					If orderItem.IsConcession AndAlso dealInfo.AllowConcessionsInPackages Then
						allowed = True
					ElseIf orderItem.IsTicket AndAlso dealInfo.AllowTicketsInPackages Then
						allowed = True
					End If
					If Not allowed Then Continue For
				End If

				Dim dealCode As String = dealInfo.Code

				Dim existingDeal As Deal = orderItem.Deal
				If existingDeal IsNot Nothing AndAlso existingDeal.Code = dealCode Then Continue For
				' matchingDeals also receives deals created earlier in this loop, so a code
				' repeated in potentialDeals yields at most one new deal.
				If matchingDeals.Any(Function(d) d.Code = dealCode) Then Continue For

				' Counts instances of this code among available deals; a limit of zero or less
				' means no limit. Example: a limit of 2 with two available instances skips
				' creation.
				If dealInfo.LimitPerOrder > 0 Then
					Dim counter As Integer = 0
					For Each orderDeal In m_AvailableDeals
						If orderDeal.Code = dealCode Then counter += 1
					Next
					If counter >= dealInfo.LimitPerOrder Then Continue For
				End If

				Dim created As Deal = dealInfo.CreateDeal(Me, orderItem, allowReplacements)
				If created Is Nothing Then Continue For

				' A new deal is kept only when its value groups are selected and at most one
				' mandatory item is missing. Example: 3 mandatory with 2 selected gives 1 and is
				' kept; with 1 selected it gives 2, and the deal is dropped without being
				' registered.
				Dim reqItems As Integer = created.MandatoryItemCount - created.MandatoryItemSelectedCount
				If created.ValueGroupsSelected AndAlso reqItems <= 1 Then
					m_AvailableDeals.Add(created)
					matchingDeals.Add(created)
					For Each item In created.Items
						If item.OrderItem IsNot Nothing Then item.OrderItem.AddToAvailableDeals(created)
					Next
				End If
			Next
			If matchingDeals.Count > 0 Then
				If autoSelect Then
					AutoSelectDeal(matchingDeals)
				End If
			End If
		End Sub
		Public Sub AddItemToDeal(orderItem As OrderItem, isConcession As Boolean, componentKey As Integer, deal As Deal)
			AddItemToDeal(orderItem, isConcession, componentKey, deal, False)
		End Sub
		''' <summary>
		''' Uses the first slot that is either empty or, with replaceItem, holds an item whose
		''' component key equals componentKey. That slot's group must also have a component of the
		''' requested kind with that key. If no slot fits, the deal becomes immutable and the order
		''' item is kept in an extra Item with no group or component.
		''' </summary>
		Public Sub AddItemToDeal(orderItem As OrderItem, isConcession As Boolean, componentKey As Integer, deal As Deal, replaceItem As Boolean)
			For Each item In deal.Items
				If item.OrderItem IsNot Nothing AndAlso _
						(Not replaceItem OrElse item.OrderItem.Component.Key <> componentKey) Then Continue For
				For Each comp In item.Group.Components
					If isConcession AndAlso Not TypeOf comp Is ConcessionComponent Then Continue For
					If Not isConcession AndAlso Not TypeOf comp Is TicketComponent Then Continue For
					If comp.Key = componentKey Then
						item.AttachOrderItem(orderItem, CurrencyScale, comp)
						orderItem.AddToAvailableDeals(deal)
						Exit Sub
					End If
				Next
			Next

			deal.Immutable = True
			Dim trackItem As New Item(Nothing, True)
			trackItem.AttachOrderItem(orderItem, CurrencyScale, Nothing)
			deal.Items.Add(trackItem)
		End Sub
		''' <summary>
		''' This overload registers the new deal as available. The ad hoc overload below returns an
		''' immutable deal that is not added to any list.
		''' </summary>
		Public Function CreateDeal(dealInfo As DealInfo) As Deal
			Dim result As Deal = dealInfo.CreateDeal(Me)
			m_AvailableDeals.Add(result)
			Return result
		End Function
		Public Function CreateDeal(code As String, shortDescription As String, description As String) As Deal
			Dim result As New Deal(Me, code, shortDescription, description)
			result.Immutable = True
			Return result
		End Function
		''' <summary>
		''' Optionally pulls matching order items from the point of sale and offers each one that
		''' has no deal to this deal. It then asks for any items still missing. The deal is applied
		''' only if that selection was not cancelled.
		''' </summary>
		Public Sub SelectDeal(deal As Deal, applyExistingItems As Boolean)
			If deal Is Nothing Then Throw New ArgumentNullException("deal")

			' Add deals
			If applyExistingItems Then
				Dim itemArgs As New GetOrderItemsEventArgs(deal.Code, Nothing, deal.AllowConcessionsInPackages, deal.AllowTicketsInPackages)
				OnGetOrderItems(itemArgs)
				For i As Integer = 0 To itemArgs.Items.Count - 1
					Dim item As OrderItem = itemArgs.Items(i)
					If item.Deal Is Nothing Then deal.TryAddItem(item, True, Nothing)
				Next
			End If

			If Not SelectAdditionalItems(deal) Then Exit Sub

			' Apply the deal
			ApplyDeal(deal, True)
		End Sub
		Public Sub DeleteDealItem(orderItem As OrderItem, deals As IList(Of Deal))
			DeleteDealItem(orderItem, deals, True)
		End Sub
		''' <summary>
		''' For an emptied mandatory slot, a refill is tried from another filled optional slot of
		''' the same deal. If none fits, every item is stripped from the deal and queued for
		''' reapplication with the deal types sharing its code, and the deal leaves the active list.
		''' Afterwards, available deals that are no longer viable are dropped and the queued items
		''' are matched again.
		''' </summary>
		Public Sub DeleteDealItem(orderItem As OrderItem, deals As IList(Of Deal), revokeDealsFromAllItems As Boolean)
			If orderItem Is Nothing Then Throw New ArgumentNullException("orderItem")
			If deals Is Nothing Then Throw New ArgumentNullException("deals")

			Dim reapply As New List(Of Tuple(Of OrderItem, List(Of DealInfo)))

			For Each deal In deals
				Dim item As Item = Nothing
				For Each dItem In deal.Items
					If dItem.OrderItem Is Nothing Then
						Continue For
					ElseIf dItem.OrderItem.Equals(orderItem) Then
						item = dItem
						Exit For
					End If
				Next
				If item Is Nothing Then Continue For

				If deal.IsActive Then item.RevokeDeal()

				item.DetachOrderItem()

				If Not item.IsMandatory Then Continue For
				'Check to remove mandatory concession in package when user add new concession that's not apart of the package
				If revokeDealsFromAllItems Then
					' Try to move another item into this spot
					For Each dItem In deal.Items
						If dItem.OrderItem Is Nothing Then Continue For
						If dItem.IsMandatory Then Continue For

						' A donor from the same group keeps its own component, and the slot is
						' applied without updating values. A donor from another group must match
						' one of this slot's components, and it is revoked and reapplied with a
						' value update.
						If dItem.Group.Sequence = item.Group.Sequence Then
							item.AttachOrderItem(dItem.OrderItem, CurrencyScale, dItem.OrderItem.Component)
							item.ApplyDeal(deal, False)
							dItem.DetachOrderItem()
							Exit For
						End If

						Dim comp As Component = item.FindMatchingComponent(dItem.OrderItem)
						If comp IsNot Nothing Then
							Dim otherOI As OrderItem = dItem.OrderItem
							dItem.RevokeDeal()
							dItem.DetachOrderItem()
							item.AttachOrderItem(otherOI, CurrencyScale, comp)
							item.ApplyDeal(deal, True)
							Exit For
						End If
					Next

					' Only a mandatory slot that is still empty goes on to dismantle the deal.
					If item.OrderItem IsNot Nothing Then Continue For

					For pos As Integer = deal.Items.Count - 1 To 0 Step -1
						Dim dItem As Item = deal.Items(pos)
						If dItem.OrderItem IsNot Nothing Then
							Dim reapplyInfo As Tuple(Of OrderItem, List(Of DealInfo)) = Nothing
							For Each storedItem In reapply
								If storedItem.Item1.Equals(dItem.OrderItem) Then
									reapplyInfo = storedItem
									Exit For
								End If
							Next

							If reapplyInfo Is Nothing Then
								reapplyInfo = Tuple.Create(dItem.OrderItem, New List(Of DealInfo))
								reapply.Add(reapplyInfo)
							End If
							' An order item released from several deals collects their deal types
							' in one entry, so it is reapplied only once.
							reapplyInfo.Item2.AddRange(m_DealTypes.Where(Function(d) d.Code = deal.Code))
							If deal.IsActive Then dItem.RevokeDeal()
							dItem.OrderItem.RemoveFromAvailableDeals(deal)
							dItem.DetachOrderItem()
						End If
					Next
					If deal.IsActive Then RemoveDeal(deal)
				End If
			Next

			' Uses the same viability test as for newly created deals. Iterating from the end
			' keeps RemoveAt from shifting entries not yet visited.
			For index As Integer = m_AvailableDeals.Count - 1 To 0 Step -1
				Dim deal As Deal = m_AvailableDeals(index)
				If Not deal.ValueGroupsSelected OrElse _
						deal.MandatoryItemCount - deal.MandatoryItemSelectedCount > 1 Then
					' This deal is no longer available
					For Each item In deal.Items
						If item.OrderItem Is Nothing Then Continue For
						item.OrderItem.RemoveFromAvailableDeals(deal)
					Next
					m_AvailableDeals.RemoveAt(index)
				End If
			Next

			' Attempt to reapply any deal info
			For Each temp In reapply
				ApplyDealToItem(temp.Item1, temp.Item2, True, True)
			Next
		End Sub
		Public Sub ApplyExistingDeals(deals As IEnumerable(Of Deal), updateValue As Boolean)
			For Each deal In deals
				If deal IsNot Nothing Then
					ApplyDeal(deal, updateValue)
				End If
			Next
		End Sub

		' Events
		Protected Friend Overridable Sub OnGetOrderItems(e As GetOrderItemsEventArgs)
			RaiseEvent GetOrderItems(Me, e)
		End Sub
		Protected Overridable Sub OnDealApplied()
			RaiseEvent DealApplied(Me, EventArgs.Empty)
		End Sub
		Protected Overridable Sub OnSelectConcession(e As SelectItemEventArgs)
			RaiseEvent SelectConcession(Me, e)
		End Sub
		Protected Overridable Sub OnSelectTicket(e As SelectItemEventArgs)
			RaiseEvent SelectTicket(Me, e)
		End Sub
		Protected Overridable Sub OnSellConcession(e As SellDealItemEventArgs)
			RaiseEvent SellConcession(Me, e)
		End Sub
		Protected Overridable Sub OnSellTicket(e As SellDealItemEventArgs)
			RaiseEvent SellTicket(Me, e)
		End Sub
		Protected Overridable Sub OnDeleteSoldItems(e As DeleteSoldItemEventArgs)
			RaiseEvent DeleteSoldItems(Me, e)
		End Sub

		<OnDeserialized()> Private Sub OnDeserialized(context As StreamingContext)
			m_AvailableDeals = New DealCollection
			m_ActiveDeals = New ActiveDealCollection
		End Sub

		' Private methods
		Private Function GetMatchingAvailableDeals(orderItem As OrderItem, potentialDeals As IList(Of DealInfo), allowReplacements As Boolean) As IList(Of Deal)
			' Works on a snapshot array of the available deals and returns an empty list when
			' there are none.
			Dim result As New List(Of Deal)
			Dim available(m_AvailableDeals.Count - 1) As Deal
			If available.Length <= 0 Then Return result

			m_AvailableDeals.CopyTo(available, 0)

			' One slot per potential deal. FindIndex returns the first slot with a code, so
			' duplicate codes share that slot.
			Dim potentialDealCodes(potentialDeals.Count - 1) As MatchingDeal
			For index As Integer = 0 To potentialDealCodes.Length - 1
				potentialDealCodes(index).Code = potentialDeals(index).Code
			Next

			' Perform two passes, the first to find active matches and the second to find non-active replacements
			' This ensures that there isn't an infinite loop of deals replacing each other
			Dim activeCheck As Boolean = True
			Do While True
				For Each deal In available
					If deal.IsActive <> activeCheck Then Continue For

					If orderItem.IsPackageItem Then
						If Not deal.AllowConcessionsInPackages AndAlso orderItem.IsConcession Then Continue For
						If Not deal.AllowTicketsInPackages AndAlso orderItem.IsTicket Then Continue For
					End If

					Dim dealCode As String = deal.Code
					Dim dealCodeIndex As Integer = Array.FindIndex(potentialDealCodes, Function(t) t.Code = dealCode)
					If dealCodeIndex < 0 Then Continue For

					With potentialDealCodes(dealCodeIndex)
						' In the inactive pass, a code already matched to an active deal keeps
						' that match.
						If activeCheck = False AndAlso .Deal IsNot Nothing AndAlso .Deal.IsActive Then Continue For

						' Find a good end point for this item
						Dim comp As Component = Nothing
						Dim replaceable As Item = deal.GetInsertionItem(orderItem, allowReplacements, comp)
						If replaceable Is Nothing Then Continue For

						Dim hasActiveAlready As Boolean = False
						' Records whether an inactive deal already holds order items that belong
						' to some deal. A candidate without such items is preferred over one with
						' them.
						If Not deal.IsActive Then hasActiveAlready = deal.Items.Any(Function(item) item.OrderItem IsNot Nothing AndAlso item.OrderItem.Deal IsNot Nothing)
						If .Deal Is Nothing Then
							' Default match?
							.Deal = deal
							.DealItem = replaceable
							.Component = comp
							.ActiveItems = hasActiveAlready

							Dim replacedItem As OrderItem = replaceable.OrderItem
							If replacedItem IsNot Nothing Then
								Dim discount As Decimal = comp.GetDiscountedValue(replacedItem.OriginalValue, CurrencyScale)
								.Savings = replacedItem.OriginalValue - discount
								.Margin = discount - replacedItem.Cost
							End If
						Else
							' Is this better than the current match?
							Dim reuseAlternate As Boolean = False
							If hasActiveAlready <> .ActiveItems Then
								If .ActiveItems Then
									reuseAlternate = True
								Else
									Continue For
								End If
							End If

							' Otherwise an empty slot wins outright, and two displacing candidates
							' are compared on the item each would displace. The new one wins when
							' its displaced savings are smaller under HighestSavings, larger under
							' LowestSavings, or its margin is smaller under HighestMargin.
							' Example: stored savings of 2.00 against a displaced item at 6.00
							' discounted to 5.00 (1.00 saved) switches under HighestSavings.
							Dim cheaper As Boolean = False
							If reuseAlternate Then
								cheaper = True
							ElseIf replaceable.OrderItem Is Nothing Then
								cheaper = True
							Else
								Dim item As OrderItem = replaceable.OrderItem
								Dim newDiscount As Decimal = comp.GetDiscountedValue(item.OriginalValue, CurrencyScale)
								Select Case ItemReplacementMethod
									Case ReplacementMethod.LowestSavings
										If .Savings < item.OriginalValue - newDiscount Then cheaper = True
									Case ReplacementMethod.HighestSavings
										If .Savings > item.OriginalValue - newDiscount Then cheaper = True
									Case ReplacementMethod.HighestMargin
										If .Margin > newDiscount - item.Cost Then cheaper = True
								End Select
							End If

							If cheaper Then
								.Deal = deal
								.DealItem = replaceable
								.Component = comp
								.ActiveItems = hasActiveAlready
								Dim replacedItem As OrderItem = replaceable.OrderItem
								If replacedItem IsNot Nothing Then
									Dim discount As Decimal = comp.GetDiscountedValue(replacedItem.OriginalValue, CurrencyScale)
									.Savings = replacedItem.OriginalValue - discount
									.Margin = discount - replacedItem.Cost
								End If
							End If
						End If
					End With
				Next

				If activeCheck Then activeCheck = False Else Exit Do
			Loop

			' Add each non-empty value to the DealItem
			For index As Integer = 0 To potentialDealCodes.Length - 1
				With potentialDealCodes(index)
					If .Deal IsNot Nothing Then
						.Deal.AddItem(orderItem, .DealItem, .Component)
						orderItem.AddToAvailableDeals(.Deal)
						result.Add(.Deal)
					End If
				End With
			Next

			Return result
		End Function
		''' <summary>
		''' Applies the first deal in the list that is already active, if any. Otherwise it
		''' considers complete deals, whose order items belong to no deal and accept this one, and
		''' chooses by ItemReplacementMethod; ties keep the earlier deal. Returns whether a deal was
		''' applied.
		''' </summary>
		Private Function AutoSelectDeal(deals As IList(Of Deal)) As Boolean
			' Is there an active deal that could apply?
			For Each deal In deals
				If deal.IsActive Then
					ApplyDeal(deal, True)
					Return True
				End If
			Next

			' No applied deal, get cheapest from value groups
			Dim topDeal As Deal = Nothing
			Dim minValue As Decimal
			' Under HighestSavings the start value is zero, so a deal whose savings are zero or
			' less is never auto-applied.
			Select Case ItemReplacementMethod
				Case ReplacementMethod.LowestSavings
					minValue = Decimal.MaxValue
				Case ReplacementMethod.HighestMargin
					minValue = Decimal.MinValue
				Case Else
					minValue = 0
			End Select

			For Each deal In deals
				If Not deal.ValueGroupsSelected OrElse _
						deal.MandatoryItemSelectedCount < deal.MandatoryItemCount Then Continue For

				Dim validPrice As Boolean = True
				Dim discountPrice As Decimal = deal.Savings
				For Each item In deal.Items
					If item.OrderItem Is Nothing Then
						Continue For
					ElseIf item.OrderItem.Deal IsNot Nothing Then
						validPrice = False
					ElseIf Not item.OrderItem.CanApplyDeal(deal) Then
						validPrice = False
					End If
				Next
				If Not validPrice Then Continue For

				Select Case ItemReplacementMethod
					Case ReplacementMethod.LowestSavings
						If minValue > deal.Savings Then
							minValue = deal.Savings
							topDeal = deal
						End If
					Case ReplacementMethod.HighestSavings
						If minValue < deal.Savings Then
							minValue = deal.Savings
							topDeal = deal
						End If
					Case ReplacementMethod.HighestMargin
						If minValue < deal.Margin Then
							minValue = deal.Margin
							topDeal = deal
						End If
				End Select
			Next

			If topDeal IsNot Nothing Then
				ApplyDeal(topDeal, True)
				Return True
			End If

			Return False
		End Function
		''' <summary>
		''' Removes every deal the order items currently report, repeating per item until none
		''' remains. It then applies this deal to each item, records it as active, and raises
		''' DealApplied last so handlers see the new state.
		''' </summary>
		Private Sub ApplyDeal(deal As Deal, updateValue As Boolean)
			' Needs all deals removed before applying
			For Each item In deal.Items
				If item.OrderItem Is Nothing Then Continue For
				Dim revokeDeal As Deal = item.OrderItem(False)
				Do While revokeDeal IsNot Nothing
					RemoveDeal(revokeDeal)
					revokeDeal = item.OrderItem(False)
				Loop
			Next
			' Apply the deal
			For Each item In deal.Items
				item.ApplyDeal(deal, updateValue)
			Next

			m_ActiveDeals.Add(deal)
			OnDealApplied()
		End Sub
		''' <summary>
		''' Revokes pricing on all items and drops the deal from the active list; the deal stays in
		''' the available list.
		''' </summary>
		Private Sub RemoveDeal(deal As Deal)
			For Each item In deal.Items
				item.RevokeDeal()
			Next
			m_ActiveDeals.Remove(deal)
		End Sub
		Private Function SelectAdditionalItems(deal As Deal) As Boolean
			' Builds one SelectionGroup per distinct Group.Id, found by linear search and grown
			' with ReDim Preserve. QuantityRequired counts empty mandatory slots, plus empty
			' optional slots whose group has a component with a discount type other than None.
			Dim groups(-1) As SelectionGroup
			For Each item In deal.Items
				Dim groupPosition As Integer = -1
				For index As Integer = 0 To groups.Length - 1
					If groups(index).Group.Id = item.Group.Id Then
						groupPosition = index
						Exit For
					End If
				Next

				If groupPosition < 0 Then
					groupPosition = groups.Length
					ReDim Preserve groups(groupPosition)
					groups(groupPosition) = New SelectionGroup(item.Group)
				End If

				If item.OrderItem Is Nothing Then
					If item.IsMandatory Then
						groups(groupPosition).QuantityRequired += 1
					Else
						For Each comp In item.Group.Components
							If comp.DiscountType <> DeductionType.None Then
								groups(groupPosition).QuantityRequired += 1
								Exit For
							End If
						Next
					End If
				End If
			Next

			Dim greatestDiscount As Decimal = deal.Savings
			Dim maxExtra As Decimal = 0
			For Each item In deal.Items
				If item.IsMandatory AndAlso item.OrderItem Is Nothing Then
					maxExtra += item.Group.MaximumSavings
				End If
			Next

			Dim topItems(-1) As Tuple(Of Item, Object, Component)
			Dim topItemIndex As Integer = -1
			For Each item In deal.Items
				If item.OrderItem IsNot Nothing Then Continue For
				Dim groupIndex As Integer
				For index As Integer = 0 To groups.Length - 1
					If groups(index).Group.Id = item.Group.Id Then
						groupIndex = index
						Exit For
					End If
				Next
				Dim group As SelectionGroup = groups(groupIndex)

				If group.SelectionComplete OrElse group.QuantityRequired = 0 Then
					Continue For
				End If

				' This is the lower savings bound handed to the point of sale. For an optional
				' slot it is minus the savings so far. For a mandatory slot it is minus the
				' savings so far plus the best the remaining empty mandatory groups could add.
				' Example: deal savings 3 and group maxima 2 and 4 give -(4 + 3) = -7 first; after
				' a pick saving 1.5, the next gets -4.5.
				Dim minimumRequiredSavings As Decimal
				If Not item.IsMandatory Then
					minimumRequiredSavings = -greatestDiscount
				Else
					maxExtra -= item.Group.MaximumSavings
					minimumRequiredSavings = -(maxExtra + greatestDiscount)
				End If

				Dim args As New SelectItemEventArgs(deal, item, group.QuantityRequired, minimumRequiredSavings)
				If item.Group.IsTicketGroup Then
					OnSelectTicket(args)
				Else
					OnSelectConcession(args)
				End If

				' For a mandatory slot, cancelling or choosing nothing abandons the deal before
				' anything is sold. For an optional slot, it stops further prompts for that group.
				If args.Cancel OrElse args.Item Is Nothing OrElse args.Component Is Nothing Then
					' Canceled or nothing selected
					If item.IsMandatory Then
						' Deal canceled
						Return False
					Else
						groups(groupIndex).SelectionComplete = True
					End If
				Else
					' Add item to tracking
					groups(groupIndex).QuantityRequired -= 1

					topItemIndex += 1
					ReDim Preserve topItems(topItemIndex)
					topItems(topItemIndex) = Tuple.Create(item, args.Item, args.Component)

					' Adds this pick's savings at its sale price, so later slots see a larger
					' running total.
					Dim itemDiscount As Decimal = args.Component.GetDiscountedValue(args.SalePrice, CurrencyScale)
					greatestDiscount += (args.SalePrice - itemDiscount)
				End If
			Next

			' Finalize and validate selected items
			If topItemIndex >= 0 Then
				' Sells the selections in the order chosen, attaching each returned order item to
				' its slot and registering it with the deal. A cancelled sale stops the loop, and
				' DeleteSoldItems receives only the items sold before it.
				Dim allowSelection As Boolean = True
				Dim usedItems As New List(Of OrderItem)
				For pos As Integer = 0 To topItemIndex
					Dim topItem As Tuple(Of Item, Object, Component) = topItems(pos)
					Dim sellEventArgs As New SellDealItemEventArgs(deal, topItem.Item3, topItem.Item2)
					If topItem.Item1.Group.IsTicketGroup Then
						OnSellTicket(sellEventArgs)
					Else
						OnSellConcession(sellEventArgs)
					End If

					If sellEventArgs.Cancel Then
						allowSelection = False
						Exit For
					End If

					topItem.Item1.AttachOrderItem(sellEventArgs.OrderItem, CurrencyScale, topItem.Item3)
					usedItems.Add(sellEventArgs.OrderItem)
					sellEventArgs.OrderItem.AddToAvailableDeals(deal)
				Next

				If Not allowSelection Then
					Dim rollbackEventArgs As New DeleteSoldItemEventArgs(usedItems)
					OnDeleteSoldItems(rollbackEventArgs)
					Return False
				End If
			End If

			Return True
		End Function
	End Class
End Namespace
