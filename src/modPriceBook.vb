' Declares serializable data holders for an item's pricing. The PriceBook structure carries
' retail, price-list and promotion values, plus flags for which price is best. Its Promotions
' collection holds Promotion records, each with its own prices, discounts, report codes and flags.
' None of these types has any logic.
Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel
Imports Calrevel.Common.FBPriceBook.Deals

Friend Module modPriceBook

  <Serializable()> _
  Public Structure PriceBook
    Public strItemId As String
    Public blnPriceList As Boolean
    Public blnPromotion As Boolean
    Public curPriceRetail As Decimal
    Public curPriceListPrice As Decimal
    Public strPriceListCode As String
    Public curPromoPrice As Decimal
    Public curPromoDiscountPerc As Decimal
    Public curPromoDiscountAmt As Decimal
    Public curPromoPriceOff As Decimal
    Public strPromoCode As String
    Public strPromoDiscountReportCode As String
    Public blnPromoDiscountAllowed As Boolean
    Public blnBestPriceIsList As Boolean
    Public blnBestPriceIsPromo As Boolean
    ''' <summary>
    ''' Because this is a reference-type field in a structure, copies of a PriceBook share the same
    ''' collection.
    ''' </summary>
    Public Promotions As PromotionCollection
  End Structure

End Module

<Serializable()> _
Friend Class Promotion

  Public Property ItemId As String
  Public Property PriceRetail As Decimal
  Public Property PromoPrice As Decimal
  Public Property PromoDiscountPerc As Decimal
  Public Property PromoDiscountAmt As Decimal
  Public Property PromoPriceOff As Decimal
  Public Property PromoCode As String
  Public Property PromoDiscountReportCode As String
  Public Property IsPromoDiscountAllowed As Boolean
  Public Property IsBestPriceIsPromo As Boolean
  Public Property IsGroupSalesPromo As Boolean

End Class

<Serializable()> _
Friend Class PromotionCollection
  Inherits Collection(Of Promotion)

End Class
