' Describes one group of a deal as read from a data reader: the components that can fill it, plus
' either a quantity range or a minimum spend. When the minimum-spend column reads "Y", only
' MinimumValueRequired is loaded and both quantities stay zero; otherwise only the quantities are
' loaded and MinimumValueRequired stays zero. Deal and DealInfo treat a group as a minimum-spend
' group only when MinimumValueRequired is above zero, so a "Y" group with a zero spend gets no
' slots from DealInfo.CreateDeal.
Imports Calrevel.Data

Namespace Deals

    <Serializable()> _
    Public Class Group

#Region "Member Variables"

        Private m_Id As Integer
        Private m_Sequence As Integer
        Private m_DisplayText As String
        Private m_MinimumQuantityRequired As Integer
        Private m_MaximumQuantityAvailable As Integer
        Private m_MinimumValueRequired As Decimal
        Private m_IsTicketGroup As Boolean
        Private m_Components As ComponentCollection

#End Region

#Region "Constructors"

        Friend Sub New(ByVal reader As IDCDataReader, ByVal components As IList(Of Component))
            m_Id = reader.GetInt32("PromotionDG_intID")
            m_Sequence = reader.GetInt32("PromotionDG_intGroupNo")
            m_DisplayText = reader.GetString("PromotionDG_strListComment")
            ' String.Compare is case-sensitive here, so only an uppercase "Y" selects minimum
            ' spend.
            If String.Compare(reader.GetString("PromotionDG_strRequiresMinimumSpend"), "Y") <> 0 Then
                m_MinimumQuantityRequired = reader.GetInt32("PromotionDG_intMinimumRequired")
                m_MaximumQuantityAvailable = reader.GetInt32("PromotionDG_intMaximumAvailable")
            Else
                m_MinimumValueRequired = reader.GetDecimal("PromotionDG_curMinimumSpend")
            End If
            ' Ticket groups are likewise matched on an uppercase "T" only.
            m_IsTicketGroup = String.Compare(reader.GetString("PromotionDG_strType"), "T") = 0
            m_Components = New ComponentCollection(components)

            ' Both start at the Integer extremes, and Deal.GetInsertionItem reads MaximumSavings
            ' as it finds it.
            MinimumSavings = Integer.MaxValue
            MaximumSavings = Integer.MinValue
        End Sub

#End Region

#Region "Public Properties"

        Public ReadOnly Property Sequence() As Integer
            Get
                Return m_Sequence
            End Get
        End Property

        Public ReadOnly Property DisplayText() As String
            Get
                Return m_DisplayText
            End Get
        End Property

        Public ReadOnly Property MinimumQuantityRequired() As Integer
            Get
                Return m_MinimumQuantityRequired
            End Get
        End Property

        Public ReadOnly Property MaximumQuantityAvailable() As Integer
            Get
                Return m_MaximumQuantityAvailable
            End Get
        End Property

        Public ReadOnly Property Components() As ComponentCollection
            Get
                Return m_Components
            End Get
        End Property

#End Region

#Region "Internal Properties"

        Public Property MinimumSavings As Decimal
        Public Property MaximumSavings As Decimal

#End Region

#Region "Utility Methods"

        Public Overrides Function ToString() As String
            Return String.Format("Deal Group {0}: {1}", m_Id, m_DisplayText)
        End Function

#End Region

#Region "Internal Properties"

        ''' <summary>
        ''' Deal compares groups by Id, not by reference, when it tallies a value group's slots.
        ''' </summary>
        Friend ReadOnly Property Id() As Integer
            Get
                Return m_Id
            End Get
        End Property

        Friend ReadOnly Property MinimumValueRequired() As Decimal
            Get
                Return m_MinimumValueRequired
            End Get
        End Property

        Friend ReadOnly Property IsTicketGroup() As Boolean
            Get
                Return m_IsTicketGroup
            End Get
        End Property

#End Region

    End Class

End Namespace
