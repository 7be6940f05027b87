' One slot of a deal, bound to a Group, that holds at most one order item. AttachOrderItem prices
' the order item through a component, keeps the result of its Clone together with the values and
' margin, and writes the discounted value back to the order item passed in; DetachOrderItem clears
' all of these. Both raise OrderItemChanged, which Deal handles to keep its counts and totals.
Namespace Deals

    ''' <summary>
    ''' Represents a purchasable item used for selection within a Point of Sale.
    ''' </summary>
    ''' <remarks>
    ''' Concrete class representing a selection within a deal
    ''' <b>OrderItem</b> property references the corresponding sale relating the selection 
    ''' within a deal on a sale ticket.
    ''' </remarks>
    Partial Public Class Item

#Region "Events"

        ''' <summary>
        ''' Friend, so only code in this assembly such as Deal can subscribe; it is raised after
        ''' every attach and detach.
        ''' </summary>
        Friend Event OrderItemChanged As EventHandler

#End Region


#Region "Member Variables"

        Private m_Group As Group
        Private m_OrderItem As OrderItem
        Private m_IsMandatory As Boolean
        Private m_IsProvisional As Boolean
        Private m_OriginalValue As Decimal
        Private m_NewValue As Decimal
        Private m_Margin As Decimal
        Private m_DiscountType As DeductionType

#End Region

#Region "Constructors"

        Friend Sub New(ByVal group As Group, ByVal mandatory As Boolean)
            m_Group = group
            m_IsMandatory = mandatory
        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Describes the group that the item belongs to.
        ''' </summary>
        Public ReadOnly Property Group() As Group
            Get
                Return m_Group
            End Get
        End Property

        Public ReadOnly Property IsMandatory() As Boolean
            Get
                Return m_IsMandatory
            End Get
        End Property

        ''' <summary>
        ''' Gets the current Order item, reference to the item selected during a transaction.
        ''' </summary>
        ''' <value>An OrderItem item selected during a transaction.</value>
        Public ReadOnly Property OrderItem() As OrderItem
            Get
                Return m_OrderItem
            End Get
        End Property

        Public ReadOnly Property OriginalValue() As Decimal
            Get
                Return m_OriginalValue
            End Get
        End Property

        Public ReadOnly Property NewValue() As Decimal
            Get
                Return m_NewValue
            End Get
        End Property

        Public ReadOnly Property Margin() As Decimal
            Get
                Return m_Margin
            End Get
        End Property

        Public ReadOnly Property DiscountType() As DeductionType
            Get
                Return m_DiscountType
            End Get
        End Property

#End Region

#Region "Utility Methods"

        Protected Overridable Sub OnOrderItemChanged(ByVal e As EventArgs)
            RaiseEvent OrderItemChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Components are tried in the group's order, and the first one that IsMatch accepts wins.
        ''' </summary>
        Friend Function FindMatchingComponent(ByVal orderItem As OrderItem) As Component
            For Each component As Component In m_Group.Components
                If orderItem.IsMatch(component) Then
                    Return component
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns False and leaves the slot unchanged when no component matches.
        ''' </summary>
        Friend Function AttachOrderItem(ByVal orderItem As OrderItem, ByVal currencyScale As Integer) As Boolean
            Dim component As Component = FindMatchingComponent(orderItem)
            If component IsNot Nothing Then
                Me.AttachOrderItem(orderItem, currencyScale, component)
                Return True
            Else
                Return False
            End If
        End Function

        Friend Sub AttachOrderItem(ByVal orderItem As OrderItem, ByVal currencyScale As Integer, ByVal component As Component)

            ' The slot keeps orderItem.Clone rather than the instance passed in; the component is
            ' set on the kept object only, while NewValue below is written to the passed one.
            m_OrderItem = CType(orderItem.Clone, OrderItem)
            m_OrderItem.Component = component

            If component IsNot Nothing Then
                m_DiscountType = component.DiscountType
                m_NewValue = component.GetDiscountedValue(orderItem.OriginalValue, currencyScale)
                orderItem.NewValue = m_NewValue
            Else
                ' With no component, the order item's current NewValue is kept and treated as a
                ' fixed value.
                m_DiscountType = DeductionType.FixedValue
                m_NewValue = orderItem.NewValue
            End If
            m_OriginalValue = orderItem.OriginalValue
            ' Margin is the slot value less cost: an original of 10.00 discounted to 7.50 with a
            ' cost of 3.00 gives 4.50.
            m_Margin = m_NewValue - orderItem.Cost

            ' Raised last, once every field is set, because Deal's handler reads NewValue and
            ' Margin from all slots.
            OnOrderItemChanged(EventArgs.Empty)

        End Sub

        Friend Sub DetachOrderItem()

            If m_OrderItem IsNot Nothing Then
                m_OrderItem.Component = Nothing
            End If
            m_OrderItem = Nothing
            m_OriginalValue = 0
            m_NewValue = 0
            m_Margin = 0
            m_DiscountType = DeductionType.None

            ' Raised even when the slot was already empty.
            OnOrderItemChanged(EventArgs.Empty)

        End Sub

        ''' <summary>
        ''' Empty slots are skipped; the kept order item receives the slot's NewValue.
        ''' </summary>
        Friend Sub ApplyDeal(ByVal deal As Deal, ByVal updateValue As Boolean)
            If m_OrderItem Is Nothing Then
                Return
            End If
            m_OrderItem.ApplyDeal(deal, updateValue, m_NewValue)
        End Sub

        Friend Sub RevokeDeal()
            If m_OrderItem Is Nothing Then
                Return
            End If
            m_OrderItem.RevokeDeal()
        End Sub

#End Region

    End Class

End Namespace
