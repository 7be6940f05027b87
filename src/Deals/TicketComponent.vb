' A Component for ticket sales loaded from one data reader row. The base constructor gets the same
' reader, with Nothing as its second argument, and then Key and the film, price card, ticket type
' and format codes are read from ticket-specific columns.
Imports Calrevel.Data

Namespace Deals

    <Serializable()> _
    Public Class TicketComponent
        Inherits Component

#Region "Member Variables"

        Private m_FilmCode As String
        Private m_PriceCardCode As String
        Private m_TicketTypeCode As String
        Private m_FormatCode As String

#End Region

#Region "Constructors"

        Friend Sub New(ByVal reader As IDCDataReader)
            MyBase.New(reader, Nothing)
            ' Key is assigned after the base constructor has run, so this value is the one kept
            ' whatever the base set.
            Key = reader.GetInt32("PromotionT_intID")
            m_FilmCode = reader.GetString("Film_strCode")
            m_PriceCardCode = reader.GetString("PGroup_strCode")
            m_TicketTypeCode = reader.GetString("TType_strCode")
            m_FormatCode = reader.GetString("Format_strCode")
        End Sub

#End Region

#Region "Public Properties"

        Public ReadOnly Property FilmCode() As String
            Get
                Return m_FilmCode
            End Get
        End Property

        Public ReadOnly Property PriceCardCode() As String
            Get
                Return m_PriceCardCode
            End Get
        End Property

        Public ReadOnly Property TicketTypeCode() As String
            Get
                Return m_TicketTypeCode
            End Get
        End Property

        Public ReadOnly Property FormatCode() As String
            Get
                Return m_FormatCode
            End Get
        End Property

#End Region

    End Class

End Namespace
