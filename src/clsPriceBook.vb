Imports System.Text
Imports Calrevel.Common.Logging
Imports Calrevel.Data

''' <summary>
''' Serializable price book for one site. mDBEngine is not serialized, so after deserialization
''' LoadPriceBook creates a new DCEngine.
''' </summary>
<Serializable()>
Public Class clsPriceBook


    'constants
    'Object variables
    <NonSerialized()>
    Private mDBEngine As DCEngine
    'local variable(s) to hold property value(s)

    Private mstrCinemaOperator As String

    'local variable(s) to hold property value(s)
    Private mstrItemId As String
    'local variable(s)
    Private mcurPOSDiscountPerc As Decimal
    Private mcurPBAndPOSDiscountAmt As Decimal
    Private mlngPBIndex As Int32
    Private mintStartTimeOfDay As Int16
    Private m_UseMostRecentStartDate As Boolean
    Private mstrNextRefreshTime As String
    Private mdtmNextRefreshTime As Date
    Private mstrOfflineTablesPathName As String
    Private maPriceBook() As PriceBook
    Private msErrorMsg As String

    ''' <summary>
    ''' Reloads settings, item prices, price lists and promotions, then works out NextRefreshTime.
    ''' It returns False with ErrorMsg set when a step fails.
    ''' </summary>
    Public Function LoadPriceBook() As Boolean
        Dim intNextRefreshHour As Int16
        Dim intNextRefreshMin As Int16
        Dim ts As TimeSpan

        On Error GoTo ErrorCheck
        '
        'Purpose:
        Dim blnLoadPriceBookOK As Boolean
        '
        blnLoadPriceBookOK = False
        msErrorMsg = ""
        If (mDBEngine Is Nothing) Then
            ' Only a failure to make the engine is passed over; later errors jump to
            ' ErrorCheck again.
            On Error Resume Next
            mDBEngine = New DCEngine
            On Error GoTo ErrorCheck
        End If
        ' This is set before any load, so a failed load leaves NextRefreshTime at the current site
        ' time.
        mdtmNextRefreshTime = SiteNow()


        If LoadSystemSettings() <> True Then
            Return blnLoadPriceBookOK
        End If

        '   made changes on 20/02/2001
        'Checks the Item Masters Prices First and loads the price book accordingly
        If LoadItemMasterPrices() <> True Then
            Return blnLoadPriceBookOK
        End If

        ' The order of these loads matters. LoadItemMasterPrices rebuilds maPriceBook.
        ' LoadPriceList resets every entry, creates each Promotions collection and sets
        ' mstrNextRefreshTime to "9999". LoadPromoList adds to those collections and lowers that
        ' same refresh time.
        If LoadPriceList() <> True Then
            Return blnLoadPriceBookOK
        End If

        If LoadPromoList() <> True Then
            Return blnLoadPriceBookOK
        End If


        ' "9999" is the sentinel meaning no intraday refresh was found by the loaders.
        If mstrNextRefreshTime = "9999" Then
            mstrNextRefreshTime = "0000"
        End If

        'Set next refresh time to next day if current time has passed it
        mdtmNextRefreshTime = SiteNow().Date.AddHours(mintStartTimeOfDay)

        ' Once the start-of-day hour has passed, the refresh moves to the start of the next
        ' calendar day.
        If DateDiff(DateInterval.Second, mdtmNextRefreshTime, SiteNow()) > 0 Then
            mdtmNextRefreshTime = SiteNow().Date.AddDays(1)
        End If

        ' CShort("0000") is 0, which is False, so when no intraday candidate was found the
        ' start-of-day time is kept.
        If CShort(mstrNextRefreshTime) Then
            'Convert MinutesPastMidnight to DateTime format and see if less than Minutes to Next Refresh
            'If so, load NextRefreshTime with the converted value
            intNextRefreshMin = CShort(Mid(mstrNextRefreshTime, Len(mstrNextRefreshTime) - 1, 2))
            ' Splits HHmm into hours and minutes, and AddMinutes normalises overflow. For example
            ' "1060" (an end time of 1059 plus one) gives 10*60+60 = 660 minutes, which is 11:00.
            ' "2400" gives midnight of the next day.
            intNextRefreshHour = CShort(Mid(mstrNextRefreshTime, 1, Len(mstrNextRefreshTime) - 2))
            Dim dtmNext As Date = SiteNow().Date.AddMinutes(intNextRefreshMin + (intNextRefreshHour * 60))
            ' A candidate only replaces the start-of-day time if it is still in the future.
            If (dtmNext > SiteNow()) Then
                mdtmNextRefreshTime = dtmNext
            End If
        End If

        ts = mdtmNextRefreshTime - SiteNow()
        Config.LogMessage("telveTec", String.Format("Next refresh due at: {0:G} ({1:00} hours and {2:00} minutes from now)", mdtmNextRefreshTime, ts.Hours, ts.Minutes), Nothing)
        blnLoadPriceBookOK = True
        Return blnLoadPriceBookOK
' Falling into the handler leaves the function result at its default, False.
ErrorCheck:
        msErrorMsg = "The following error occurred in PriceBook.LoadPriceBook: " & Err.Number & " " & Err.Description
    End Function

    ''' <summary>
    ''' A valid lngPBIndex takes precedence over strItemId. The chosen index is kept in mlngPBIndex,
    ''' which CalculateBestPrice reads and GetItemIndex uses as its search start.
    ''' </summary>
    Public Function GetBestItemPrice(ByRef curPrice As Decimal, Optional ByVal lngPBIndex As Integer = -1,
                                     Optional ByVal strItemId As String = "") As Boolean
        Dim lngItemsIDX As Integer

        On Error GoTo ErrorCheck
        GetBestItemPrice = False
        If strItemId = "" And lngPBIndex = -1 Then
            msErrorMsg = "GetBestItemPrice: Neither ItemId or Item pointer passed to PriceBook module"
            Exit Function
        End If
        If lngPBIndex <> -1 Then
            mlngPBIndex = lngPBIndex
            If mlngPBIndex > UBound(maPriceBook) Then
                msErrorMsg = "GetBestItemPrice: Item index not found : " & mlngPBIndex
                Exit Function
            End If
        Else
            lngItemsIDX = GetItemIndex(strItemId)
            If lngItemsIDX < 0 Then
                msErrorMsg = "GetBestItemPrice: Item not found : " & strItemId
                Exit Function
            End If
            mlngPBIndex = lngItemsIDX
        End If
        curPrice = CalculateBestPrice()
        Return True
