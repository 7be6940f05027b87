' The README's example: it plays the point-of-sale that calls the library. It makes a SQLite site
' database from src's schema.sql and site.sql, points DCEngine at it through CALREVEL_SITE_DB, prints
' the price book's best prices, loads the deal types of deals.sql and sells two items.
Imports Calrevel.Common.FBPriceBook
Imports Calrevel.Common.FBPriceBook.Deals
Imports Calrevel.Data
Imports Microsoft.Data.Sqlite

Module Program

    ''' <summary>
    ''' The point-of-sale's order item for a concession: an item of the price book and its class.
    ''' </summary>
    Private Class Concession
        Inherits OrderItem

        ''' <summary>
        ''' ItemId is compared with single-item components and ClassCode with class components;
        ''' ClassCode may be Nothing, as it is for the POP sold below.
        ''' </summary>
        Public ReadOnly ItemId, ClassCode As String

        Public Sub New(ByVal itemId As String, ByVal classCode As String, ByVal price As Decimal)
            Me.ItemId = itemId
            Me.ClassCode = classCode
            ' Both values start at the sold price. OriginalValue keeps that price while NewValue
            ' takes the deal price, and the last loop prints the two side by side.
            OriginalValue = price
            NewValue = price
            SaleDateTime = Date.Now
        End Sub

        Protected Overrides ReadOnly Property IsConcession As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' A component that names one item matches only that item id. A class component matches
        ''' when its Code is Nothing or equals this item's class, so COLA of class DRINK fits a
        ''' DRINK component. Anything that is not a ConcessionComponent never matches.
        ''' </summary>
        Protected Overrides Function IsMatch(ByVal component As Component) As Boolean
            Dim concession = TryCast(component, ConcessionComponent)
            If concession Is Nothing Then Return False
            If concession.IsConcession Then Return concession.Code = ItemId
            Return concession.IsConcessionClass AndAlso (concession.Code Is Nothing OrElse concession.Code = ClassCode)
        End Function

        ''' <summary>
        ''' Always False, so no order item is taken as this one's parent package.
        ''' </summary>
        Protected Overrides Function IsParentPackage(ByVal orderItem As OrderItem) As Boolean
            Return False
        End Function
    End Class

    Sub Main()
        Dim folder = AppContext.BaseDirectory
        Dim database = IO.Path.Combine(IO.Path.GetTempPath(), "calrevel-example.db")
        ' File.Delete does nothing when the file is missing, so each run rebuilds the database
        ' from the scripts.
        IO.File.Delete(database)
        ' This same string becomes CALREVEL_SITE_DB below. With pooling off, each disposed
        ' connection closes the file instead of staying in a pool.
        Dim siteDb = "Data Source=" & database & ";Pooling=False"
        Using connection As New SqliteConnection(siteDb), command = connection.CreateCommand()
            connection.Open()
            ' schema.sql runs ahead of site.sql in one command text, and SQLite runs the
            ' statements in that order.
            command.CommandText = IO.File.ReadAllText(IO.Path.Combine(folder, "schema.sql")) & IO.File.ReadAllText(IO.Path.Combine(folder, "site.sql"))
            command.ExecuteNonQuery()
        End Using
        ' This must be set before any DCEngine exists, because the engine reads the variable when
        ' it is constructed.
        Environment.SetEnvironmentVariable("CALREVEL_SITE_DB", siteDb)

        Dim priceBook As New clsPriceBook()
        If Not priceBook.LoadPriceBook() Then
            Console.WriteLine(priceBook.ErrorMsg)
            Return
        End If
        Dim prices As New Dictionary(Of String, Decimal)
        For Each itemId In {"COLA", "POP", "WATER"}
            Dim price As Decimal
            ' The best price is kept here and becomes each Concession's sale price below.
            priceBook.GetBestItemPrice(price, strItemId:=itemId)
            prices(itemId) = price
            Dim index = priceBook.GetItemIndex(itemId)
            Console.WriteLine("{0,-6}{1,6:0.00}  price list: {2,-7} promotion: {3}", itemId, price, priceBook.PriceListCode(index), priceBook.PromoCode(index))
        Next
        Console.WriteLine("Next refresh: {0:yyyy-MM-dd HH:mm}", priceBook.NextRefreshTime)

        Dim controller As New DealController() With {.CurrencyScale = 2}
        ' An in-memory database lives only as long as this connection, so the deal types are read
        ' inside this block.
        Using connection As New SqliteConnection("Data Source=:memory:"), command = connection.CreateCommand()
            connection.Open()
            command.CommandText = IO.File.ReadAllText(IO.Path.Combine(folder, "deals.sql"))
            command.ExecuteNonQuery()
            ' Components comes first and Headers second, in the order LoadDealTypes reads them.
            ' The tests show that it throws without the Headers set.
            command.CommandText = "SELECT * FROM Components; SELECT * FROM Headers"
            Using reader = command.ExecuteReader()
                controller.LoadDealTypes(New DCDataReader(reader), priceBook)
            End Using
        End Using

        Dim order As New List(Of OrderItem)
        ' Each item is added to the order before ApplyDealToItem runs, so the controller also gets
        ' the item being sold.
        AddHandler controller.GetOrderItems, Sub(sender, e) order.ForEach(AddressOf e.Items.Add)
        AddHandler controller.DealApplied, Sub(sender, e)
                                               ' The event arguments are not read; the deal just
                                               ' applied is taken to be the last of ActiveDeals.
                                               Dim deal = controller.ActiveDeals.Last()
                                               Console.WriteLine("Deal applied: {0}, savings {1:0.00}", deal.Description, deal.Savings)
                                           End Sub
        For Each item In {New Concession("POP", Nothing, prices("POP")), New Concession("COLA", "DRINK", prices("COLA"))}
            Console.WriteLine("Sold {0}", item.ItemId)
            order.Add(item)
            controller.ApplyDealToItem(item)
        Next
        For Each item As Concession In order
            Console.WriteLine("{0,-6}{1,6:0.00} -> {2,6:0.00}  in deal {3}", item.ItemId, item.OriginalValue, item.NewValue, item.Deal.Code)
        Next
    End Sub

End Module
