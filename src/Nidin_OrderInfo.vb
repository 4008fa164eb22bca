''' <summary>
''' Header fields of one order in the detail reply. Each field starts at an empty string or zero, so
''' a value the reply leaves out reads as blank. Delivery_Type starts at Unknow.
''' </summary>
Public Class Nidin_OrderInfo
    Public Property Order_ID As Integer = 0
    Public Property Order_SN As String = ""
    Public Property Order_Name As String = ""
    Public Property Order_Phone As String = ""
    Public Property Order_Date As String = ""
    Public Property Paid_Money As Decimal = 0
    Public Property Shopper_Remark As String = ""
    Public Property Address As String = ""
    Public Property Contact_Name As String = ""
    Public Property Contact_Tel As String = ""
    Public Property Delivery_Type As NidinDeliveryTypeEnum = NidinDeliveryTypeEnum.Unknow
    Public Property Delivery_Reserv_Date As String = ""
    Public Property Delivery_Reserv_Time As String = ""
    Public Property EIN As String = ""
    Public Property User_No As String = ""
    Public Property Pay_Place_Type As Integer = 0
    Public Property Shopper_Payment_Method As Integer = 0

    Public ReadOnly Property DeliveryTypeName As String
        Get
            ' Gives the enum member's name, so a Delivery_Type left at its default shows as
            ' Unknow, and a number with no named member shows as digits.
            Return Delivery_Type.ToString
        End Get
    End Property
End Class