ErrorCheck:
        msErrorMsg = "The following error occurred in PriceBook.GetBestItemPrice: " & Err.Number & " " & Err.Description
    End Function

    Public Function GetItemRetailPrice(ByRef curPrice As Decimal, Optional ByVal lngPBIndex As Integer = -1,
                                  Optional ByVal strItemId As String = "") As Boolean
        Dim lngItemsIDX As Integer

        On Error GoTo ErrorCheck
        GetItemRetailPrice = False
        If strItemId = "" And lngPBIndex = -1 Then
            msErrorMsg = "GetItemRetailPrice: Neither ItemId or Item pointer passed to PriceBook module"
            Exit Function
        End If
        If lngPBIndex <> -1 Then
            mlngPBIndex = lngPBIndex
            If mlngPBIndex > UBound(maPriceBook) Then
                msErrorMsg = "GetItemRetailPrice: Item index not found : " & mlngPBIndex
                Exit Function
            End If
        Else
            lngItemsIDX = GetItemIndex(strItemId)
            If lngItemsIDX < 0 Then
                msErrorMsg = "GetItemRetailPrice: Item not found : " & strItemId
                Exit Function
            End If
            mlngPBIndex = lngItemsIDX
        End If
        curPrice = CalculateRetailPrice()
        Return True
