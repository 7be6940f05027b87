Imports Microsoft.Data.Sqlite

' The setting that points DCEngine at a database is one per process, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A SQLite site database made from src's schema.sql, which CALREVEL_SITE_DB points DCEngine at.
''' Rows go in with parameters. The site clock of a price book made here stands at Moment.
''' </summary>
Friend Class SiteDb

    ' A Wednesday.
    Public Shared ReadOnly Moment As New Date(2026, 12, 16, 14, 30, 0, DateTimeKind.Utc)
    Public ReadOnly FilePath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")

    Public Sub New()
        Environment.SetEnvironmentVariable("CALREVEL_SITE_DB", ConnectionString)
        Exec(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "schema.sql")))
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return "Data Source=" & FilePath & ";Pooling=False"
        End Get
    End Property

    Public Sub Exec(ByVal sql As String, ParamArray values() As Object)
        Using connection As New SqliteConnection(ConnectionString), command = connection.CreateCommand()
            connection.Open()
            command.CommandText = sql
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Setting(ByVal name As String, ByVal value As String)
        Exec("INSERT INTO tblConfigure VALUES (@p0, @p1)", name, value)
    End Sub

    Public Sub Item(ByVal id As String, ByVal price As Decimal, Optional ByVal classCode As String = Nothing, Optional ByVal status As String = "A")
        Exec("INSERT OR IGNORE INTO tblItem_Class VALUES (@p0)", classCode)
        Exec("INSERT INTO tblItem (Item_strItemId, Class_strCode, Item_curRetailPrice, Item_strStatus, Item_strAllowPOSSales, Item_strItemType) VALUES (@p0, @p1, @p2, @p3, 'Y', 'I')", id, classCode, price, status)
    End Sub

    ''' <summary>
    ''' days holds a Y or N for each day, Sunday first.
    ''' </summary>
    Public Sub PriceList(ByVal code As String, ByVal itemId As String, ByVal price As Decimal, ByVal startTime As Integer, ByVal endTime As Integer,
                         Optional ByVal days As String = "YYYYYYY", Optional ByVal from As String = "2026-12-01", Optional ByVal cinemaOperator As String = Nothing)
        Exec("INSERT OR IGNORE INTO tblPriceListHeader VALUES (@p0, 'A', @p1, '2026-12-31 00:00:00', @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
             {code, from, startTime, endTime}.Concat(Flags(days)).ToArray())
        Exec("INSERT INTO tblPriceListDetails VALUES (@p0, @p1, @p2, 'A')", code, itemId, price)
        If cinemaOperator IsNot Nothing Then Exec("INSERT INTO tblPriceListLink VALUES (@p0, @p1)", code, cinemaOperator)
    End Sub

    Public Sub Promotion(ByVal code As String, Optional ByVal itemId As String = Nothing, Optional ByVal classCode As String = Nothing,
                         Optional ByVal price As Decimal? = Nothing, Optional ByVal discount As Decimal = 0, Optional ByVal priceOff As Decimal = 0,
                         Optional ByVal startTime As Integer = 0, Optional ByVal endTime As Integer = 0, Optional ByVal manual As String = "N",
                         Optional ByVal days As String = "YYYYYYY", Optional ByVal stdDiscount As String = "Y")
        Exec("INSERT OR IGNORE INTO tblPromotionHeader VALUES (@p0, 'A', 'S', 'N', @p1, '2026-12-01', '2026-12-31', @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
             {code, manual, startTime, endTime}.Concat(Flags(days)).ToArray())
        Exec("INSERT INTO tblPromotionDetails VALUES (@p0, @p1, @p2, 'A', @p3, @p4, @p5, @p6, @p7)", code, itemId, classCode, price, discount, priceOff, code & "-RPT", stdDiscount)
    End Sub

    ''' <summary>
    ''' A price book whose site clock stands just past Moment.
    ''' </summary>
    Public Shared Function NewPriceBook() As clsPriceBook
        Dim priceBook As New clsPriceBook()
        priceBook.TimeZone = TimeZoneInfo.Utc
        priceBook.PosClockOffset = CInt(Math.Ceiling((Moment - Date.UtcNow).TotalSeconds))
        Return priceBook
    End Function

    Public Function Load() As clsPriceBook
        Dim priceBook = NewPriceBook()
        Assert.True(priceBook.LoadPriceBook(), priceBook.ErrorMsg)
        Return priceBook
    End Function

    ''' <summary>
    ''' A BinaryFormatter round trip, as a point-of-sale keeps a loaded price book or deal controller.
    ''' </summary>
    Public Shared Function RoundTrip(Of T)(ByVal value As T) As T
        Using stream As New IO.MemoryStream()
            Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            formatter.Serialize(stream, value)
            stream.Position = 0
            Return CType(formatter.Deserialize(stream), T)
        End Using
    End Function

    Private Shared Function Flags(ByVal days As String) As Object()
        Return days.Select(Function(day) CObj(day.ToString())).ToArray()
    End Function

End Class
