Imports System.Runtime.Serialization
Imports Calrevel.Data

Namespace Deals

    ''' <summary>
    ''' Contains information about a particular deal.
    ''' </summary>
    <Serializable()> _
    Public Class DealInfo

#Region "Member Variables"

        Private m_Owner As DealController
        Private m_Code As String
        Private m_Description As String
        Private m_ShortDescription As String
        Private m_EffectiveFrom As Date
        Private m_EffectiveTo As Date
        Private m_ValidTimes As TimeRangeCollection
        Private m_AllowConcessionsInPackages As Boolean
        Private m_AllowTicketsInPackages As Boolean
        Private m_LimitPerOrder As Integer
        Private m_RequireVoucher As Boolean
        Private m_RequireOnlineValidation As Boolean
        Private m_RequireUniqueBarcode As Boolean
        Private m_RequireUniqueBarcodePerOrder As Boolean
        Private m_BarcodeLength As Integer

        ''' <summary>
        ''' Never assigned in this class. The string field below holds the serial position instead.
        ''' </summary>
        <ObsoleteAttribute("Replaced with m_strBarcode Serial Position at Version 1")> _
        Private m_BarcodeSerialPosition As Integer
        ''' <summary>
        ''' This field may be absent from older serialized streams, and it then stays Nothing after
        ''' deserialization.
        ''' </summary>
        <OptionalFieldAttribute(VersionAdded:=1)> _
            Private m_strBarcodeSerialPosition As String
        Private m_ChecksumCode As String
        Private m_PaymentGroupCode As String
        Private m_Groups As GroupCollection
        Private m_VoucherSystem As String
        Private m_LoyaltyRecognitionCode As String

#End Region

