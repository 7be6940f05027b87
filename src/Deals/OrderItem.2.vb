Namespace Deals

    Partial Public MustInherit Class OrderItem
        Implements ICloneable

#Region " Variables "

#End Region

        Public Property Component() As Component
            Get
                Return Me.m_Component
            End Get
            Set(ByVal value As Component)
                ' Reference comparison, so reassigning the same component leaves the cached report
                ' code unchanged even if that component's code has changed.
                If Not Me.m_Component Is value Then
                    Me.m_Component = value
                    ' The report code is copied when the component is assigned and cleared when it
                    ' is removed, so ReportCode does not follow later edits to the component.
                    Me.m_ReportCode = If(Me.m_Component Is Nothing, Nothing, Me.m_Component.ReportCode)
                End If
            End Set
        End Property

        Public ReadOnly Property ReportCode() As String
            Get
                Return Me.m_ReportCode
            End Get
        End Property

        Public Property OriginalValue() As Decimal
            Get
                Return Me.m_OriginalValue
            End Get
            Protected Set(ByVal value As Decimal)
                Me.m_OriginalValue = value
            End Set
        End Property

        ''' <summary>
        ''' Any code in the assembly can set NewValue to apply a discount, while only subtypes can
        ''' set OriginalValue and Cost.
        ''' </summary>
        Public Property NewValue() As Decimal
            Get
                Return Me.m_NewValue
            End Get
            Protected Friend Set(ByVal value As Decimal)
                Me.m_NewValue = value
            End Set
        End Property

        Public Property Cost() As Decimal
            Get
                Return Me.m_Cost
            End Get
            Protected Set(ByVal value As Decimal)
                Me.m_Cost = value ' we need this value to perform complete manual edit of a ticket
            End Set
        End Property

        Protected Friend Property SaleDateTime() As Date
            Get
                Return Me._SaleDateTime
            End Get
            Set(ByVal value As Date)
                Me._SaleDateTime = value
            End Set
        End Property

        Protected Friend Property IsPackageItem() As Boolean
            Get
                Return Me._IsPackageItem
            End Get
            Set(ByVal value As Boolean)
                Me._IsPackageItem = value
            End Set
        End Property

        ''' <summary>
        ''' Both kind flags default to False, so an item that no subtype marks reports neither.
        ''' </summary>
        Protected Friend Overridable ReadOnly Property IsConcession() As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Friend Overridable ReadOnly Property IsTicket() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Items count as valid unless a subtype overrides this.
        ''' </summary>
        Protected Friend Overridable ReadOnly Property IsValid() As Boolean
            Get
                Return True
            End Get
        End Property

    End Class

End Namespace
