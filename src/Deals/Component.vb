' Builds promotion components from data-reader rows and turns a component's discount rule into a
' discounted price. The base constructor reads the promotion type and value columns that every
' component shares. ConcessionComponent adds the key and the item, class or discount code that the
' component matches. GetDiscountedValue is the single pricing entry point, and ComponentCollection
' exposes a fixed set of components read-only.
Imports System.Math
Imports Calrevel.Data

Namespace Deals

    <Serializable()> _
    Public MustInherit Class Component

        ''' <summary>
        ''' Every concrete component runs this constructor. It reads only promotion columns, so a
        ''' derived constructor must set Key itself. The priceBook argument may be Nothing; it only
        ''' matters for promotion type 7.
        ''' </summary>
        Friend Sub New(ByVal reader As Data.IDCDataReader, ByVal priceBook As clsPriceBook)
            'Get report code
            Me.m_ReportCode = reader.GetString("Promotion_strRptCode")

            'Assign the instance properties of the base component.
            'promoType - 1=A fixed price specified by discount type; 
            '2=fixed value off; 3=Fixed percent off; 
            '4=Fixed value of price in up-charged price scheme; 
            '5=Fixed percent of price in up-charge price scheme; 
            '7=MBM - concessions - buy a combo meal and get a free concession.
            Dim promoType As Integer = Convert.ToInt32(reader.GetString("Promotion_strPromoType"))
            ' Types 4 and 5 read no value, so DiscountValue stays zero and GetDiscountedValue
            ' returns the sale price unchanged for them. Any code outside these cases gets
            ' DeductionType.None.
            Select Case promoType
                Case 1
                    Me.m_DiscountType = DeductionType.FixedValue
                    Me.m_DiscountValue = reader.GetDecimal("Promotion_curPrice")
                Case 2
                    Me.m_DiscountType = DeductionType.FixedValueOff
                    Me.m_DiscountValue = reader.GetDecimal("Promotion_curPriceOff")
                Case 3
                    Me.m_DiscountType = DeductionType.FixedPercentOff
                    Me.m_DiscountValue = reader.GetDecimal("Promotion_curDiscount")
                Case 4
                    Me.m_DiscountType = DeductionType.VariableValueOff
                Case 5
                    Me.m_DiscountType = DeductionType.VariablePercentOff
                    'case 6 indicates a free concession. 
                Case 7
                    ' Type 7 is priced as a value off. It starts from the row item's retail price,
                    ' which is replaced by the price book's best price for DiscountItemId when one
                    ' is found. Example: a discount value of 3.50 on a sale price of 5.00 gives
                    ' 1.50.
                    Me.m_DiscountType = DeductionType.FixedValueOff
                    Me.m_DiscountValue = reader.GetDecimal("Item_curRetailPrice")
                    'Get promo item
                    If priceBook IsNot Nothing Then
                        Dim itemKey As String = reader.GetString("DiscountItemId")
                        Dim itemPrice As Decimal
                        ' GetBestItemPrice reports success through its return value; on False the
                        ' retail price read above is kept.
                        If priceBook.GetBestItemPrice(itemPrice, priceBook.GetItemIndex(itemKey), itemKey) Then
                            Me.m_DiscountValue = itemPrice
                        End If
                    End If
                Case Else
                    Me.m_DiscountType = DeductionType.None
            End Select

            ' These are inverted extremes, with the minimum above the maximum, so a running Min or
            ' Max against any real savings figure replaces them.
            Me.MinimumSavings = Integer.MaxValue
            Me.MaximumSavings = Integer.MinValue
        End Sub

        Public Property Key() As Integer
            Get
                Return Me.m_Key
            End Get
            Protected Set(ByVal value As Integer)
                Me.m_Key = value
            End Set
        End Property

        Public ReadOnly Property DiscountType() As DeductionType
            Get
                Return Me.m_DiscountType
            End Get
        End Property

        Public Property MinimumSavings() As Decimal
        Public Property MaximumSavings() As Decimal

        ''' <summary>
        ''' For a value off, the result is never below zero. FixedValue returns the stored price
        ''' whatever the sale price is. The percentage is clamped to 0-100, and the result is
        ''' rounded to currencyScale decimals with midpoints away from zero. Example: 2.50 at 15%
        ''' gives 2.125, which rounds to 2.13 at scale 2; a stored 120 is treated as 100 and gives
        ''' 0.
        ''' </summary>
        Public Function GetDiscountedValue(ByVal salePrice As Decimal, ByVal currencyScale As Integer) As Decimal
            Select Case Me.m_DiscountType
                Case DeductionType.FixedValue
                    Return Me.m_DiscountValue
                Case DeductionType.FixedValueOff
                    Return Math.Max(CDec(0), salePrice - m_DiscountValue)
                Case DeductionType.FixedPercentOff
                    Dim multiplier = CDec(1) - (Math.Max(CDec(0), Math.Min(CDec(100), Me.m_DiscountValue)) / CDec(100))
                    Return Math.Round(salePrice * multiplier, currencyScale, MidpointRounding.AwayFromZero)
                Case Else
                    Return salePrice
            End Select
        End Function

        ''' <summary>
        ''' Holds the raw stored figure: a price, an amount off or a percentage, depending on
        ''' DiscountType. It is zero for types that read no value.
        ''' </summary>
        Friend ReadOnly Property DiscountValue() As Decimal
            Get
                Return Me.m_DiscountValue
            End Get
        End Property

        Friend ReadOnly Property ReportCode() As String
            Get
                Return Me.m_ReportCode
            End Get
        End Property

        Private m_Key As Integer
        Private m_DiscountType As DeductionType
        Private m_DiscountValue As Decimal
        Private m_ReportCode As String
    End Class

    ''' <summary>
    ''' Wraps the given list without copying it, so later changes to that list stay visible through
    ''' the collection.
    ''' </summary>
    <Serializable()> _
    Public Class ComponentCollection
        Inherits ObjectModel.ReadOnlyCollection(Of Component)

        Friend Sub New(ByVal components As IList(Of Component))
            MyBase.New(components)
        End Sub
    End Class

    <Serializable()> _
    Public Class ConcessionComponent
        Inherits Component

        ''' <summary>
        ''' Resolves what the component matches in priority order: item id, then class code, then
        ''' the detail discount code. If the first two are empty and the discount code is empty or
        ''' -1, Code becomes Nothing and the component is marked as a class match. A different
        ''' discount code leaves Code set with both flags False.
        ''' </summary>
        Friend Sub New(ByVal reader As Data.IDCDataReader, ByVal priceBook As clsPriceBook)
            MyBase.New(reader, priceBook)

            Me.Key = reader.GetInt32("PromotionD_intID")
            Me.m_Code = reader.GetString("Item_strItemId")
            If Not String.IsNullOrEmpty(Me.m_Code) Then
                Me.m_IsConcession = True
            Else
                Me.m_Code = reader.GetString("Class_strCode")
                If Not String.IsNullOrEmpty(Me.m_Code) Then
                    Me.m_IsConcessionClass = True
                Else
                    Me.m_Code = reader.GetString("PromotionD_strItemDiscCode")
                    ' An empty value and the literal -1 are handled the same way here;
                    ' String.Compare returns 0 only on equality.
                    If String.IsNullOrEmpty(Me.m_Code) OrElse String.Compare(Me.m_Code, "-1") = 0 Then
                        Me.m_Code = Nothing
                        Me.m_IsConcessionClass = True
                    End If
                End If
            End If
        End Sub

        Public ReadOnly Property Code() As String
            Get
                Return Me.m_Code
            End Get
        End Property

        Public ReadOnly Property IsConcession() As Boolean
            Get
                Return Me.m_IsConcession
            End Get
        End Property

        Public ReadOnly Property IsConcessionClass() As Boolean
            Get
                Return Me.m_IsConcessionClass
            End Get
        End Property

        Private m_Code As String
        Private m_IsConcession As Boolean
        Private m_IsConcessionClass As Boolean
    End Class

End Namespace
