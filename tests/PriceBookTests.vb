Imports Calrevel.Data

''' <summary>
''' xUnit makes a new instance for each test, so each test gets its own site database file and
''' connection setting.
''' </summary>
Public Class PriceBookTests

    Private ReadOnly m_Site As New SiteDb()

    ''' <summary>
    ''' Fails the test with the book's ErrorMsg when the lookup does not succeed.
    ''' </summary>
    Private Shared Function Best(ByVal priceBook As clsPriceBook, ByVal itemId As String) As Decimal
        Dim price As Decimal
        Assert.True(priceBook.GetBestItemPrice(price, strItemId:=itemId), priceBook.ErrorMsg)
        Return price
    End Function

    <Fact>
    Public Sub LoadPriceBook_ReadsSettingsPricesListsAndPromotionsInForce()
        ' A start of day already past at 14:30, so it does not decide the refresh time below.
        m_Site.Setting("StartTimeOfDay", "06:00")
        m_Site.Item("COLA", 3D, "DRINK")
        m_Site.Item("OLD", 9D, status:="I")
        m_Site.Item("POP", 5D)
        m_Site.Item("TEA", 3.2D, "DRINK")
        m_Site.PriceList("EVE", "POP", 4.5D, 1000, 1559)
        m_Site.Promotion("DRINKS", classCode:="DRINK", priceOff:=0.7D)

        ' The class promotion takes 0.7 off each DRINK item: COLA 3 − 0.7 = 2.3, TEA 3.2 − 0.7 =
        ' 2.5.
        Dim priceBook = m_Site.Load()

        ' The EVE list runs 10:00 to 15:59 and covers 14:30, so its 4.5 beats the retail 5.
        Assert.Equal(4.5D, Best(priceBook, "POP"))
        ' A price with cents after whole ones.
        Assert.Equal({2.3D, 2.5D}, {"COLA", "TEA"}.Select(Function(id) Best(priceBook, id)))
        ' OLD's status is I, so the book does not load it and its index is −1.
        Assert.Equal(-1, priceBook.GetItemIndex("OLD"))
        ' The list ends at 15:59, so the book is due again at 16:00.
        Assert.Equal(SiteDb.Moment.Date.AddHours(16), priceBook.NextRefreshTime)
    End Sub

    <Fact>
    Public Sub GetBestItemPrice_ByIdAndIndex_WithPromotionsAndPosValues()
        m_Site.Item("A", 5D)
        m_Site.Item("B", 5D)
        m_Site.Item("C", 10D)
        m_Site.Item("D", 5D)
        m_Site.PriceList("PL", "A", 4D, 0, 0)
        m_Site.Promotion("FIX", "B", price:=3.5D)
        m_Site.Promotion("PCT", "C", discount:=10D)
        m_Site.Promotion("OFF", "D", priceOff:=1D, stdDiscount:="N")
        Dim priceBook = m_Site.Load()
        Dim price As Decimal

        ' The list price 4 is below the retail 5, and no promotion applies to A.
        Assert.Equal(4D, Best(priceBook, "A"))
        Dim a = priceBook.GetItemIndex("A")
        Assert.True(priceBook.PriceListUsed(a) AndAlso Not priceBook.PromoUsed(a))
        Assert.Equal(("PL", ""), (priceBook.PriceListCode(a), priceBook.PromoCode(a)))

        Dim b = priceBook.GetItemIndex("B")
        priceBook.POSDiscountPerc = 10
        ' The POS 10 percent comes on top of the promotion: 3.5 × 0.9 = 3.15, a discount of 0.35.
        Assert.True(priceBook.GetBestItemPrice(price, b))
        Assert.Equal(3.15D, price)
        Assert.Equal(0.35D, priceBook.PBAndPOSDiscountAmt(b))
        Assert.True(priceBook.PromoUsed(b) AndAlso Not priceBook.PriceListUsed(b))
        ' The default indexed property gives the promotion's report code, which SiteDb builds as
        ' the code plus "-RPT".
        Assert.Equal(("", "FIX", "FIX-RPT"), (priceBook.PriceListCode(b), priceBook.PromoCode(b), priceBook(b)))
        ' The POS values serve one call only.
        Assert.True(priceBook.GetBestItemPrice(price, b))
        Assert.Equal(3.5D, price)

        Dim c = priceBook.GetItemIndex("C")
        priceBook.POSAdditionalValue = 2
        ' C's 10 percent promotion gives 9; the POS value 2 is added, 9 + 2 = 11, and the discount
        ' stays 10 − 9 = 1.
        Assert.Equal(11D, priceBook.PBAndPOSSaleAmt(c))
        Assert.Equal(1D, priceBook.PBAndPOSDiscountAmt(c))
        Assert.Equal(10D, priceBook.PromoDiscount(c))

        ' This promotion allows no standard discount.
        priceBook.POSDiscountPerc = 50
        ' D's 1 off gives 4, and the POS 50 percent is not applied.
        Assert.Equal(4D, Best(priceBook, "D"))

        Assert.False(priceBook.GetBestItemPrice(price, strItemId:="NONE"))
        Assert.Contains("Item not found : NONE", priceBook.ErrorMsg)
        ' Items are indexed 0 to 3 here, so 4 is past the end.
        Assert.False(priceBook.GetBestItemPrice(price, 4))
        Assert.Contains("Item index not found : 4", priceBook.ErrorMsg)
        ' Rounds half away from zero; banker's rounding would give 12.34.
        Assert.Equal(12.35D, priceBook.gcRound(12.345D))
    End Sub

    <Fact>
    Public Sub RetailPrice_FullPrice_AndItemIndex()
        m_Site.Item("A", 5D)
        m_Site.Item("B", 6D)
        m_Site.Item("C", 3.2D)
        m_Site.PriceList("PL", "B", 5.5D, 0, 0)
        m_Site.Promotion("FIX", "B", price:=1D)
        Dim priceBook = m_Site.Load()
        Dim price As Decimal

        ' A, B and C are indexed 0, 1 and 2 in the order they were added here.
        Assert.Equal(1, priceBook.GetItemIndex("B"))
        Assert.True(priceBook.GetItemRetailPrice(price, strItemId:="B"))
        ' The retail price takes the list's 5.5 but leaves out B's promotion price of 1.
        Assert.Equal(5.5D, price)
        Assert.True(priceBook.GetItemRetailPrice(price, 2))
        Assert.Equal(3.2D, price)
        Assert.Equal((5D, 5.5D, 3.2D), (priceBook.FullPrice(0), priceBook.FullPrice(1), priceBook.FullPrice(2)))
        Assert.False(priceBook.GetItemRetailPrice(price, strItemId:="NONE"))
        Assert.Contains("Item not found : NONE", priceBook.ErrorMsg)
        ' With neither an item id nor an index the call fails.
        Assert.False(priceBook.GetItemRetailPrice(price))
        Assert.Contains("Neither ItemId or Item pointer", priceBook.ErrorMsg)
    End Sub

    <Fact>
    Public Sub TimeWindows_ListsIncludeBothEnds_PromotionsExcludeTheirEnd()
        For Each id In {"S", "E", "N", "PS", "PE"}
            m_Site.Item(id, 9D)
        Next
        m_Site.PriceList("S", "S", 1D, 1430, 1500)
        m_Site.PriceList("E", "E", 1D, 1400, 1430)
        m_Site.PriceList("N", "N", 1D, 1431, 1500)
        m_Site.Promotion("PS", "PS", price:=1D, startTime:=1430, endTime:=1500)
        m_Site.Promotion("PE", "PE", price:=1D, startTime:=1400, endTime:=1430)
        Dim priceBook = m_Site.Load()

        ' At 14:30 list S starts and list E ends, and both apply; N starts a minute late.
        ' Promotion PS starts at 14:30 and applies, but PE ends at 14:30 and does not.
        Assert.Equal({1D, 1D, 9D, 1D, 9D}, {"S", "E", "N", "PS", "PE"}.Select(Function(id) Best(priceBook, id)))
    End Sub

    <Fact>
    Public Sub WeekdayFlag_OnlyTodaysListsAndPromotionsLoad()
        For Each id In {"A", "B", "C"}
            m_Site.Item(id, 9D)
        Next
        ' The site moment is a Wednesday, the fourth day counting from Sunday.
        m_Site.PriceList("WED", "A", 1D, 0, 0, days:="NNNYNNN")
        m_Site.PriceList("NOTWED", "B", 1D, 0, 0, days:="YYYNYYY")
        m_Site.Promotion("NOTWED", "C", price:=1D, days:="YYYNYYY")
        Dim priceBook = m_Site.Load()

        Assert.Equal({1D, 9D, 9D}, {"A", "B", "C"}.Select(Function(id) Best(priceBook, id)))
    End Sub

    <Fact>
    Public Sub CinemaOperator_OnlyListsLinkedToItLoad()
        m_Site.Item("A", 9D)
        m_Site.Item("B", 9D)
        m_Site.PriceList("MINE", "A", 1D, 0, 0, cinemaOperator:="OP1")
        m_Site.PriceList("OTHER", "B", 1D, 0, 0, cinemaOperator:="OP2")
        Dim priceBook = SiteDb.NewPriceBook()
        priceBook.CinemaOperator = "OP1"
        Assert.True(priceBook.LoadPriceBook(), priceBook.ErrorMsg)

        Assert.Equal({1D, 9D}, {"A", "B"}.Select(Function(id) Best(priceBook, id)))
    End Sub

    <Fact>
    Public Sub PriceBookToUse_MostRecentStartDateWinsOverLaterStartTime()
        m_Site.Item("A", 9D)
        m_Site.PriceList("NEWER", "A", 4D, 1000, 1600, from:="2026-12-10")
        m_Site.PriceList("LATER", "A", 4.2D, 1200, 1600)
        Assert.Equal(4.2D, Best(m_Site.Load(), "A"))

        m_Site.Setting("PriceBookToUse", "Most Recent Start Date")
        Assert.Equal(4D, Best(m_Site.Load(), "A"))
    End Sub

    <Fact>
    Public Sub Promotions_LaterClassPromotionBeatsItemPromotion_TooLargePriceOffAndManualApplyAreIgnored()
        m_Site.Item("A", 5D, "K")
        m_Site.Item("B", 5D, "K")
        m_Site.Item("C", 2D)
        m_Site.Item("D", 5D)
        m_Site.Promotion("ITEM", "A", price:=3D, startTime:=1000, endTime:=1600)
        m_Site.Promotion("CLASS", classCode:="K", price:=2D, startTime:=1200, endTime:=1600)
        m_Site.Promotion("OFF", "C", priceOff:=3D)
        m_Site.Promotion("MANUAL", "D", price:=1D, manual:="Y")
        Dim priceBook = m_Site.Load()

        ' For A, CLASS starts at 12:00, later than ITEM's 10:00, so its 2 wins over 3; B gets it
        ' through class K. C's 3 off exceeds its price of 2, and D's promotion is applied
        ' manually, so both keep their retail prices.
        Assert.Equal({2D, 2D, 2D, 5D}, {"A", "B", "C", "D"}.Select(Function(id) Best(priceBook, id)))
        Assert.Equal("CLASS", priceBook.PromoCode(0))
        Assert.False(priceBook.PromoUsed(2))
        Assert.False(priceBook.PromoUsed(3))
        Assert.Equal("", priceBook(3))
    End Sub

    <Fact>
    Public Sub NextRefreshTime_StartOfDayOrTheNextChangeToday()
        m_Site.Item("A", 5D)
        ' Nothing changes today and the start of the day has passed: midnight.
        Assert.Equal(SiteDb.Moment.Date.AddDays(1), m_Site.Load().NextRefreshTime)

        m_Site.Setting("StartTimeOfDay", "20:00")
        Assert.Equal(SiteDb.Moment.Date.AddHours(20), m_Site.Load().NextRefreshTime)

        ' A promotion that starts later today; its end, tomorrow, does not count.
        m_Site.Promotion("LATE", "A", price:=1D, startTime:=2200, endTime:=200)
        ' The promotion starts at 22:00, before the 20:00 start of day would otherwise decide, so
        ' 22:00 is the next change.
        Assert.Equal(SiteDb.Moment.Date.AddHours(22), m_Site.Load().NextRefreshTime)
    End Sub

    <Fact>
    Public Sub LoadPriceBook_AFailedStepGivesFalseAndErrorMsg()
        m_Site.Item("A", 5D)
        ' With the details table gone, the price list step fails and the load stops with its
        ' message.
        m_Site.Exec("DROP TABLE tblPriceListDetails")
        Dim priceBook = SiteDb.NewPriceBook()

        Assert.False(priceBook.LoadPriceBook())
        Assert.Equal("Unable to read Price List table(s) - see CalrevelDBEngine Log.", priceBook.ErrorMsg)
    End Sub

    <Fact>
    Public Sub Offline_LoadPersistsEachResultSet_AndADisconnectedLoadReadsThem()
        m_Site.Item("A", 5D)
        m_Site.Item("B", 6D)
        m_Site.Item("C", 3.2D)
        m_Site.PriceList("PL", "A", 4D, 0, 0)
        ' Ends in a separator because the book's file names are appended straight onto the folder.
        Dim folder = IO.Directory.CreateTempSubdirectory().FullName & IO.Path.DirectorySeparatorChar
        Dim online = SiteDb.NewPriceBook()
        online.OfflineTablesPathName = folder
        Assert.True(online.LoadPriceBook(), online.ErrorMsg)
        ' One file for each result set the load reads.
        Assert.Equal(4, IO.Directory.GetFiles(folder).Length)

        ' The database is gone; the disconnected engine reads the files.
        Environment.SetEnvironmentVariable("CALREVEL_SITE_DB", "Data Source=" & folder & "none.db;Mode=ReadOnly")
        Dim engine As New DCEngine()
        engine.WorkDisconnected = True
        Dim offline = SiteDb.NewPriceBook()
        offline.CalrevelDBEngine = engine
        offline.OfflineTablesPathName = folder
        Assert.True(offline.LoadPriceBook(), offline.ErrorMsg)
        Assert.Equal((4D, 3.2D), (Best(offline, "A"), Best(offline, "C")))

        ' With a file missing, the step that needs it fails and its message is reported.
        IO.File.Delete(folder & "PriceBookPromoList")
        Assert.False(offline.LoadPriceBook())
        Assert.Equal("Unable to read Promotion table(s) - see CalrevelDBEngine Log.", offline.ErrorMsg)
        IO.File.Delete(folder & "PriceBookItemMasterPrices")
        Assert.False(offline.LoadPriceBook())
        Assert.Equal("Unable to read tblItem - see CalrevelDBEngine Log.", offline.ErrorMsg)
    End Sub

    ''' <summary>
    ''' Makes the site database appear when the engine reports that it could not open it.
    ''' </summary>
    Private Class DatabaseRestorer
        Inherits TraceListener

        ''' <summary>
        ''' The file to copy from and the path the engine is told to open.
        ''' </summary>
        Public Source, Target As String

        ''' <summary>
        ''' Only whole lines are checked for the message.
        ''' </summary>
        Public Overrides Sub Write(ByVal message As String)
        End Sub

        Public Overrides Sub WriteLine(ByVal message As String)
            ' Copies once; later "unable to open" lines find Target already there.
            If message.Contains("unable to open") AndAlso Not IO.File.Exists(Target) Then IO.File.Copy(Source, Target)
        End Sub
    End Class

    <Fact>
    Public Sub Offline_ABrokenConnectionIsRetried()
        m_Site.Item("A", 5D)
        Dim restorer As New DatabaseRestorer With {.Source = m_Site.FilePath, .Target = m_Site.FilePath & ".copy"}
        ' Read-only mode stops SQLite creating the missing copy, so the first open fails; turning
        ' pooling off makes the retry open a new connection.
        Environment.SetEnvironmentVariable("CALREVEL_SITE_DB", "Data Source=" & restorer.Target & ";Mode=ReadOnly;Pooling=False")
        Trace.Listeners.Add(restorer)
        Try
            Assert.Equal(5D, Best(m_Site.Load(), "A"))
            Assert.True(IO.File.Exists(restorer.Target))
        Finally
            ' Trace listeners are shared by the whole process, so the restorer must not outlive
            ' this test.
            Trace.Listeners.Remove(restorer)
        End Try
    End Sub

    <Fact>
    Public Sub Serialization_ALoadedPriceBookAnswersTheSamePrices()
        m_Site.Item("A", 5D)
        m_Site.Promotion("FIX", "A", price:=3.5D)
        Dim priceBook = m_Site.Load()

        ' Serializes and deserializes the loaded book through BinaryFormatter.
        Dim copy = SiteDb.RoundTrip(priceBook)

        Assert.Equal(3.5D, Best(copy, "A"))
        Assert.Equal("FIX", copy.PromoCode(0))
        ' Its engine was not serialized; a load makes a new one.
        Assert.True(copy.LoadPriceBook(), copy.ErrorMsg)
    End Sub

End Class