ErrorCheck:
        msErrorMsg = "The following error occurred in PriceBook.GetBestItemPrice: " & Err.Number & " " & Err.Description
    End Function

    ''' <summary>
    ''' Returns the array index of the item, or -1 when it is not found or an error occurs.
    ''' </summary>
    Public Function GetItemIndex(ByRef strItemId As String) As Integer
        Dim iIndex As Integer
        Dim lngSrchStartPtr As Integer

        On Error GoTo ErrorCheck
        '
        'Local Variable List
        ' iIndex  -  Type Integer:  Used as looping index
        '
        GetItemIndex = -1
        lngSrchStartPtr = LBound(maPriceBook)
        'Speed up searching by starting from the best price table index if its LESS than
        'the original search value (as loop is in alphabetical order)
        If maPriceBook(mlngPBIndex).strItemId < strItemId Then lngSrchStartPtr = mlngPBIndex

        ' The search may start at the last-used index because maPriceBook is loaded in item id
        ' order.
        For iIndex = lngSrchStartPtr To UBound(maPriceBook)
            With maPriceBook(iIndex)
                If strItemId = .strItemId Then
                    GetItemIndex = iIndex
                    Exit Function
                End If
            End With
        Next iIndex
        Exit Function

ErrorCheck:
        msErrorMsg = "The following error occurred in PriceBook.GetItemIndex: " & Err.Number & " " & Err.Description
    End Function

    Public Function gcRound(ByVal dAmount As Decimal) As Decimal
        '
        'Purpose: Return dAmount rounded to 2 decimal places
        'Variable declaration
        Dim iTemp As Decimal
        '
        'Local Variable List
        'iTemp - Type Decimal: Used as a temp variable in the calculation.
        '
        iTemp = 0
        ' Rounds half up to 2 places. For example 12.345 becomes 1234.5 + 0.5 = 1235, which gives
        ' 12.35.
        iTemp = Int(CDec(dAmount * 100.0 + 0.5))
        gcRound = iTemp / 100.0
    End Function

    Private Function LoadPriceList() As Boolean
        Dim strItemId As String, lngNextRefreshTime As Integer
        Dim lngItemsIDX As Integer
        Dim sItem As Integer
        Dim lngTimeStartNew As Integer
        Dim lngNextRefreshTimeNew As Integer

        On Error GoTo ErrorCheck
        '
        'Purpose:
        Dim blnLoadPriceListOK As Boolean
        '
        'Local Variable List
        ' lngItemsIDX  - Type integer : used to start counting from
        '                best price so 2 files speeds up processing
        blnLoadPriceListOK = False   'Bugfix: 18-01-2001
        ' "9999" is larger than any HHmm, so the first candidate always replaces it.
        mstrNextRefreshTime = "9999"
        'Initiallise
        For sItem = LBound(maPriceBook) To UBound(maPriceBook)
            With maPriceBook(sItem)
                .blnPriceList = False
                .blnPromotion = False
                ' -1 marks "no price list or promotion price"; CalculateBestPrice tests for >= 0.
                .curPriceListPrice = -1
                .curPromoPrice = -1
                .curPromoPriceOff = -1
                .Promotions = New PromotionCollection()
            End With
        Next sItem

        sItem = LBound(maPriceBook)
        lngItemsIDX = -1

        Dim sql As New StringBuilder()
        sql.AppendLine("DECLARE @date DATETIME")
        ' @date is the site date with the time stripped, so the effective dates compare by whole
        ' days.
        sql.AppendFormat("SET @date = CAST(FLOOR(CAST(CAST({0} AS DATETIME) AS FLOAT)) AS DATETIME)", GetSQLDateString()).AppendLine()
        sql.AppendLine("SELECT D.Item_strItemId, D.PriceH_strCode, PriceH_dtmEffectiveFrom, PriceH_dtmEffectiveTo,")
        sql.AppendLine("    PriceH_intStartTime, PriceH_intEndTime, PriceD_curPrice")
        sql.AppendLine("FROM tblPriceListDetails D")
        sql.AppendLine("    INNER JOIN tblPriceListHeader H ON D.PriceH_strCode = H.PriceH_strCode")
        sql.AppendLine("    INNER JOIN tblItem I ON D.Item_strItemId = I.Item_strItemId")
        'Linked to Cinema ? Only extract those PLHs which are linked to the Cinema as well
        If Not String.IsNullOrEmpty(mstrCinemaOperator) Then
            sql.AppendFormat("    INNER JOIN tblPriceListLink L ON D.PriceH_strCode = L.PriceH_strCode AND L.CinOperator_strCode = {0}", DCEngine.SQLServerStr(mstrCinemaOperator)).AppendLine()
        End If
        sql.AppendLine("WHERE (PriceD_strStatus = 'A')")
        sql.AppendLine("    AND (PriceH_strStatus = 'A')")
        sql.AppendLine("    AND (Item_strStatus = 'A') AND (ISNULL(Item_strAllowPOSSales,'Y') = 'Y')")
        sql.AppendLine("    AND (Item_strItemType <> 'C')")
        ' Check date range
        sql.AppendLine("    AND (CAST(FLOOR(CAST(PriceH_dtmEffectiveFrom AS FLOAT)) AS DATETIME) <= @date)")
        ' The effective-to day is inclusive: any time on that day keeps the list valid for the
        ' whole day.
        sql.AppendLine("    AND (DATEADD(DAY, 1, CAST(FLOOR(CAST(PriceH_dtmEffectiveTo AS FLOAT)) AS DATETIME)) > @date)")
        'Check day of week
        Select Case SiteNow().DayOfWeek
            Case DayOfWeek.Sunday
                sql.AppendFormat("    AND (PriceH_strSunday = 'Y')")
            Case DayOfWeek.Monday
                sql.AppendFormat("    AND (PriceH_strMonday = 'Y')")
            Case DayOfWeek.Tuesday
                sql.AppendFormat("    AND (PriceH_strTuesday = 'Y')")
            Case DayOfWeek.Wednesday
                sql.AppendFormat("    AND (PriceH_strWednesday = 'Y')")
            Case DayOfWeek.Thursday
                sql.AppendFormat("    AND (PriceH_strThursday = 'Y')")
            Case DayOfWeek.Friday
                sql.AppendFormat("    AND (PriceH_strFriday = 'Y')")
            Case DayOfWeek.Saturday
                sql.AppendFormat("    AND (PriceH_strSaturday = 'Y')")
        End Select

        sql.AppendLine("ORDER BY D.Item_strItemId, ")
        'The PriceD_intStartTime and PriceD_intEndTime values are used in a RowEvaluator so the data is filtered (Filter by Date and Time)
        'In order for CalrevelDB to perform this filtering it must first persist these columns as a KeyColumn
        'For this to work, the TSN and row ordering must match that in which they were persisted
        'This is achieved using an ORDER BY clause in the complex SELECT
        If (m_UseMostRecentStartDate) Then
            'Only use most recent started price list first
            sql.AppendLine("CAST(FLOOR(CAST(PriceH_dtmEffectiveFrom AS FLOAT)) AS DATETIME), ")
        End If
        ' Later rows overwrite earlier active ones for the same item. For each item the
        ' latest-starting active row wins, and among equal start times the lowest price wins. With
        ' m_UseMostRecentStartDate the effective-from date sorts first, so the most recently
        ' started list is applied last.
        sql.AppendLine("PriceH_intStartTime ASC, PriceD_curPrice DESC")

        Dim sCmd As String = sql.ToString()
        sql = Nothing

        'Select the prices whose time range is in schedule
        If SQLOpenResultSet(sCmd, "PriceBookPriceList") = False Then
            msErrorMsg = "Unable to read Price List table(s) - see CalrevelDBEngine Log."
            Exit Function
        End If

        ' "HHmm" converts to an integer such as 905 for 09:05, matching the HHmm integers stored
        ' in the price list rows.
        Dim timeOfDay As Integer = SiteNow().ToString("HHmm")

        With mDBEngine
            While .ResultsMoveNextRow
                strItemId = .ResultsValueNoNull("Item_strItemId")
                ' This is a single forward pass. It only pairs rows with items because maPriceBook
                ' and the result set are both ordered by item id, and sItem never moves backwards.
                For sItem = sItem To UBound(maPriceBook)
                    If (strItemId = maPriceBook(sItem).strItemId) Then Exit For
                Next sItem
                If (sItem <= UBound(maPriceBook)) Then
                    lngNextRefreshTime = .ResultsValueNoNull("PriceH_intEndTime")
                    lngTimeStartNew = .ResultsValueNoNull("PriceH_intStartTime")

                    ' Start times still ahead today become refresh candidates. The smallest HHmm
                    ' is kept.
                    If lngTimeStartNew > timeOfDay Then
                        'lngTimeStartNew is for the first new wave of price times starting after timeOfDay.
                        If lngTimeStartNew < CInt(mstrNextRefreshTime) Then
                            mstrNextRefreshTime = Format(lngTimeStartNew, "0000")
                        End If
                    End If
                    'Check if next price refresh time due to begin new price times soon.
                    If lngNextRefreshTime >= timeOfDay Then
                        'lngNextRefreshTimeNew is for the next new wave of price times starting after lngNextRefreshTime + 1 min.
                        lngNextRefreshTimeNew = lngNextRefreshTime + 1
                        ' Refresh one minute past an inclusive end time. For example an end time
                        ' of 1459 gives 1460, which LoadPriceBook reads as 15:00.
                        If lngNextRefreshTimeNew < CInt(mstrNextRefreshTime) Then
                            mstrNextRefreshTime = Format(lngNextRefreshTimeNew, "0000")
                        End If
                    End If

                    ' An HHmm window that includes both ends, with now at 1430 and a list from
                    ' 1100 to 1459, is active. A list whose start equals its end is treated as
                    ' always active.
                    If ((lngTimeStartNew <= timeOfDay And lngNextRefreshTime >= timeOfDay) Or (lngTimeStartNew = lngNextRefreshTime)) Then
                        lngItemsIDX = sItem
                        maPriceBook(sItem).curPriceListPrice = .ResultsValueNoNull("PriceD_curPrice")
                        maPriceBook(sItem).strPriceListCode = .ResultsValueNoNull("PriceH_strCode")
                        maPriceBook(sItem).blnPriceList = True
                        maPriceBook(sItem).blnPromotion = False
                    End If
                End If
            End While
            .ResultsClear()
        End With

        ' When nothing is active this logs that no refresh is due. Otherwise it logs the code of
        ' the last list applied.
        If lngItemsIDX = -1 Then
            Config.LogMessage("telveTec", "LoadPriceList: No Price Book Refresh Due.", Nothing)
        Else
            Config.LogMessage("telveTec", "Price Book Used: " + maPriceBook(lngItemsIDX).strPriceListCode, Nothing)
        End If

        Return True
ErrorCheck:
        msErrorMsg = "The following error occurred in PriceBook.LoadPriceList: " & Err.Number & " " & Err.Description
    End Function

    'Open ResultSet with requested command.
    'Exit on True only if both mDBEngine and LocalDBFiles OpenResultSet successful.
    'If LocalDBFiles toggled for required table, failure if no or unreadable LDB file found in Offline directory.
    Friend Function SQLOpenResultSet(ByRef rsCmd As String, Optional ByRef rsSQLName As String = "") As Boolean
        'Purpose:   Open ResultSet with requested command.
        '           Exit on True only if both mDBEngine and LocalDBFiles OpenResultSet successful.
        '           If LocalDBFiles toggled for required table, failure if no or unreadable LDB file found in Offline directory.
        '
        Dim rsFQFileName As String
        SQLOpenResultSet = False
        rsFQFileName = ""

        ' The offline path is joined to the name directly, so it must end with a path separator.
        ' An unset path compares equal to "" in VB, so nothing is persisted.
        If (rsSQLName <> "") And (mstrOfflineTablesPathName <> "") Then
            'Setup full qualified path name for each SQL connection.
            rsFQFileName = mstrOfflineTablesPathName & rsSQLName
        End If
        Do While True
            If mDBEngine.OpenResultSet(rsCmd, rsFQFileName) Then
                'Open ResultSet successful.
                SQLOpenResultSet = True
                ' If persisting fails, only ErrorMsg is set. The function still returns True.
                If (rsFQFileName <> "") Then
                    'Open DB file for save successful.
                    If (mDBEngine.PersistResultSet(rsFQFileName) = False) Then
                        'Failed to save DB file, so warn the operator.
                        msErrorMsg = "Unable to persist " & rsSQLName & " for Offline mode."
                    End If
                End If
                Exit Do
            End If
            ' Retries only after a network failure while connected, and stops once
            ' RetryBrokenConnection gives up.
            If mDBEngine.WorkDisconnected Then
                Exit Do
            ElseIf (mDBEngine.NetworkFailure = False) Then
                Exit Do
            End If
            'Retry SQL connection up to 2 minutes (120 seconds). Returns True if successful.
            If (mDBEngine.RetryBrokenConnection(2) = False) Then Exit Do
        Loop
    End Function

    ''' <summary>
    ''' Rebuilds maPriceBook from active POS items in item id order. It has no local error handler,
    ''' so errors reach the caller's handler.
    ''' </summary>
    Private Function LoadItemMasterPrices() As Boolean

        ' This function changed for CR299 20/02/2001
        ' Sets the Item Master Prices first so presence of a
        ' Price List does not replac the Item Master Price

        Dim intItemIdx As Integer
        Dim sCmd As New StringBuilder()

        With mDBEngine

            sCmd.AppendLine(" SELECT   Item_strItemId, Item_curRetailPrice ")
            sCmd.AppendLine(" FROM     tblItem ")
            ' Item type is not filtered here, so items of type 'C' get a retail price but never a
            ' price list or promotion.
            sCmd.AppendLine(" WHERE    Item_strStatus = 'A' AND (ISNULL(Item_strAllowPOSSales,'Y') = 'Y') ")
            sCmd.AppendLine(" ORDER BY Item_strItemId ")
            If SQLOpenResultSet(sCmd.ToString(), "PriceBookItemMasterPrices") = False Then
                msErrorMsg = "Unable to read tblItem - see CalrevelDBEngine Log."
                LoadItemMasterPrices = False
            Else
                intItemIdx = -1

                ' The array grows in steps of 100 and is trimmed afterwards. With no rows it keeps
                ' 101 blank slots.
                ReDim maPriceBook(100)

                While (.ResultsMoveNextRow())
                    intItemIdx += 1
                    If intItemIdx > UBound(maPriceBook) Then ReDim Preserve maPriceBook(intItemIdx + 100)
                    maPriceBook(intItemIdx).strItemId = .ResultsValueNoNull("Item_strItemId")
                    maPriceBook(intItemIdx).curPriceRetail = .ResultsValueNoNull("Item_curRetailPrice")
                End While

                'Get rid of excess allocated ReDims NOT used.
                If intItemIdx > -1 Then ReDim Preserve maPriceBook(intItemIdx)
                .ResultsClear()
                LoadItemMasterPrices = True
            End If
        End With
    End Function

    Private Function LoadPromoList() As Boolean
        '
        '
        'Variable declaration

        Dim strItemId As String
        Dim dtmStartTimePromo As Date, dtmEndTimePromo As Date
        Dim lngPromoStartTime As Int32, lngPromoEndTime As Int32, dtmPriceRefreshTime As Date
        Dim clsPromotion As Promotion, clsNewPromotion As Promotion
        Dim lngItemsIDX As Integer = -1, iOption As Integer

        'Subroutines/Functions Used:
        On Error GoTo ErrorCheck

        'Local Variable List
        'iOption -

        Dim blnLoadPromoListOK As Boolean
        Dim ItemIdx As Integer
        Dim sCmd As String
        Dim iHours As Int32, iMins As Int32


        Dim dtmRefresh As Date

        ItemIdx = LBound(maPriceBook)

        blnLoadPromoListOK = False

        With mDBEngine

            Dim sql As New StringBuilder()
            sql.AppendLine("DECLARE @date DATETIME")
            sql.AppendFormat("SET @date = CAST(FLOOR(CAST(CAST({0} AS DATETIME) AS FLOAT)) AS DATETIME)", GetSQLDateString()).AppendLine()

            'Construct SQL command for times and/or dates in schedule
            'iOption = 0 : select promotions without specified item
            'iOption = 1 : select promotions with specified item as well as promotions without specified item
            '              but NOT already in iOption = 0 records
            For iOption = 0 To 1

                ' The first pass selects promotions naming the item directly. The second selects
                ' class promotions with no item, added to the same result.
                sql.AppendLine("SELECT I.Item_strItemId, PD.PromotionH_strCode,")
                sql.AppendLine("    PromotionH_dtmEffectiveFrom, PromotionH_dtmEffectiveTo, PromotionH_intStartTime, PromotionH_intEndTime,")
                sql.AppendLine("    PromotionD_curPrice, PromotionD_curDiscount, PromotionD_curPriceOff, PromotionD_strRptCode,")
                sql.AppendLine("    PromotionD_strStdDiscAllowed, PromotionH_strManualApplyOnly")
                sql.AppendLine("FROM tblPromotionHeader PH")
                sql.AppendLine("    INNER JOIN tblPromotionDetails PD ON PH.PromotionH_strCode = PD.PromotionH_strCode")

                If iOption = 0 Then
                    'Only promotions with specified item
                    sql.AppendLine("    INNER JOIN tblItem I ON PD.Item_strItemId = I.Item_strItemId")
                Else
                    'Promotions WITHOUT specified item
                    sql.AppendLine("    INNER JOIN tblItem_Class IC ON PD.Class_strCode = IC.Class_strCode")
                    sql.AppendLine("    INNER JOIN tblItem I ON IC.Class_strCode = I.Class_strCode")
                End If
                'Linked to Cinema ? Only extract those Promotions which are linked to the Cinema as well
                If Not String.IsNullOrEmpty(mstrCinemaOperator) Then
                    sql.AppendFormat("    INNER JOIN tblPromotionLink PL ON PH.PromotionH_strCode = PL.PromotionH_strCode AND PL.CinOperator_strCode = {0}", DCEngine.SQLServerStr(mstrCinemaOperator)).AppendLine()
                End If
                sql.AppendLine("WHERE (PromotionH_strStatus = 'A')")
                sql.AppendLine("    AND (ISNULL(PromotionH_strPromoType, 'S') = 'S')")
                sql.AppendLine("    AND (ISNULL(PromotionH_strRequiresPromCode, 'N') <> 'Y')")
                ' Check date range and/or manual apply only
                ' A promotion is valid if it applies for a date range and/or is manual apply only
                sql.AppendLine("    AND (((CAST(FLOOR(CAST(PromotionH_dtmEffectiveFrom AS FLOAT)) AS DATETIME) <= @date)")
                sql.AppendLine("          AND (DATEADD(DAY, 1, CAST(FLOOR(CAST(PromotionH_dtmEffectiveTo AS FLOAT)) AS DATETIME)) > @date))")
                sql.AppendLine("        OR (ISNULL(PromotionH_strManualApplyOnly, 'N') = 'Y'))")
                sql.AppendLine("    AND (PromotionD_strStatus = 'A')")

                If iOption = 1 Then
                    'Promotions WITHOUT specified item (but NOT already in iOption = 0 records)
                    sql.AppendLine("    AND (PD.Item_strItemId IS NULL)")
                End If


                sql.AppendLine("    AND (Item_strStatus = 'A') AND (ISNULL(Item_strAllowPOSSales,'Y') = 'Y') ")
                sql.AppendLine("    AND (Item_strItemType <> 'C')")

                'Check day of week
                Select Case SiteNow().DayOfWeek
                    Case DayOfWeek.Sunday
                        sql.AppendLine("    AND (PromotionH_strSunday = 'Y')")
                    Case DayOfWeek.Monday
                        sql.AppendLine("    AND (PromotionH_strMonday = 'Y')")
                    Case DayOfWeek.Tuesday
                        sql.AppendLine("    AND (PromotionH_strTuesday = 'Y')")
                    Case DayOfWeek.Wednesday
                        sql.AppendLine("    AND (PromotionH_strWednesday= 'Y')")
                    Case DayOfWeek.Thursday
                        sql.AppendLine("    AND (PromotionH_strThursday = 'Y')")
                    Case DayOfWeek.Friday
                        sql.AppendLine("    AND (PromotionH_strFriday = 'Y')")
                    Case DayOfWeek.Saturday
                        sql.AppendLine("    AND (PromotionH_strSaturday = 'Y')")
                End Select

                If iOption = 0 Then
                    sql.Append("UNION ")
                End If

            Next iOption

            ' This ORDER BY sorts the combined result of the union.
            sql.AppendLine("ORDER BY Item_strItemId, PromotionH_intStartTime, PromotionD_curPrice DESC")

            sCmd = sql.ToString()

            If SQLOpenResultSet(sCmd, "PriceBookPromoList") = False Then
                msErrorMsg = "Unable to read Promotion table(s) - see CalrevelDBEngine Log."
                Exit Function
            End If

            sql = Nothing

            dtmRefresh = SiteNow()
            ' Scheduled promotion minutes are added to today's midnight.
            dtmPriceRefreshTime = dtmRefresh.Date

            'Retrieve Prices/Discounts Codes

            While .ResultsMoveNextRow

                strItemId = .ResultsValueNoNull("Item_strItemId")

                ' Same forward pass as in LoadPriceList. It relies on both the array and the UNION
                ' result being sorted by item id.
                For ItemIdx = ItemIdx To UBound(maPriceBook)
                    If (strItemId = maPriceBook(ItemIdx).strItemId) Then Exit For
                Next ItemIdx

                If (ItemIdx <= UBound(maPriceBook)) Then

                    lngItemsIDX = ItemIdx

                    'Note: Manual applied promotions ignore schedules
                    If CStr(.ResultsValueNoNull("PromotionH_strManualApplyOnly", "N")) = "Y" Then
                        ' Manual-apply promotions are added whatever their schedule. They are
                        ' flagged as group sales, so the best price ignores them.
                        clsNewPromotion = New Promotion
                        clsNewPromotion.PromoPrice = .ResultsValueNoNull("PromotionD_curPrice")
                        clsNewPromotion.PromoCode = .ResultsValueNoNull("PromotionH_strCode")
                        clsNewPromotion.PromoDiscountPerc = .ResultsValueNoNull("PromotionD_curDiscount")
                        clsNewPromotion.PromoPriceOff = .ResultsValueNoNull("PromotionD_curPriceOff")
                        clsNewPromotion.PromoDiscountReportCode = .ResultsValueNoNull("PromotionD_strRptCode")
                        clsNewPromotion.IsPromoDiscountAllowed = UCase(.ResultsValueNoNull("PromotionD_strStdDiscAllowed")) = "Y"
                        clsNewPromotion.IsGroupSalesPromo = True ' Grp Sales
                        maPriceBook(lngItemsIDX).Promotions.Add(clsNewPromotion)
                    Else
                        lngPromoStartTime = Convert.ToInt32(.ResultsValueNoNull("PromotionH_intStartTime"))
                        lngPromoEndTime = Convert.ToInt32(.ResultsValueNoNull("PromotionH_intEndTime"))
                        ' 0 to 0 means the whole day, from 00:00 to 24:00.
                        If lngPromoStartTime = 0 AndAlso lngPromoEndTime = 0 Then
                            lngPromoStartTime = 0
                            lngPromoEndTime = 24 * 60
                        Else
                            'Start time needs adjusted for starting hour greater than 24 (19 Sep 2001)
                            iHours = Math.DivRem(lngPromoStartTime, 100, iMins)
                            ' HHmm becomes minutes past midnight. For example 1430 gives 870 and
                            ' 2630 gives 1590, which is 02:30 the next day.
                            If iHours < 0 Then
                                iHours += 24
                            End If
                            lngPromoStartTime = iHours * 60 + iMins
                            'End time needs adjusted for time that occurs on next day (ie. greater than 24 hours) (19 Sep 2001)
                            iHours = Math.DivRem(lngPromoEndTime, 100, iMins)
                            If iHours < 0 Then
                                iHours += 24
                            End If
                            lngPromoEndTime = iHours * 60 + iMins
                        End If

                        dtmStartTimePromo = dtmPriceRefreshTime.AddMinutes(lngPromoStartTime)
                        dtmEndTimePromo = dtmPriceRefreshTime.AddMinutes(lngPromoEndTime)

                        ' Check for wraparound promo
                        If (dtmEndTimePromo < dtmStartTimePromo) Then
                            ' A window that wraps past midnight, such as 2200 to 0200, ends the
                            ' next day.
                            dtmEndTimePromo = dtmEndTimePromo.AddDays(1)
                        End If

                        'Check if next price refresh time due to begin new promo times soon.
                        'Test in order of most likely occurrence.

                        If (dtmStartTimePromo > SiteNow() AndAlso dtmStartTimePromo.Date = dtmRefresh.Date AndAlso CInt(dtmStartTimePromo.ToString("HHmm")) < CInt(mstrNextRefreshTime)) Then
                            ' Candidates are compared by clock time (HHmm) only, against the
                            ' smallest value found so far. Only times later today count: a time
                            ' of tomorrow would read as one that has passed.
                            mstrNextRefreshTime = Format(CInt(dtmStartTimePromo.ToString("HHmm")), "0000")
                        End If
                        If (dtmEndTimePromo > SiteNow() AndAlso dtmEndTimePromo.Date = dtmRefresh.Date AndAlso CInt(dtmEndTimePromo.ToString("HHmm")) < CInt(mstrNextRefreshTime)) Then
                            mstrNextRefreshTime = Format(CInt(dtmEndTimePromo.ToString("HHmm")), "0000")
                        End If

                        ' Rows outside their window are skipped only after the two refresh checks
                        ' above, so a promotion that has not yet started still sets the next
                        ' refresh time. The end time is exclusive here, while the price list end
                        ' time is inclusive. Equal start and end means the promotion is always
                        ' active.
                        If (dtmStartTimePromo <= dtmRefresh AndAlso dtmEndTimePromo > dtmRefresh) OrElse (dtmStartTimePromo = dtmEndTimePromo) Then
                        Else
                            Continue While
                        End If

                        ' Each item keeps only one scheduled promotion. The first one that is not
                        ' a group sales promotion is reused and overwritten, so the last active
                        ' row in sort order wins: the latest start time, then the lowest price.
                        clsNewPromotion = Nothing
                        For Each clsPromotion In maPriceBook(ItemIdx).Promotions
                            If Not clsPromotion.IsGroupSalesPromo Then
                                clsNewPromotion = clsPromotion
                                Exit For
                            End If
                        Next
                        If clsNewPromotion Is Nothing Then
                            clsNewPromotion = New Promotion
                            maPriceBook(ItemIdx).Promotions.Add(clsNewPromotion)
                        End If
                        clsNewPromotion.PromoPrice = .ResultsValueNoNull("PromotionD_curPrice")
                        clsNewPromotion.PromoCode = .ResultsValueNoNull("PromotionH_strCode")
                        clsNewPromotion.PromoDiscountPerc = .ResultsValueNoNull("PromotionD_curDiscount")
                        clsNewPromotion.PromoPriceOff = .ResultsValueNoNull("PromotionD_curPriceOff")
                        clsNewPromotion.PromoDiscountReportCode = .ResultsValueNoNull("PromotionD_strRptCode")
                        clsNewPromotion.IsPromoDiscountAllowed = UCase(.ResultsValueNoNull("PromotionD_strStdDiscAllowed")) = "Y"
                        clsNewPromotion.IsGroupSalesPromo = False
                    End If
                End If
            End While

            .ResultsClear()
        End With

        Return True
ErrorCheck:
        msErrorMsg = "The following error occurred in PriceBook.LoadPriceList: " & Err.Number & " " & Err.Description
    End Function


    'This mod does the actual calculation of the best price and sets
    'mcurPBAndPOSDiscountAmt
    Private Function CalculateBestPrice() As Decimal
        Dim blnPromoDiscountAllowed As Boolean
        Dim dblPromoPrice As Double
        Dim clsPromotion As Promotion
        Dim blnAllowStandardDiscount As Boolean

        On Error GoTo ErrorCheck

        'Set default return values
        maPriceBook(mlngPBIndex).blnBestPriceIsList = False
        maPriceBook(mlngPBIndex).blnBestPriceIsPromo = False
        blnAllowStandardDiscount = True
        mcurPBAndPOSDiscountAmt = 0

        'Initialise best price as full price or retail price
        dblPromoPrice = maPriceBook(mlngPBIndex).curPriceRetail
        ' The base price is the price list price when one was loaded, otherwise retail. A list
        ' price of 0 is used.
        If maPriceBook(mlngPBIndex).curPriceListPrice >= 0 Then
            dblPromoPrice = maPriceBook(mlngPBIndex).curPriceListPrice
            maPriceBook(mlngPBIndex).blnBestPriceIsList = True
        End If

        Dim curBestPromoPrice As Double = 0
        If maPriceBook(mlngPBIndex).Promotions.Count > 0 Then
            For Each clsPromotion In maPriceBook(mlngPBIndex).Promotions
                If Not clsPromotion.IsGroupSalesPromo Then
                    ' Only the first promotion that is not a group sales promotion counts. A fixed
                    ' price is tried first, then price-off, then percentage. A fixed price of 0
                    ' lets the other two be tried in turn.
                    If (clsPromotion.PromoPrice >= 0) Then
                        curBestPromoPrice = clsPromotion.PromoPrice
                    End If
                    If (curBestPromoPrice = 0 AndAlso clsPromotion.PromoPriceOff > 0) Then
                        curBestPromoPrice = dblPromoPrice - clsPromotion.PromoPriceOff
                    End If
                    If (curBestPromoPrice = 0 AndAlso clsPromotion.PromoDiscountPerc > 0) Then
                        'Issue 1210 - line changed to set the mcurPBAndPOSDiscountAmt value to the PromotionD_curDiscount in tblPromotionDetails
                        mcurPBAndPOSDiscountAmt = gcRound(dblPromoPrice * (clsPromotion.PromoDiscountPerc / 100))

                        ' Example: base 5.00 at 10% gives a discount of gcRound(0.50) = 0.50 and a
                        ' price of 4.50, and that discount is recorded in mcurPBAndPOSDiscountAmt.
                        curBestPromoPrice = dblPromoPrice - mcurPBAndPOSDiscountAmt
                    End If
                    'Remember if Standard Discount is allowed or not
                    blnPromoDiscountAllowed = clsPromotion.IsPromoDiscountAllowed
                    Exit For
                End If

            Next
            ' A negative result means the price-off exceeded the base price, and the promotion is
            ' then ignored, as are group sales promotions when the item has no other. Otherwise the
            ' promotion replaces the list or retail price and decides whether the standard POS
            ' discount may still apply.
            If curBestPromoPrice >= 0 AndAlso Not clsPromotion.IsGroupSalesPromo Then
                dblPromoPrice = curBestPromoPrice
                'Remember if Standard Discount is allowed or not
                blnAllowStandardDiscount = blnPromoDiscountAllowed
                maPriceBook(mlngPBIndex).blnBestPriceIsPromo = True
                maPriceBook(mlngPBIndex).blnBestPriceIsList = False
            End If

        End If

        'Check for POS additional value adjustment (10 Jun 2005)
        If (POSAdditionalValue <> 0) Then
            ' The additional value is added before the POS percentage, so the percentage also
            ' applies to it.
            dblPromoPrice += POSAdditionalValue
        End If

        'Check for POS Standard Discount % and if Promotion Price allows it
        If mcurPOSDiscountPerc > 0 And blnAllowStandardDiscount Then
            'Issue 1210 - line added to add POS % discount to mcurPBAndPOSDiscountAmt
            mcurPBAndPOSDiscountAmt += dblPromoPrice * (mcurPOSDiscountPerc / 100)
            ' Example: 4.50 with a 10% POS discount adds 0.45 to the discount amount, for 0.95 in
            ' total, and leaves 4.05. This part is not rounded.
            dblPromoPrice -= dblPromoPrice * (mcurPOSDiscountPerc / 100)
        End If

        CalculateBestPrice = dblPromoPrice
        'Reset values for next call to GetBestItemPrice
        POSAdditionalValue = 0
        ' POSAdditionalValue and POSDiscountPerc apply to one calculation only. Callers must set
        ' them again before each GetBestItemPrice or PBAndPOSSaleAmt call.
        mcurPOSDiscountPerc = 0
        Exit Function
ErrorCheck:
        msErrorMsg = "The following error occurred in PriceBook.LoadPriceList: " & Err.Number & " " & Err.Description
    End Function

    'Returns the retail price, or the price list price if there is one
    Private Function CalculateRetailPrice() As Decimal
        Dim dblPromoPrice As Double

        On Error GoTo ErrorCheck

        'Initialise best price as full price obr retail price
        dblPromoPrice = maPriceBook(mlngPBIndex).curPriceRetail
        If maPriceBook(mlngPBIndex).curPriceListPrice >= 0 Then
            dblPromoPrice = maPriceBook(mlngPBIndex).curPriceListPrice
        End If
        Return dblPromoPrice
ErrorCheck:
        msErrorMsg = "The following error occurred in PriceBook.LoadPriceList: " & Err.Number & " " & Err.Description
    End Function

    Private Function LoadSystemSettings() As Boolean
        ' A missing setting keeps its previous value. mintStartTimeOfDay starts at 0, which is
        ' midnight.
        Dim sCmd = "SELECT Configure_strName, Configure_strValue FROM tblConfigure WHERE Configure_strName IN ('StartTimeOfDay', 'PriceBookToUse')"
        Dim key As String, value As String
        Try
            If SQLOpenResultSet(sCmd, "PriceBookSettings") = False Then
                msErrorMsg = "Unable to read tblConfigure - see CalrevelDBEngine Log."
                ' Leaving the Try without a Return gives the default result, False.
                Exit Try
            End If

            While mDBEngine.ResultsMoveNextRow
                key = mDBEngine.ResultsValueNoNull("Configure_strName")
                value = mDBEngine.ResultsValueNoNull("Configure_strValue")
                If key.Equals("StartTimeOfDay", StringComparison.OrdinalIgnoreCase) Then
                    ' Only the hour is kept. "06:30" gives 6. The text is converted to a Date, so
                    ' its format must be readable in the current culture.
                    mintStartTimeOfDay = CType(value, Date).TimeOfDay.Hours
                ElseIf key.Equals("PriceBookToUse", StringComparison.OrdinalIgnoreCase) Then
                    ' Any other value keeps the default ordering by start time.
                    m_UseMostRecentStartDate = value.Equals("Most Recent Start Date", StringComparison.OrdinalIgnoreCase)
                End If
            End While
            mDBEngine.ResultsClear()


            Return True
        Catch ex As Exception
            msErrorMsg = "The following error occurred in PriceBook.LoadSystemSettings: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Site clock: the machine clock plus PosClockOffset seconds, converted to TimeZone when one is
    ''' set.
    ''' </summary>
    Private Function SiteNow() As DateTime
        Dim datePosNow As DateTime, dateUTC As DateTime
        If TimeZone Is Nothing Then
            ' Without a TimeZone the local machine time is used.
            datePosNow = DateAdd(DateInterval.Second, PosClockOffset, Now)
        Else
            dateUTC = DateAdd(DateInterval.Second, PosClockOffset, Date.UtcNow)
            datePosNow = TimeZoneInfo.ConvertTimeFromUtc(dateUTC, Me.TimeZone)
        End If
        Return datePosNow
    End Function

    Private Function GetSQLDateString() As String
        If TimeZone Is Nothing Then
            ' Without a TimeZone the query uses the database server clock, and PosClockOffset is
            ' not applied to it.
            Return "GETDATE() "
        Else
            ' The quoted separators keep "-" and ":" whatever the current culture's separators
            ' are.
            Return "'" & SiteNow().ToString("yyyy'-'MM'-'dd HH':'mm':'ss.fff") & "'"
        End If
    End Function


    Public ReadOnly Property ErrorMsg() As String
        Get
            ErrorMsg = msErrorMsg
        End Get
    End Property

    Public ReadOnly Property NextRefreshTime() As Date
        Get
            NextRefreshTime = mdtmNextRefreshTime
        End Get
    End Property

    Default Public ReadOnly Property PromoRptCode(ByVal lIndex As Integer) As String
        Get
            Dim sReturn As String = ""
            For Each clsPromotion As Promotion In maPriceBook(lIndex).Promotions
                If Not clsPromotion.IsGroupSalesPromo Then
                    sReturn = clsPromotion.PromoDiscountReportCode
                    Exit For
                End If
            Next
            PromoRptCode = sReturn
        End Get
    End Property

    ''' <summary>
    ''' lIndex is ignored. This returns the discount from the most recent CalculateBestPrice,
    ''' whichever item that was.
    ''' </summary>
    Public ReadOnly Property PBAndPOSDiscountAmt(ByVal lIndex As Integer) As Decimal
        Get
            PBAndPOSDiscountAmt = mcurPBAndPOSDiscountAmt
        End Get
    End Property


    Public ReadOnly Property PriceListUsed(ByVal lIndex As Integer) As Boolean
        Get
            PriceListUsed = maPriceBook(lIndex).blnBestPriceIsList
        End Get
    End Property

    Public ReadOnly Property PromoUsed(ByVal lIndex As Integer) As Boolean
        Get
            PromoUsed = maPriceBook(lIndex).blnBestPriceIsPromo
        End Get
    End Property

    Public ReadOnly Property FullPrice(ByVal lIndex As Integer) As Decimal
        Get
            FullPrice = maPriceBook(lIndex).curPriceRetail
            ' Only a list price above 0 is used here. CalculateRetailPrice also accepts 0, so a
            ' zero list price reports the retail price here.
            If maPriceBook(lIndex).curPriceListPrice > 0 Then FullPrice = maPriceBook(lIndex).curPriceListPrice
        End Get
    End Property

    Public ReadOnly Property PriceListCode(ByVal lIndex As Integer) As String
        Get
            PriceListCode = ""
            ' The flags are set by the last CalculateBestPrice for this index, so a best price
            ' must be calculated first.
            If maPriceBook(lIndex).blnBestPriceIsList Then
                PriceListCode = maPriceBook(lIndex).strPriceListCode
            End If
        End Get
    End Property

    Public ReadOnly Property PromoCode(ByVal lIndex As Integer) As String
        Get
            PromoCode = ""
            If maPriceBook(lIndex).blnBestPriceIsPromo Then
                For Each clsPromotion As Promotion In maPriceBook(lIndex).Promotions
                    If Not clsPromotion.IsGroupSalesPromo Then
                        Return clsPromotion.PromoCode

                    End If

                Next
            End If
        End Get
    End Property

    Public ReadOnly Property PromoDiscount(ByVal lIndex As Integer) As Decimal
        Get
            ' The promotion's discount (PromotionD_curDiscount). Returns 0 when the item has no
            ' promotion other than group sales promotions.
            For Each clsPromotion As Promotion In maPriceBook(lIndex).Promotions
                If Not clsPromotion.IsGroupSalesPromo Then
                    Return clsPromotion.PromoDiscountPerc

                End If
            Next
        End Get
    End Property

    Public ReadOnly Property PBAndPOSSaleAmt(ByVal lIndex As Integer) As Decimal
        Get
            PBAndPOSSaleAmt = 0
            If lIndex >= 0 Then
                ' This moves the shared item cursor and consumes the one-shot POS values, the same
                ' as GetBestItemPrice.
                mlngPBIndex = lIndex
                PBAndPOSSaleAmt = CalculateBestPrice()
            End If
        End Get
    End Property

    'Sets the Database Engine
    Public WriteOnly Property CalrevelDBEngine() As DCEngine
        Set(ByVal value As DCEngine)
            mDBEngine = value
        End Set
    End Property

    'Sets the Offline tables Path Name
    Public WriteOnly Property OfflineTablesPathName() As String
        Set(ByVal value As String)
            'Purpose: Local DB files path name
            mstrOfflineTablesPathName = value
        End Set
    End Property

    'Sets the Cinema Operator
    Public WriteOnly Property CinemaOperator() As String
        Set(ByVal value As String)
            mstrCinemaOperator = value
        End Set
    End Property


    'Set mcurPOSDiscountPerc Variable

    Public WriteOnly Property POSDiscountPerc() As Decimal
        Set(ByVal value As Decimal)
            mcurPOSDiscountPerc = value
        End Set
    End Property

    ''' <summary>
    ''' This is added to the next best price only and then cleared.
    ''' </summary>
    Public Property POSAdditionalValue As Decimal

    Public Property PosClockOffset As Integer

    Public Property TimeZone As TimeZoneInfo
End Class
