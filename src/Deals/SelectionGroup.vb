' Pairs a Group with a QuantityRequired count that starts at 0 and can be set only inside the
' assembly, plus an internal SelectionComplete flag. SelectionGroupCollection exposes a list of
' them read-only, and unlike the other collections here it can be built from outside the assembly.
Imports System.Collections.ObjectModel

Namespace Deals

    Public Class SelectionGroup

#Region "Member Variables"

        Private m_Group As Group
        Private m_QuantityRequired As Integer

#End Region

#Region "Constructors"

        Public Sub New(ByVal group As Group)
            m_Group = group
            m_QuantityRequired = 0
        End Sub

#End Region

#Region "Public Properties"

        Public ReadOnly Property [Group]() As Group
            Get
                Return m_Group
            End Get
        End Property

        Public Property QuantityRequired() As Integer
            Get
                Return m_QuantityRequired
            End Get
            Friend Set(ByVal value As Integer)
                m_QuantityRequired = value
            End Set
        End Property

#End Region

#Region "Internal Properties"

        Friend Property SelectionComplete As Boolean

#End Region

    End Class

    Public Class SelectionGroupCollection
        Inherits ReadOnlyCollection(Of SelectionGroup)

#Region "Constructors"

        Public Sub New(ByVal items As IList(Of SelectionGroup))
            MyBase.New(items)
        End Sub

#End Region

    End Class

End Namespace
