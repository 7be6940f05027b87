Imports Calrevel.Common.FBPriceBook.Deals
Imports Calrevel.Data

''' <summary>
''' Deal rows as the point-of-sale hands them in through the IDCDataReader stand-in: component rows
''' with their group columns, then deal headers with the seven day columns side by side, Sunday first.
''' Each group is one component's: groupNo, a kind (C or T) and its quantities.
''' </summary>
Friend Class DealData

    ''' <summary>
    ''' Holds the two tables the reader streams; DataSet.CreateDataReader gives one result set per
    ''' table in the order the tables were added, so component rows always come before deal headers.
    ''' </summary>
    Public ReadOnly Data As New DataSet()
    ''' <summary>
    ''' Added first, so its rows form the first result set the controller reads.
    ''' </summary>
    Private ReadOnly m_Components As DataTable = Data.Tables.Add("Components")
    Private ReadOnly m_Headers As DataTable = Data.Tables.Add("Headers")

    Public Sub New()
        ' Column names are split on single spaces, and every column is added without a type, so
        ' each is a String column and the numbers and decimals Row puts in are stored as text.
        For Each column In ("PromotionH_strCode PromotionDG_intID PromotionDG_intGroupNo PromotionDG_strType PromotionDG_intMinimumRequired " &
                "PromotionDG_intMaximumAvailable PromotionDG_strRequiresMinimumSpend PromotionDG_curMinimumSpend PromotionDG_strListComment " &
                "PromotionD_intID PromotionT_intID Promotion_strPromoType Promotion_curPrice Promotion_curPriceOff Promotion_curDiscount " &
                "Item_curRetailPrice DiscountItemId Item_strItemId Class_strCode PromotionD_strItemDiscCode Film_strCode PGroup_strCode " &
                "TType_strCode Format_strCode Promotion_strRptCode").Split(" "c)
            m_Components.Columns.Add(column)
        Next
        ' The seven day columns must stay next to each other, Sunday to Saturday, because Deal
        ' writes them by offset from the Sunday column's ordinal.
        For Each column In ("PromotionH_strCode PromotionH_strDescription PromotionH_strShortDesc PromotionH_dtmEffectiveFrom " &
                "PromotionH_dtmEffectiveTo PromotionH_strExcludeItemsInPackages PromotionH_strExclTicketsInPackages PromotionH_intLimitPerOrder " &
                "PromotionH_strLoyaltyRecogCode PromotionH_intStartTime PromotionH_intEndTime PromotionH_strSunday PromotionH_strMonday " &
                "PromotionH_strTuesday PromotionH_strWednesday PromotionH_strThursday PromotionH_strFriday PromotionH_strSaturday " &
                "PromotionH_strExclusiveTo VC_strVoucherControlId PromotionH_strValidateOnline PromotionH_strCheckBCodeUnique " &
                "PromotionH_strBarcodeUniquePerOrder PromotionH_intBarcodeLength PromotionH_strBarcodeSerialPosn PromotionH_strChecksumCode " &
                "PayGrp_strCode").Split(" "c)
            m_Headers.Columns.Add(column)
        Next
    End Sub

    ''' <summary>
    ''' promoType: 1 a fixed price, 2 a value off, 3 a percentage off, 7 a free concession (value is
    ''' then its retail price and itemId the price book's item).
    ''' </summary>
    Public Sub Concession(ByVal deal As String, ByVal groupNo As Integer, ByVal key As Integer, ByVal promoType As Integer, ByVal value As Decimal,
                          Optional ByVal itemId As String = Nothing, Optional ByVal classCode As String = Nothing, Optional ByVal discountCode As String = Nothing,
                          Optional ByVal min As Integer = 1, Optional ByVal max As Integer = 1, Optional ByVal groupKind As String = "C")
        ' Group ID and group number both take groupNo, and value goes into all four price columns
        ' so whichever one the promoType reads finds it; for type 7 the item id lands in
        ' DiscountItemId and Item_strItemId stays DBNull. Example: Concession("X", 1, 10, 3, 15D)
        ' writes 15 as price, price off, discount and retail price of a percentage-off row.
        Row(m_Components, "PromotionH_strCode", deal, "PromotionDG_intID", groupNo, "PromotionDG_intGroupNo", groupNo, "PromotionDG_strType", groupKind,
            "PromotionDG_intMinimumRequired", min, "PromotionDG_intMaximumAvailable", max, "PromotionD_intID", key, "Promotion_strPromoType", promoType,
            "Promotion_curPrice", value, "Promotion_curPriceOff", value, "Promotion_curDiscount", value, "Item_curRetailPrice", value,
            If(promoType = 7, "DiscountItemId", "Item_strItemId"), itemId, "Class_strCode", classCode, "PromotionD_strItemDiscCode", discountCode)
    End Sub

    Public Sub Ticket(ByVal deal As String, ByVal groupNo As Integer, ByVal key As Integer, ByVal priceOff As Decimal, ByVal film As String, ByVal ticketType As String)
        ' Every ticket row is a T group needing and allowing one ticket, promo type 2 (a value
        ' off), PromotionD_intID 0, with the key in PromotionT_intID.
        Row(m_Components, "PromotionH_strCode", deal, "PromotionDG_intID", groupNo, "PromotionDG_intGroupNo", groupNo, "PromotionDG_strType", "T",
            "PromotionDG_intMinimumRequired", 1, "PromotionDG_intMaximumAvailable", 1, "PromotionD_intID", 0, "PromotionT_intID", key,
            "Promotion_strPromoType", 2, "Promotion_curPriceOff", priceOff, "Film_strCode", film, "TType_strCode", ticketType)
    End Sub

    Public Sub Deal(ByVal code As String, Optional ByVal days As String = "YYYYYYY", Optional ByVal startTime As Integer = 0, Optional ByVal endTime As Integer = 0,
                    Optional ByVal exclusiveTo As String = "", Optional ByVal limit As Integer = 0, Optional ByVal excludeInPackages As String = "N")
        ' Columns left unnamed here, such as the effective dates and barcode settings, stay
        ' DBNull, the default of a new DataRow.
        Row(m_Headers, "PromotionH_strCode", code, "PromotionH_strDescription", code & " deal", "PromotionH_strShortDesc", code,
            "PromotionH_strExcludeItemsInPackages", excludeInPackages, "PromotionH_intLimitPerOrder", limit, "PromotionH_intStartTime", startTime,
            "PromotionH_intEndTime", endTime, "PromotionH_strExclusiveTo", exclusiveTo)
        ' Writes into the row Row has just added. days needs at least seven characters or indexing
        ' throws. Example: "NNNYNNN" puts Y only in the fourth column, Wednesday.
        For dayIndex As Integer = 0 To 6
            m_Headers.Rows(m_Headers.Rows.Count - 1)(m_Headers.Columns("PromotionH_strSunday").Ordinal + dayIndex) = days(dayIndex).ToString()
        Next
    End Sub

    ''' <summary>
    ''' A new reader over the data set as it stands now, so rows added later show up only in readers
    ''' made afterwards.
    ''' </summary>
    Public Function Reader() As IDCDataReader
        Return New DCDataReader(Data.CreateDataReader())
    End Function

    ''' <summary>
    ''' CurrencyScale is set before LoadDealTypes reads the rows; a missing priceBook is passed on
    ''' as Nothing.
    ''' </summary>
    Public Function Controller(Optional ByVal priceBook As clsPriceBook = Nothing) As DealController
        Dim result As New DealController() With {.CurrencyScale = 2}
        result.LoadDealTypes(Reader(), priceBook)
        Return result
    End Function

    ''' <summary>
    ''' Names and values alternate, so an odd-length list throws on i + 1. A Nothing value, such as
    ''' an optional string left out, is stored as DBNull.
    ''' </summary>
    Private Shared Sub Row(ByVal table As DataTable, ParamArray namesAndValues() As Object)
        Dim row = table.NewRow()
        For i = 0 To namesAndValues.Length - 1 Step 2
            row(CStr(namesAndValues(i))) = If(namesAndValues(i + 1), DBNull.Value)
        Next
        table.Rows.Add(row)
    End Sub

End Class

''' <summary>
''' The point-of-sale's side of an order: it hands its items to GetOrderItems and counts DealApplied.
''' </summary>
Friend Class Order

    Public ReadOnly Items As New List(Of OrderItem)
    Public ReadOnly Controller As DealController
    Public Applied As Integer

    Public Sub New(ByVal controller As DealController)
        Me.Controller = controller
        ' Each time the controller asks, every item sold so far is copied into its list, in sale
        ' order.
        AddHandler controller.GetOrderItems, Sub(sender, e) Items.ForEach(AddressOf e.Items.Add)
        ' Counts every DealApplied raised, across all sales on this order.
        AddHandler controller.DealApplied, Sub(sender, e) Applied += 1
    End Sub

    Public Sub Sell(ParamArray orderItems() As OrderItem)
        For Each orderItem In orderItems
            ' Added before ApplyDealToItem, so a GetOrderItems raised during that call already
            ' lists the item being sold.
            Items.Add(orderItem)
            Controller.ApplyDealToItem(orderItem)
        Next
    End Sub

End Class

''' <summary>
''' A concession sold at SiteDb.Moment, a Wednesday at 14:30; in a package when one is given.
''' </summary>
Friend Class Concession
    Inherits OrderItem

    ''' <summary>
    ''' ItemId and ClassCode are what IsMatch compares component codes against.
    ''' </summary>
    Public ReadOnly ItemId, ClassCode As String
    Private ReadOnly m_Package As OrderItem

    Public Sub New(ByVal itemId As String, ByVal price As Decimal, Optional ByVal classCode As String = Nothing, Optional ByVal package As OrderItem = Nothing)
        Me.ItemId = itemId
        Me.ClassCode = classCode
        m_Package = package
        OriginalValue = price
        NewValue = price
        ' Every concession is dated at the same fixed moment, so day and time rules see one clock.
        SaleDateTime = SiteDb.Moment
        ' A concession is a package item exactly when a package was given.
        IsPackageItem = package IsNot Nothing
    End Sub

    Protected Overrides ReadOnly Property IsConcession As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function IsMatch(ByVal component As Component) As Boolean
        Dim concession = TryCast(component, ConcessionComponent)
        If concession Is Nothing Then Return False
        ' An item-level component matches only on the item id.
        If concession.IsConcession Then Return concession.Code = ItemId
        ' A class component with no code matches any concession; otherwise its code must equal the
        ' class. Component types other than concession never match.
        Return concession.IsConcessionClass AndAlso (concession.Code Is Nothing OrElse concession.Code = ClassCode)
    End Function

    Protected Overrides Function IsParentPackage(ByVal orderItem As OrderItem) As Boolean
        ' True when orderItem is a concession whose package is this item, compared through this
        ' item's Equals.
        Return TypeOf orderItem Is Concession AndAlso Equals(CType(orderItem, Concession).m_Package)
    End Function

End Class

''' <summary>
''' A ticket sold at the same fixed moment, never in a package.
''' </summary>
Friend Class Ticket
    Inherits OrderItem

    Public ReadOnly Film, TicketType As String

    Public Sub New(ByVal film As String, ByVal ticketType As String, ByVal price As Decimal)
        Me.Film = film
        Me.TicketType = ticketType
        OriginalValue = price
        NewValue = price
        SaleDateTime = SiteDb.Moment
    End Sub

    Protected Overrides ReadOnly Property IsTicket As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function IsMatch(ByVal component As Component) As Boolean
        Dim ticket = TryCast(component, TicketComponent)
        ' Both the film and the ticket type must match.
        Return ticket IsNot Nothing AndAlso ticket.FilmCode = Film AndAlso ticket.TicketTypeCode = TicketType
    End Function

    Protected Overrides Function IsParentPackage(ByVal orderItem As OrderItem) As Boolean
        ' A ticket is never the package of another item.
        Return False
    End Function

End Class