#Region "Constructors"

        Friend Sub New(ByVal owner As DealController, ByVal reader As IDCDataReader, ByVal groups As IList(Of Group))
            m_Owner = owner
            m_Code = reader.GetString("PromotionH_strCode")
            m_Description = reader.GetString("PromotionH_strDescription")
            m_ShortDescription = reader.GetString("PromotionH_strShortDesc")
            ' The time of day is dropped, so the whole start day counts. A missing start means
            ' Date.MinValue.
            m_EffectiveFrom = reader.GetDateTime("PromotionH_dtmEffectiveFrom", Date.MinValue).Date
            ' The end becomes exclusive: an end on the 10th becomes midnight at the start of the
            ' 11th. The default is one day short of MaxValue so that AddDays(1) cannot overflow.
            m_EffectiveTo = reader.GetDateTime("PromotionH_dtmEffectiveTo", Date.MaxValue.AddDays(-1)).AddDays(1).Date
            ' Both flags are exclusions. Anything other than "Y", in any case, allows the items.
            m_AllowConcessionsInPackages = _
                Not reader.GetString("PromotionH_strExcludeItemsInPackages").ToUpperInvariant() = "Y"
            m_AllowTicketsInPackages = _
                Not reader.GetString("PromotionH_strExclTicketsInPackages").ToUpperInvariant() = "Y"
            m_LimitPerOrder = reader.GetInt32("PromotionH_intLimitPerOrder")
            m_LoyaltyRecognitionCode = reader.GetString("PromotionH_strLoyaltyRecogCode")

            ' Parse valid times.
            ' Trailing zeros are truncated by MSSQL so we should ensure we account for 4 digit long integers.
            Dim startTime, endTime As Integer
            ' Times are stored as HHMM. For example, 1430 gives 14 hours 30 minutes, which is 870
            ' minutes.
            startTime = reader.GetInt16("PromotionH_intStartTime")
            endTime = reader.GetInt16("PromotionH_intEndTime")

            ' Zero for both is treated as unset and becomes the whole day. A stored
            ' midnight-to-midnight range cannot be told apart from this.
            If (startTime = 0) AndAlso (endTime = 0) Then
                ' Times were not set in the database.
                endTime = TimeRange.MinutesPerDay
            Else
                Dim hours, minutes As Integer
                ' DivRem truncates toward zero, so a negative value gives negative hours and
                ' minutes. Hours wrap by 24 and minutes keep their sign. For example, -100 gives
                ' 23 hours, which is 1380 minutes.
                hours = Math.DivRem(startTime, 100, minutes)
                If hours < 0 Then hours += 24
                startTime = hours * TimeRange.MinutesPerHour + minutes
                hours = Math.DivRem(endTime, 100, minutes)
                If hours < 0 Then hours += 24
                endTime = hours * TimeRange.MinutesPerHour + minutes
            End If
            m_ValidTimes = New TimeRangeCollection()

            ' Relies on the seven day columns being adjacent, Sunday first, so that the DayOfWeek
            ' values 0 to 6 can be added to this ordinal. The query's column order must keep this.
            Dim sundayOrdinal As Integer = reader.GetOrdinal("PromotionH_strSunday")
            For day As DayOfWeek = DayOfWeek.Sunday To DayOfWeek.Saturday
                ' Every flagged day gets the same start and end times.
                If reader.GetString(sundayOrdinal + day).ToUpperInvariant() = "Y" Then
                    Dim timeRange As New TimeRange(day, startTime, endTime)
                    m_ValidTimes.Add(timeRange)
                End If
            Next
            If m_ValidTimes.Count = 0 Then
                ' This will occur with old data because database initializes those fields to null.
                Dim timeRange As New TimeRange(DayOfWeek.Sunday, 0, 0)
                m_ValidTimes.Add(timeRange)
            End If

            ' Only "V", in any case, requires a voucher. Otherwise VoucherSystem stays Nothing.
            m_RequireVoucher = reader.GetString("PromotionH_strExclusiveTo").ToUpperInvariant = "V"
            If m_RequireVoucher Then
                m_VoucherSystem = reader.GetString("VC_strVoucherControlId")
            End If
            m_RequireOnlineValidation = reader.GetString("PromotionH_strValidateOnline").ToUpperInvariant = "Y"
            m_RequireUniqueBarcode = reader.GetString("PromotionH_strCheckBCodeUnique").ToUpperInvariant = "Y"
            m_RequireUniqueBarcodePerOrder = reader.GetString("PromotionH_strBarcodeUniquePerOrder").ToUpperInvariant = "Y"
            m_BarcodeLength = reader.GetInt32("PromotionH_intBarcodeLength")
            m_strBarcodeSerialPosition = reader.GetString("PromotionH_strBarcodeSerialPosn")
            m_ChecksumCode = reader.GetString("PromotionH_strChecksumCode")
            m_PaymentGroupCode = reader.GetString("PayGrp_strCode")
            m_Groups = New GroupCollection(groups)
        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Gets the code identifying the deal within a business package.
        ''' </summary>        
        Public ReadOnly Property Code() As String
            Get
                Return m_Code
            End Get
        End Property

        ''' <summary>
        ''' Gets a full description identifying the deal.
        ''' </summary>        
        Public ReadOnly Property Description() As String
            Get
                Return m_Description
            End Get
        End Property

        ''' <summary>
        ''' Gets a short version representing the description of the deal.
        ''' </summary>        
        Public ReadOnly Property ShortDescription() As String
            Get
                Return m_ShortDescription
            End Get
        End Property

        ''' <summary>
        ''' Gets a value indicating whether concessions are allowed when the deal is used to
        ''' package hospitality items.
        ''' </summary>
        ''' <value>Boolean value indicating whether concessions are allowed to form a package</value>
        Public ReadOnly Property AllowConcessionsInPackages() As Boolean
            Get
                Return m_AllowConcessionsInPackages
            End Get
        End Property

        ''' <summary>
        ''' Gets a value returning a boolean field indicating if tickets are allowed in a package.
        ''' </summary>
        ''' <value>Boolean value indicating if tickets are allowed in a package.</value>
        Public ReadOnly Property AllowTicketsInPackages() As Boolean
            Get
                Return m_AllowTicketsInPackages
            End Get
        End Property

        ''' <summary>
        ''' Gets the maximum number of times a deal can be sold within a single transaction.
        ''' </summary>
        ''' <remarks>A value of <c>0</c> indicates no limit.</remarks>
        Public ReadOnly Property LimitPerOrder() As Integer
            Get
                Return m_LimitPerOrder
            End Get
        End Property

        ''' <summary>
        ''' Gets a value indicating whether a tickets barcode needs to be redeemed using a Voucher
        ''' system.
        ''' </summary>
        Public ReadOnly Property RequireVoucher() As Boolean
            Get
                Return m_RequireVoucher
            End Get
        End Property

        Public ReadOnly Property VoucherSystem() As String
            Get
                Return m_VoucherSystem
            End Get
        End Property

        ''' <summary>
        ''' Gets a value identifying whether the barcode requires manual entry validation, the value is
        ''' used to indicate that the tickets barcode is validated with a central system. 
        ''' </summary>
        Public ReadOnly Property RequireOnlineValidation() As Boolean
            Get
                Return m_RequireOnlineValidation
            End Get
        End Property

        ''' <summary>
        ''' Gets a value indicating whether a tickets barcode needs to be guaranteed unique.
        ''' </summary>
        Public ReadOnly Property RequireUniqueBarcode() As Boolean
            Get
                Return m_RequireUniqueBarcode
            End Get
        End Property

        ''' <summary>
        ''' Gets a value indicating whether a tickets barcode needs to be guaranteed unique within the bounds
        ''' of an individual transaction.
        ''' </summary>
        Public ReadOnly Property RequireUniqueBarcodePerOrder() As Boolean
            Get
                Return m_RequireUniqueBarcodePerOrder
            End Get
        End Property

        ''' <summary>
        ''' Gets the length of the tickets barcode.
        ''' </summary>
        Public ReadOnly Property BarcodeLength() As Integer
            Get
                Return m_BarcodeLength
            End Get
        End Property

        Public ReadOnly Property BarcodeSerialPosition As String
            Get
                Return m_strBarcodeSerialPosition
            End Get
        End Property

        ''' <summary>
        ''' Gets a value indicating whether the barcode requires a Check sum.
        ''' </summary>
        Public ReadOnly Property ChecksumCode() As String
            Get
                Return m_ChecksumCode
            End Get
        End Property

        Public ReadOnly Property PaymentGroupCode() As String
            Get
                Return m_PaymentGroupCode
            End Get
        End Property

        Public ReadOnly Property Groups() As GroupCollection
            Get
                Return m_Groups
            End Get
        End Property

        ''' <summary>
        ''' Gets the Loyalty API Recognition code used to identify the deal within the Loyalty API.
        ''' </summary>
        Public ReadOnly Property LoyaltyRecognitionCode() As String
            Get
                Return m_LoyaltyRecognitionCode
            End Get
        End Property

