Namespace Deals

  ''' <summary>
  ''' A sale on the point-of-sale's order. What it is (its item, or its film and ticket type) belongs to
  ''' the point-of-sale's subclass, which sets OriginalValue and Cost and answers IsMatch and
  ''' IsParentPackage. A clone equals the order item that it came from and shares its deal state, so a
  ''' deal applied through a clone is seen on the point-of-sale's own order item.
  ''' </summary>
  Partial Public MustInherit Class OrderItem
    Implements ICloneable

    Private m_Component As Component
    Private m_ReportCode As String
    Private m_OriginalValue As Decimal
    Private m_NewValue As Decimal
    Private m_Cost As Decimal
    ' The order item that the clones came from; Nothing on that order item itself.
    Private m_Source As OrderItem
    ' The deal state lives on the source, which its clones share.
    Private m_Deal As Deal
    Private m_AvailableDeals As New List(Of Deal)

    Protected Friend Property SaleDateTime As Date
    Protected Friend Property IsPackageItem As Boolean

    ReadOnly Property ReportCode As String
      Get
        Return m_ReportCode
      End Get
    End Property


    Public Property Component As Component
      Get
        Return m_Component
      End Get
      Set(ByVal Value As Component)
        ' The comparison is by reference, so assigning the same instance again does not refresh
        ' the report code.
        If Not m_Component Is Value Then
          m_Component = Value
          ' The report code is captured at assignment and later changes on the component are not
          ' seen. Assigning Nothing clears the report code.
          m_ReportCode = If(m_Component Is Nothing, Nothing, m_Component.ReportCode)
        End If
      End Set
    End Property

    Public Property OriginalValue() As Decimal
      Get
        Return m_OriginalValue
      End Get

      Protected Set(ByVal value As Decimal)
        m_OriginalValue = value
      End Set
    End Property

    ''' <summary>
    ''' Any code in the assembly can set NewValue to apply a discount, while only subtypes can
    ''' set OriginalValue and Cost.
    ''' </summary>
    Public Property NewValue As Decimal
      Get
        Return m_NewValue
      End Get

      Protected Friend Set(ByVal value As Decimal)
        m_NewValue = value
      End Set
    End Property

    Public Property Cost As Decimal
      Get
        Return m_Cost
      End Get
      Protected Set(ByVal value As Decimal)
        m_Cost = value ' we need this value to perform complete manual edit of a ticket
      End Set
    End Property

    ''' <summary>
    ''' The deal applied to this order item, or Nothing.
    ''' </summary>
    Public ReadOnly Property Deal As Deal
      Get
        Return Source.m_Deal
      End Get
    End Property

    ''' <summary>
    ''' The deal applied to this order item. Linked deals (bundles) are not made by this library, so
    ''' the flag that asks for them gives the same deal.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal linked As Boolean) As Deal
      Get
        Return Deal
      End Get
    End Property
    '-----------------------------------------------------------------
    ''' <summary>
    ''' Both kind flags default to False, so an item that no subtype marks reports neither.
    ''' </summary>
    Protected Friend Overridable ReadOnly Property IsConcession As Boolean
      Get
        Return False
      End Get
    End Property

    Protected Friend Overridable ReadOnly Property IsTicket As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Items count as valid unless a subtype overrides this.
    ''' </summary>
    Protected Friend Overridable ReadOnly Property IsValid As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Whether this order item is one that the component (a ConcessionComponent or TicketComponent)
    ''' describes.
    ''' </summary>
    Protected Friend MustOverride Function IsMatch(ByVal component As Component) As Boolean

    ''' <summary>
    ''' Whether this order item is the package that holds orderItem.
    ''' </summary>
    Protected Friend MustOverride Function IsParentPackage(ByVal orderItem As OrderItem) As Boolean

    Private ReadOnly Property Source As OrderItem
      Get
        Return If(m_Source, Me)
      End Get
    End Property

    Public Function Clone() As Object Implements ICloneable.Clone
      Dim result As OrderItem = CType(MemberwiseClone(), OrderItem)
      result.m_Source = Source
      Return result
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Return TypeOf obj Is OrderItem AndAlso CType(obj, OrderItem).Source Is Source
    End Function

    Public Overrides Function GetHashCode() As Integer
      Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Source)
    End Function

    Friend Sub AddToAvailableDeals(ByVal deal As Deal)
      If Not Source.m_AvailableDeals.Contains(deal) Then Source.m_AvailableDeals.Add(deal)
    End Sub

    Friend Sub RemoveFromAvailableDeals(ByVal deal As Deal)
      Source.m_AvailableDeals.Remove(deal)
    End Sub

    ''' <summary>
    ''' A deal applies only to a valid order item that it was made available to.
    ''' </summary>
    Friend Function CanApplyDeal(ByVal deal As Deal) As Boolean
      Return IsValid AndAlso Source.m_AvailableDeals.Contains(deal)
    End Function

    Friend Sub ApplyDeal(ByVal deal As Deal, ByVal updateValue As Boolean, ByVal newValue As Decimal)
      Source.m_Deal = deal
      If updateValue Then Source.NewValue = newValue
    End Sub

    Friend Sub RevokeDeal()
      Source.m_Deal = Nothing
      Source.NewValue = OriginalValue
    End Sub

  End Class

End Namespace
