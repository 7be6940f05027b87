' Event data types used by the deal logic. SelectItemEventArgs is cancelable and, when built,
' keeps a deal's description and package flags together with one slot's group; Item, SalePrice and
' Component stay writable. GetOrderItemsEventArgs starts with an empty Items list that handlers
' fill: DealInfo.CreateDeal raises it through the controller and then offers each returned order
' item to the new deal. DeleteSoldItemEventArgs carries a list of order items supplied by the
' caller.
Imports System.ComponentModel

Namespace Deals

    Public Class SelectItemEventArgs
        Inherits CancelEventArgs

#Region "Member Variables"

        Private m_Description As String
        Private m_AllowConcessionsInPackages As Boolean
        Private m_AllowTicketsInPackages As Boolean
        Private m_Group As Group
        Private m_QuantitySelected As Integer
        Private m_MinimumRequiredSavings As Decimal
        Private m_IsMandatory As Boolean

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Keeps the deal's values and the item's group and mandatory flag, not the deal or the
        ''' item themselves; Cancel starts False.
        ''' </summary>
        Friend Sub New(ByVal deal As Deal, ByVal item As Item, ByVal quantityRequired As Integer, ByVal minimumRequiredSavings As Decimal)
            MyBase.New(False)
            m_Description = deal.Description
            m_AllowConcessionsInPackages = deal.AllowConcessionsInPackages
            m_AllowTicketsInPackages = deal.AllowTicketsInPackages
            m_Group = item.Group
            ' The group's maximum less the quantity passed in: a maximum of 3 with 1 required
            ' gives 2. For a minimum-spend group MaximumQuantityAvailable is 0, so the result is 0
            ' less quantityRequired.
            m_QuantitySelected = m_Group.MaximumQuantityAvailable - quantityRequired
            m_MinimumRequiredSavings = minimumRequiredSavings
            m_IsMandatory = item.IsMandatory
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property Description() As String
            Get
                Return m_Description
            End Get
        End Property

        Public ReadOnly Property AllowConcessionsInPackages() As Boolean
            Get
                Return m_AllowConcessionsInPackages
            End Get
        End Property

        Public ReadOnly Property AllowTicketsInPackages() As Boolean
            Get
                Return m_AllowTicketsInPackages
            End Get
        End Property

        Public ReadOnly Property Group() As Group
            Get
                Return m_Group
            End Get
        End Property

        Public ReadOnly Property QuantitySelected() As Integer
            Get
                Return m_QuantitySelected
            End Get
        End Property

        Public ReadOnly Property MinimumRequiredSavings() As Decimal
            Get
                Return m_MinimumRequiredSavings
            End Get
        End Property

        Public ReadOnly Property IsMandatory() As Boolean
            Get
                Return m_IsMandatory
            End Get
        End Property

        Public Property Item As Object

        Public Property SalePrice As Decimal

        Public Property Component As Component

#End Region

    End Class

    Partial Public Class DeleteSoldItemEventArgs
        Inherits EventArgs

        Private m_Items As IList(Of OrderItem)

#Region "Constructors"

        ''' <summary>
        ''' The list passed in is kept as given, so the caller and the handlers share it.
        ''' </summary>
        Public Sub New(ByVal items As IList(Of OrderItem))
            MyBase.New()
            m_Items = items
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property Items() As IList(Of OrderItem)
            Get
                Return m_Items
            End Get
        End Property

#End Region

    End Class

    Partial Public Class GetOrderItemsEventArgs
        Inherits EventArgs

#Region "Member Variables"

        Private m_Code As String
        Private m_CurrentItem As OrderItem
        Private m_AllowConcessionsInPackages As Boolean
        Private m_AllowTicketsInPackages As Boolean
        Private m_Items As IList(Of OrderItem)

#End Region

#Region "Constructors"

        Public Sub New(ByVal code As String, _
                       ByVal currentItem As OrderItem, _
                       ByVal allowConcessionsInPackages As Boolean, _
                       ByVal allowTicketsInPackages As Boolean)

            MyBase.New()
            m_Code = code
            m_CurrentItem = currentItem
            m_AllowConcessionsInPackages = allowConcessionsInPackages
            m_AllowTicketsInPackages = allowTicketsInPackages
            ' Items starts empty and its getter returns this same list, so handlers add to it in
            ' place and CreateDeal reads it back after raising the event.
            m_Items = New List(Of OrderItem)()
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property Code() As String
            Get
                Return m_Code
            End Get
        End Property

        Public ReadOnly Property CurrentItem() As OrderItem
            Get
                Return m_CurrentItem
            End Get
        End Property

        Public ReadOnly Property AllowConcessionsInPackages() As Boolean
            Get
                Return m_AllowConcessionsInPackages
            End Get
        End Property

        Public ReadOnly Property AllowTicketsInPackages() As Boolean
            Get
                Return m_AllowTicketsInPackages
            End Get
        End Property

        Public ReadOnly Property Items() As IList(Of OrderItem)
            Get
                Return m_Items
            End Get
        End Property

#End Region

    End Class

End Namespace
