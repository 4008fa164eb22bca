''' <summary>
''' Gives fixed, non-contiguous codes to order, payment and delivery states, so numbers exchanged
''' with other code map onto these names.
''' </summary>
Public Enum NidinOrderStatusEnum
    ALL = 0
    UserCancel = 9
    Build = 10
    Accept = 11
    Cancel = 12
    Finish = 13
    Void = 14
End Enum
''' <summary>
''' The declaration order does not follow the numeric order, so comparisons should use the named
''' members.
''' </summary>
Public Enum NidinPaymentStatusEnum
    NotPaid = 11               '還沒付費
    Paid = 13                  '已付費
    Void = 22                  '作廢
    InPaid = 12                '已付定金/已部份付費
    InVoid = 21                '已付剩餘款項/已完成付費
End Enum
Public Enum NidinDeliveryTypeEnum
    Unknow = 0
    Pickup = 1
    InternalUse = 2
    Delivery = 3
    Takeaway = 4
    Bar = 5
End Enum