#End Region

#Region "Utility Methods"

        ''' <summary>
        ''' Determines whether the specified time falls within the time range for the deal.
        ''' </summary>
        ''' <param name="dateTime">The date and time to test.</param>
        ''' <returns>A boolean value indicating whether the specified <paramref name="dateTime"/> falls within this time range.</returns>
        Public Function VerifyTimeRange(ByVal dateTime As Date) As Boolean
            ' The start is inclusive and the end is exclusive, matching how the end date was
            ' pushed forward a day.
            If (dateTime < m_EffectiveFrom) OrElse (dateTime >= m_EffectiveTo) Then
                Return False
            End If
            ' Any one matching range is enough. If no range matches, the result is False.
            For Each valid As TimeRange In m_ValidTimes
                If valid.IsValid(dateTime) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns a string representation of the <see cref="DealInfo"/>
        ''' </summary>
        ''' <returns>Returns a string containing <see cref="Deal"/> description followed by corresponding <see cref="Deal"/> code.</returns>
        Public Overloads Overrides Function ToString() As String
            Return String.Format("Deal: {0} ({1})", m_Description, m_Code)
        End Function
#End Region

#Region "Internal Functions"

        ''' <summary>
        ''' Creates a new deal based on the information in this DealInfo object.
        ''' </summary>
        ''' <returns>A <see cref="Deal" /> object corresponding to the current <see cref="DealInfo"/> object.</returns>
        Friend Function CreateDeal(ByVal controller As DealController) As Deal
            Dim deal As Deal
            deal = New Deal(controller, Me)

            ' A minimum-spend group gets a single mandatory item. Any other group gets one item
            ' per available unit, and the first MinimumQuantityRequired of them are mandatory. For
            ' example, a minimum of 1 and a maximum of 3 gives mandatory, optional, optional. A
            ' group with a maximum of 0 and no minimum spend adds no items.
            For Each dealGroup As Group In Me.m_Groups
                If (dealGroup.MinimumValueRequired > 0) Then
                    deal.Items.Add(New Item(dealGroup, True))
                Else
                    For qty As Integer = 1 To dealGroup.MaximumQuantityAvailable
                        deal.Items.Add(New Item(dealGroup, (qty <= dealGroup.MinimumQuantityRequired)))
                    Next
                End If
            Next

            Return deal
        End Function

        ''' <summary>
        ''' Creates a new deal based on the information in this DealInfo object incorporating an item already sold.
        ''' </summary>
        ''' <returns>A <see cref="Deal" /> object corresponding to the current <see cref="DealInfo"/> object.</returns>
        Friend Function CreateDeal(ByVal controller As DealController, ByVal orderItem As OrderItem, ByVal allowReplacements As Boolean) As Deal

            If orderItem Is Nothing Then
                Throw New ArgumentNullException("orderItem")
            End If

            Dim deal As Deal = CreateDeal(controller)


            ' Initialize the deal with the new item.
            If Not deal.TryAddItem(orderItem, allowReplacements, Nothing) Then
                Return Nothing
            End If

            ' Fetch all OrderItems from the Point of Sale to check for any item hooks.
            Dim args As New GetOrderItemsEventArgs(deal.Code, orderItem, deal.AllowConcessionsInPackages, deal.AllowTicketsInPackages)
            ' Raised through the owner given at construction, not through the controller argument.
            ' Handlers fill args.Items.
            m_Owner.OnGetOrderItems(args)

            ' Add mandatory items.
            For n As Integer = 0 To args.Items.Count - 1
                Dim item As OrderItem = args.Items.Item(n)
                ' The first pass only tries items that are not yet in any deal. The results of
                ' TryAddItem are ignored.
                If item.Deal Is Nothing Then
                    deal.TryAddItem(item, allowReplacements, Nothing)
                End If
            Next

            ' If any group requires value and value purchased less than required value,
            ' perform a second pass adding items that match the mandatory group.
            If Not deal.ValueGroupsSelected OrElse (deal.MandatoryItemSelectedCount < deal.MandatoryItemCount) Then
                For i As Integer = 0 To args.Items.Count - 1
                    Dim item As OrderItem = args.Items.Item(i)

                    ' This pass only tries items that already belong to a deal.
                    If item.Deal IsNot Nothing Then
                        deal.TryAddItem(item, allowReplacements, Nothing)
                    End If
                Next
            End If

            ' The deal is returned even when value or mandatory groups are still unmet.
            Return deal

        End Function


#End Region

    End Class

End Namespace
