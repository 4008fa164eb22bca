''' <summary>
''' Plain data holders describe a promotion, its discounted items and its funding split, with no
''' logic; unset numbers stay 0 and unset object references stay Nothing.
''' </summary>
Public Class Promotion
    Property external_promotion_id As String
    Property promo_type As String
    ''' <summary>
    ''' Both discount fields are Integer, so fractional amounts cannot be stored.
    ''' </summary>
    Property promo_discount_value As Integer
    Property promo_discount_percentage As Integer
    Property discount_items As Discount_Items
    Property promotion_uuid As String
    Property promo_funding_splits As Promo_Funding_Splits
End Class

Public Class Discount_Items
    Property external_id As String
    Property discounted_quantity As Integer
End Class

Public Class Promo_Funding_Splits
    Property funding_source As String
    Property amount_paid As Unit_Price
End Class
