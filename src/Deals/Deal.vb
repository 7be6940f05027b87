' Tracks one deal being built or sold: a Deal holds one slot Item per place in each group and
' listens to its ItemCollection, so the counts of mandatory and value-group slots, the selected
' mandatory count, and the running savings and margin stay in step as slots are added, removed,
' filled or emptied. GetInsertionItem picks a slot for an incoming order item: either the first
' matching empty slot or, when replacements are allowed, a filled slot chosen by the controller's
' ItemReplacementMethod. TryAddItem and AddItem then attach the order item, and any order item it
' displaces is offered again through the controller. ActiveDealCollection marks the deals it holds
' as active through Deal.Owner, and the Owner setter lets a deal belong to only one such
' collection at a time.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace Deals

    ''' <summary>
    ''' Unlike ActiveDealCollection, adding a deal here leaves its Owner and IsActive untouched.
    ''' </summary>
    Public Class DealCollection
        Inherits Collection(Of Deal)
    End Class

    ''' <summary>
    ''' Each change updates Deal.Owner, so membership here is what makes Deal.IsActive true;
    ''' inserting a deal owned by another ActiveDealCollection throws from the Owner setter.
    ''' </summary>
    Public Class ActiveDealCollection
        Inherits DealCollection

        Protected Overrides Sub ClearItems()
            ' Every deal is released before the base clear empties Items, so none stays marked
            ' active.
            For Each deal In Items
                deal.Owner = Nothing
            Next
            MyBase.ClearItems()
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Deal)
            ' The deal is claimed before it is stored, so a throwing Owner setter leaves the
            ' collection unchanged.
            item.Owner = Me
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            ' Released while the index still points at this deal; after the base removal it would
            ' point at the next one.
            Items(index).Owner = Nothing
            MyBase.RemoveItem(index)
        End Sub

        ''' <summary>
        ''' Putting the same instance back leaves ownership alone. Otherwise the new deal is
        ''' claimed before the old one is released, so a deal owned elsewhere throws and the old
        ''' one keeps its owner.
        ''' </summary>
        Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As Deal)
            Dim old = Items(index)
            If old IsNot item Then
                item.Owner = Me
                old.Owner = Nothing
            End If
            MyBase.SetItem(index, item)
        End Sub

    End Class

    Public Class Deal

        ''' <summary>
        ''' Every Deal is built through here, so the slot collection's Changing and Changed events
        ''' are hooked before any slot exists; DealInfo.CreateDeal adds slots right after
        ''' construction and relies on these handlers for the counts.
        ''' </summary>
        Private Sub New(ByVal controller As DealController)
            Me.m_Controller = controller
            Me.m_Items = New ItemCollection()
            AddHandler Me.m_Items.CollectionChanging, AddressOf Me.OnItemsChanging
            AddHandler Me.m_Items.CollectionChanged, AddressOf Me.OnItemsChanged
        End Sub

        ''' <summary>
        ''' Copies the header values from the DealInfo; Savings, Margin and the slot counts start at
        ''' zero and move only as Items changes.
        ''' </summary>
        Friend Sub New(ByVal controller As DealController, ByVal deal As DealInfo)
            Me.New(controller)
            Me.m_Code = deal.Code
            Me.m_Description = deal.Description
            Me.m_ShortDescription = deal.ShortDescription
            Me.m_RequireVoucher = deal.RequireVoucher
            Me.m_AllowConcessionsInPackages = deal.AllowConcessionsInPackages
            Me.m_AllowTicketsInPackages = deal.AllowTicketsInPackages
            Me.m_PaymentGroupCode = deal.PaymentGroupCode
            Me.m_LoyaltyRecognitionCode = deal.LoyaltyRecognitionCode
        End Sub

        ''' <summary>
        ''' Builds a deal from its code and descriptions alone, leaving the voucher and package
        ''' flags, payment group and loyalty code at their defaults.
        ''' </summary>
        Friend Sub New(ByVal controller As DealController, ByVal code As String, ByVal shortDescription As String, ByVal description As String)
            Me.New(controller)
            Me.m_Code = code
            Me.m_Description = description
            Me.m_ShortDescription = shortDescription
        End Sub

        Public ReadOnly Property Code() As String
            Get
                Return Me.m_Code
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return Me.m_Description
            End Get
        End Property

        Public ReadOnly Property ShortDescription() As String
            Get
                Return Me.m_ShortDescription
            End Get
        End Property

        Public ReadOnly Property RequireVoucher() As Boolean
            Get
                Return Me.m_RequireVoucher
            End Get
        End Property

        Public ReadOnly Property AllowConcessionsInPackages() As Boolean
            Get
                Return Me.m_AllowConcessionsInPackages
            End Get
        End Property

        Public ReadOnly Property AllowTicketsInPackages() As Boolean
            Get
                Return Me.m_AllowTicketsInPackages
            End Get
        End Property

        ''' <summary>
        ''' Sum of OriginalValue minus NewValue across the slots, kept by OnItemsChanged and rebuilt
        ''' from filled slots only by OnOrderItemChanged; a slot sold at 10.00 and discounted to
        ''' 7.50 adds 2.50.
        ''' </summary>
        Public ReadOnly Property Savings() As Decimal
            Get
                Return Me.m_Savings
            End Get
        End Property

        ''' <summary>
        ''' Sum of each slot's Margin, that is its NewValue less the order item's Cost, kept the
        ''' same way as Savings.
        ''' </summary>
        Public ReadOnly Property Margin() As Decimal
            Get
                Return Me.m_Margin
            End Get
        End Property

        ''' <summary>
        ''' True only while an ActiveDealCollection holds this deal, since those collections set and
        ''' clear Owner.
        ''' </summary>
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return Me.m_Owner IsNot Nothing
            End Get
        End Property

        Public Property OrderNumber() As Integer

        Public Property Barcode() As String

        Public Property UnreadableBarcode() As Boolean

        Public Property OverrideReasonCode() As String

        Public ReadOnly Property Items() As ItemCollection
            Get
                Return Me.m_Items
            End Get
        End Property

        ''' <summary>
        ''' Settable only inside the assembly; nothing in Deal itself reads it.
        ''' </summary>
        Public Property Immutable() As Boolean
            Get
                Return Me.m_Immutable
            End Get
            Friend Set(ByVal value As Boolean)
                Me.m_Immutable = value
            End Set
        End Property

        Public ReadOnly Property PaymentGroupCode() As String
            Get
                Return Me.m_PaymentGroupCode
            End Get
        End Property

        Public ReadOnly Property LoyaltyRecognitionCode() As String
            Get
                Return Me.m_LoyaltyRecognitionCode
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' A deal with order number 0 prints as inactive whatever IsActive says.
            If Me.OrderNumber <> 0 Then
                Return String.Format("Deal {0}: {1}", Me.OrderNumber, Me.m_Description)
            Else
                Return String.Format("Inactive Deal: {0}", Me.m_Description)
            End If
        End Function

        Private Sub OnItemsChanging(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
            ' A Reset carries no old items, so the handlers are unhooked and the mandatory counts,
            ' savings and margin are zeroed here while Items still holds the slots; OnItemsChanged
            ' does nothing for Reset.
            If e.Action = NotifyCollectionChangedAction.Reset Then
                For Each item In Me.m_Items
                    RemoveHandler item.OrderItemChanged, AddressOf Me.OnOrderItemChanged
                Next
                Me.m_MandatoryItemCount = 0
                Me.m_MandatoryItemSelectedCount = 0
                Me.m_Savings = 0
                Me.m_Margin = 0
            End If
        End Sub

        Private Sub OnItemsChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
            ' Replace runs both blocks: the old slot's share is taken out first, then the new
            ' slot's share is added.
            If e.Action = NotifyCollectionChangedAction.Remove _
                OrElse e.Action = NotifyCollectionChangedAction.Replace Then

                For Each item As Item In e.OldItems
                    RemoveHandler item.OrderItemChanged, AddressOf Me.OnOrderItemChanged

                    ' Value-group slots are counted only as value-group slots, never as mandatory,
                    ' even when IsMandatory is set.
                    If item.Group IsNot Nothing AndAlso item.Group.MinimumValueRequired > 0 Then
                        Me.m_ValueGroupItemCount -= 1
                    ElseIf item.IsMandatory Then
                        Me.m_MandatoryItemCount -= 1
                        If item.OrderItem IsNot Nothing Then
                            Me.m_MandatoryItemSelectedCount -= 1
                        End If
                    End If
                    ' An empty slot has zero values, so adding or removing one leaves Savings and
                    ' Margin unchanged.
                    Me.m_Savings -= (item.OriginalValue - item.NewValue)
                    Me.m_Margin -= item.Margin
                Next
            End If

            If e.Action = NotifyCollectionChangedAction.Add _
                OrElse e.Action = NotifyCollectionChangedAction.Replace Then

                For Each item As Item In e.NewItems
                    AddHandler item.OrderItemChanged, AddressOf Me.OnOrderItemChanged

                    If item.Group IsNot Nothing AndAlso item.Group.MinimumValueRequired > 0 Then
                        Me.m_ValueGroupItemCount += 1
                    ElseIf item.IsMandatory Then
                        Me.m_MandatoryItemCount += 1
                        ' A slot that arrives already filled counts as selected at once.
                        If item.OrderItem IsNot Nothing Then
                            Me.m_MandatoryItemSelectedCount += 1
                        End If
                    End If
                    Me.m_Savings += (item.OriginalValue - item.NewValue)
                    Me.m_Margin += item.Margin
                Next
            End If
        End Sub

        Private Sub OnOrderItemChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' The sender is the Item whose slot was just filled or emptied by AttachOrderItem or
            ' DetachOrderItem.
            Dim item As Item = sender
            If item.Group IsNot Nothing AndAlso item.Group.MinimumValueRequired > 0 Then
                Dim count As Integer
                Dim value As Decimal
                ' Tallies the changed slot's group by Id, counting empty slots and summing the
                ' NewValue of filled ones; every slot's Group must be set, as it is read for each
                ' slot.
                For Each dealItem In Me.m_Items
                    If dealItem.Group.Id = item.Group.Id Then
                        If dealItem.OrderItem Is Nothing Then
                            count += 1
                        Else
                            value += dealItem.NewValue
                        End If
                    End If
                Next
                If item.OrderItem Is Nothing Then
                    ' An emptied slot is removed only when another empty slot of its group
                    ' remains, so the group keeps one open slot.
                    If count > 1 Then
                        Me.m_Items.Remove(item)
                    End If
                ElseIf value < item.Group.MinimumValueRequired Then
                    ' Opens another slot while the group's filled value is short: with a 20.00
                    ' minimum and filled values of 8.00 and 5.00, 13.00 is short and a new
                    ' mandatory slot is added. Both Remove and Add go through ItemCollection, so
                    ' OnItemsChanged updates the counts.
                    Me.m_Items.Add(New Item(item.Group, True))
                End If
            ElseIf item.IsMandatory Then
                ' Moves by one on every fill or empty; AddItem detaches before it attaches, so a
                ' replacement nets to zero.
                If item.OrderItem Is Nothing Then
                    Me.m_MandatoryItemSelectedCount -= 1
                Else
                    Me.m_MandatoryItemSelectedCount += 1
                End If
            End If
            ' The totals are rebuilt from filled slots instead of adjusted, which also takes in
            ' any slot added or removed above.
            Me.m_Savings = 0
            Me.m_Margin = 0
            For Each dealItem In Me.m_Items
                If dealItem.OrderItem IsNot Nothing Then
                    Me.m_Savings += (dealItem.OriginalValue - dealItem.NewValue)
                    Me.m_Margin += dealItem.Margin
                End If
            Next
        End Sub

        ''' <summary>
        ''' Passing dealItem limits the search to that slot; on success dealItem returns the slot
        ''' actually filled. Returns False and leaves the deal unchanged when no slot fits.
        ''' </summary>
        Friend Function TryAddItem(ByVal orderItem As OrderItem, ByVal allowReplacements As Boolean, Optional ByRef dealItem As Item = Nothing) As Boolean
            Dim component As Component = Nothing
            Dim replacementItem = GetInsertionItem(orderItem, allowReplacements, dealItem, component)
            If replacementItem Is Nothing OrElse component Is Nothing Then
                Return False
            End If
            AddItem(orderItem, replacementItem, component)
            dealItem = replacementItem
            Return True
        End Function

        Friend Function GetInsertionItem(ByVal orderItem As OrderItem, ByVal allowReplacements As Boolean, ByRef component As Component) As Item
            ' Searches every slot.
            Return GetInsertionItem(orderItem, allowReplacements, Nothing, component)
        End Function

        Friend Function GetInsertionItem(ByVal orderItem As OrderItem, ByVal allowReplacements As Boolean, ByVal dealItem As Item, ByRef component As Component) As Item
            'Handling for linked deals (bundles)
            Dim linkedDeal As Deal = orderItem(True)
            If linkedDeal IsNot Nothing AndAlso linkedDeal.Code = Me.m_Code Then
                Return Nothing
            End If

            ' Rejects an order item already held by a slot, or one tied to a held item through
            ' IsParentPackage when exactly one of the two is a package item.
            For Each item In Me.m_Items
                If item.OrderItem IsNot Nothing Then
                    If orderItem.Equals(item.OrderItem) Then
                        Return Nothing
                    End If
                    If orderItem.IsPackageItem <> item.OrderItem.IsPackageItem Then
                        If Not orderItem.IsPackageItem Then
                            If orderItem.IsParentPackage(item.OrderItem) Then
                                Return Nothing
                            End If
                        ElseIf item.OrderItem.IsParentPackage(orderItem) Then
                            Return Nothing
                        End If
                    End If
                End If
            Next

            ' Replacement candidate state: originalValue starts at the incoming item's value and
            ' replacementMargin at the largest Decimal, so the first comparisons are made against
            ' those.
            Dim originalValue = orderItem.OriginalValue
            Dim replacementMargin = Decimal.MaxValue
            Dim replacementDealItem As Item = Nothing
            Dim replacementItemComponent As Component = Nothing
            For Each item In Me.m_Items

                ' When dealItem is given, only that slot is considered.
                If dealItem IsNot Nothing AndAlso item IsNot dealItem Then
                    Continue For
                End If

                ' component is overwritten for each slot tried, so on a Nothing result it may
                ' still hold a match; callers test the returned item.
                component = item.FindMatchingComponent(orderItem)
                If component Is Nothing Then
                    Continue For
                End If
                If item.OrderItem IsNot Nothing Then

                    If item.OrderItem(True) Is Nothing Then
                        'Can happen after concept of FreeProduct attaches non-OrderItems to a Deal.
                        'Do not replace such an item with an item from a linked deal.
                        If orderItem(True) IsNot Nothing Then
                            Continue For
                        End If
                    ElseIf Not Me.IsActive Then
                        'FreeProduct handling: avoid replacing linked deal items with only part of the bundle.
                        Dim bFoundOtherItemFromLinkedDeal As Boolean = False
                        For Each peerLinkedDealItem As Item In Me.m_Items
                            If peerLinkedDealItem Is item Then
                                Continue For
                            End If
                            If peerLinkedDealItem.OrderItem Is Nothing Then
                                Continue For
                            End If
                            If item.OrderItem(True) Is peerLinkedDealItem.OrderItem(True) Then
                                'Set flag
                                bFoundOtherItemFromLinkedDeal = True
                                'Break out of loop
                                Exit For
                            End If
                        Next
                        If bFoundOtherItemFromLinkedDeal Then
                            Continue For
                        End If
                        ' In an inactive deal, a plain order item takes this slot outright as the
                        ' candidate: the slot's own value and margin become the bar for later
                        ' slots, and the replacement-method comparison is skipped for it.
                        If orderItem(True) Is Nothing Then
                            replacementDealItem = item
                            replacementItemComponent = component
                            originalValue = item.OriginalValue
                            replacementMargin = item.Margin
                            Continue For
                        End If
                    End If

                    ' The incoming item's value under this slot's component; only HighestMargin
                    ' uses the resulting margin.
                    Dim dealItemValue = component.GetDiscountedValue(orderItem.OriginalValue, Me.m_Controller.CurrencyScale)
                    Dim dealItemMargin = dealItemValue - orderItem.Cost
                    Select Case Me.m_Controller.ItemReplacementMethod
                        Case ReplacementMethod.LowestSavings
                            'We will always replace an item that has a lower original
                            'value.  (This is the difference in Concession Selection
                            'vs. Concession Analysis.)
                            If originalValue < item.OriginalValue Then
                                ' With an incoming 8.00 and slots of 10.00 and then 12.00, the bar
                                ' rises to 10.00 and then to 12.00, so the 12.00 slot is chosen.
                                originalValue = item.OriginalValue
                                replacementDealItem = item
                                replacementItemComponent = component
                            End If
                        Case ReplacementMethod.HighestSavings
                            ' Prefers the filled slot with the lowest original value below the
                            ' incoming one: with an incoming 8.00 and slots of 10.00 and 6.00,
                            ' only the 6.00 slot is chosen.
                            If originalValue > item.OriginalValue Then
                                originalValue = item.OriginalValue
                                replacementDealItem = item
                                replacementItemComponent = component
                            End If
                        Case ReplacementMethod.HighestMargin
                            ' Picks the filled slot with the lowest margin that the incoming item
                            ' would beat: with an incoming margin of 4.00 and slots at 3.00 and
                            ' then 1.00, the 1.00 slot wins.
                            If replacementMargin > item.Margin _
                                AndAlso dealItemMargin > item.Margin Then
                                replacementMargin = item.Margin
                                replacementDealItem = item
                                replacementItemComponent = component
                            End If
                    End Select
                Else
                    ' The first matching empty slot ends the search, whether it is returned or
                    ' rejected, and allowReplacements plays no part here.
                    Dim savings = orderItem.OriginalValue - component.GetDiscountedValue(orderItem.OriginalValue, Me.m_Controller.CurrencyScale)
                    If Me.m_Savings + savings >= 0 Then
                        Return item
                    End If

                    ' Otherwise the deficit may still be covered by the other unfilled mandatory
                    ' slots. With savings, this item's included, at -2.00 and remaining group
                    ' maximums of 1.50 + 1.00 = 2.50, the item is accepted.
                    Dim ignoreSavings As Decimal
                    For Each ignoreItem In Me.m_Items
                        If ignoreItem IsNot item _
                            AndAlso ignoreItem.IsMandatory _
                            AndAlso ignoreItem.OrderItem Is Nothing Then
                            ignoreSavings += ignoreItem.Group.MaximumSavings
                        End If
                    Next
                    ' Strictly greater: a cover exactly equal to the deficit rejects the item.
                    If ignoreSavings > Math.Abs(Me.m_Savings + savings) Then
                        Return item
                    End If
                    Return Nothing
                End If
            Next

            ' Filled slots are returned only when allowReplacements is set; otherwise a search
            ' that found no empty slot returns Nothing.
            If allowReplacements AndAlso replacementDealItem IsNot Nothing Then
                component = replacementItemComponent
                Return replacementDealItem
            End If

            Return Nothing
        End Function

        Friend Sub AddItem(ByVal orderItem As OrderItem, ByVal dealItem As Item, ByVal component As Component)
            ' The displaced order item has RemoveFromAvailableDeals called for this deal, has the
            ' deal revoked only while this deal is active, and is detached before the new order
            ' item attaches.
            Dim oldOrderItem = dealItem.OrderItem
            If oldOrderItem IsNot Nothing Then
                oldOrderItem.RemoveFromAvailableDeals(Me)
                If Me.IsActive Then
                    dealItem.RevokeDeal()
                End If
                dealItem.DetachOrderItem()
            End If
            dealItem.AttachOrderItem(orderItem, Me.m_Controller.CurrencyScale, component)
            ' The displaced order item goes back through the controller with the DealInfo entries
            ' that share this deal's code.
            If oldOrderItem IsNot Nothing Then
                'Build list from public info and call public method to apply.
                Dim dealList As New List(Of DealInfo)(Me.m_Controller.DealTypes.Where(Function(i) i.Code = Me.m_Code))
                Me.m_Controller.ApplyDealToItem(oldOrderItem, dealList, True, False)
            End If
        End Sub

        ''' <summary>
        ''' True when there are no value-group slots or none of them is empty; OnOrderItemChanged
        ''' opens a new empty slot whenever a filled slot leaves its group under the minimum.
        ''' </summary>
        Friend ReadOnly Property ValueGroupsSelected() As Boolean
            Get
                If Me.m_ValueGroupItemCount = 0 Then
                    Return True
                End If
                For Each dealItem In Me.m_Items
                    If dealItem.OrderItem Is Nothing AndAlso dealItem.Group.MinimumValueRequired > 0 Then
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Counts mandatory slots that are not value-group slots; DealInfo.CreateDeal compares it
        ''' with MandatoryItemSelectedCount to decide on a second pass.
        ''' </summary>
        Friend ReadOnly Property MandatoryItemCount() As Integer
            Get
                Return Me.m_MandatoryItemCount
            End Get
        End Property

        Friend ReadOnly Property MandatoryItemSelectedCount() As Integer
            Get
                Return Me.m_MandatoryItemSelectedCount
            End Get
        End Property

        <EditorBrowsable(EditorBrowsableState.Never)> _
        Friend Property Owner() As ActiveDealCollection
            Get
                Return Me.m_Owner
            End Get
            Set(ByVal value As ActiveDealCollection)
                ' Releasing always succeeds; claiming succeeds when the deal is unowned or already
                ' owned by the same collection, and throws when another collection owns it.
                If Me.m_Owner IsNot Nothing Then
                    If value Is Nothing Then
                        Me.m_Owner = Nothing
                    ElseIf Me.m_Owner IsNot value Then
                        Throw New InvalidOperationException("Deal is already active.")
                    End If
                ElseIf value IsNot Nothing Then
                    Me.m_Owner = value
                End If
            End Set
        End Property

        Private m_Code As String
        Private m_Description As String
        Private m_ShortDescription As String
        Private m_RequireVoucher As Boolean
        Private m_AllowConcessionsInPackages As Boolean
        Private m_AllowTicketsInPackages As Boolean
        Private m_MandatoryItemCount As Integer
        Private m_MandatoryItemSelectedCount As Integer
        Private m_ValueGroupItemCount As Integer
        Private m_Savings As Decimal
        Private m_Margin As Decimal
        Private m_Items As ItemCollection
        Private m_Immutable As Boolean
        Private m_Owner As ActiveDealCollection
        Private m_Controller As DealController
        Private m_PaymentGroupCode As String
        Private m_LoyaltyRecognitionCode As String
    End Class
End Namespace
