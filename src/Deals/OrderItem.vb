Namespace Deals

  Partial Public MustInherit Class OrderItem
    Implements ICloneable

    Private m_Component As Component
    Private m_ReportCode As String
    Private m_OriginalValue As Decimal
    Private m_NewValue As Decimal
    Private m_Cost As Decimal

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
        m_Cost = value
      End Set
    End Property
    '-----------------------------------------------------------------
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

    Protected Friend Overridable ReadOnly Property IsValid As Boolean
      Get
        Return True
      End Get
    End Property

  End Class

End Namespace
