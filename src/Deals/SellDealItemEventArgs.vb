' Cancelable event data naming the deal, the component and the item to sell; it starts uncancelled
' and those three are fixed once it is built. OrderItem alone can be set after construction.
Namespace Deals

    Public Class SellDealItemEventArgs
        Inherits System.ComponentModel.CancelEventArgs

#Region "Member Variables"

        Private m_Deal As Deal
        Private m_Component As Component
        ''' <summary>
        ''' Typed as Object, so no particular kind of item is required.
        ''' </summary>
        Private m_ItemToSell As Object

#End Region

#Region "Constructors"

        Public Sub New(ByVal deal As Deal, ByVal component As Component, ByVal itemToSell As Object)

            MyBase.New(False)
            m_Deal = deal
            m_Component = component
            m_ItemToSell = itemToSell
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property Deal() As Deal
            Get
                Return m_Deal
            End Get
        End Property

        Public ReadOnly Property Component() As Component
            Get
                Return m_Component
            End Get
        End Property

        Public ReadOnly Property ItemToSell() As Object
            Get
                Return m_ItemToSell
            End Get
        End Property

        Public Property OrderItem() As OrderItem

#End Region

    End Class

End Namespace
