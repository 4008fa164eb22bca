''' <summary>
''' Plain property bags that hold one order as a tree: the Rootobject at the top refers to the
''' store, the eater, a cart of items with price breakdowns and modifier groups, packaging and
''' payment charges. The classes have no logic and every property can be changed, so filling and
''' reading them is left to the calling code.
''' </summary>
Public Class Rootobject
    Public Property id As String
    Public Property display_id As String
    Public Property current_state As String
    Public Property store As Store
    Public Property eater As Eater
    Public Property cart As Cart
    Public Property payment As Payment
    Public Property placed_at As Date
    Public Property estimated_ready_for_pickup_at As Date
    Public Property [type] As String
    Public Property packaging As Packaging
    Public Property eaters As Eater1
    Public Property brand As String
    ''' <summary>
    ''' Typed as Object, so whatever value is assigned is kept without any shape being checked.
    ''' </summary>
    Public Property deliveries As Object
    Public Property order_manager_client_id As String
End Class

Public Class Eater
    Public Property first_name As String
    Public Property phone As String
    Public Property phone_code As String
    Public Property last_name As String
End Class

Public Class Cart
    ''' <summary>
    ''' Each item nests its own modifier groups, and those nest selected items with their own
    ''' prices.
    ''' </summary>
    Public Property items As List(Of Item)
    Public Property version_id As String
    Public Property fulfillment_issues As Object
End Class

Public Class Item
    Public Property id As String
    Public Property title As String
    Public Property quantity As Integer
    Public Property price As Price
    Public Property selected_modifier_groups As List(Of Selected_Modifier_Groups)
    Public Property special_instructions As String
    Public Property instance_id As String
    Public Property eater_id As String
End Class

Public Class Price
    Public Property unit_price As Unit_Price
    ''' <summary>
    ''' Totals reuse the Unit_Price type, so unit and total amounts share one shape.
    ''' </summary>
    Public Property total_price As Unit_Price
    Public Property base_unit_price As Unit_Price
    Public Property base_total_price As Unit_Price
End Class

Public Class Selected_Modifier_Groups
    Public Property id As String
    Public Property title As String
    Public Property selected_items As List(Of Selected_Items)
    Public Property removed_items As Object
End Class

Public Class Selected_Items
    Public Property id As String
    Public Property title As String
    Public Property quantity As Integer
    ''' <summary>
    ''' Modifier items use Price1, whose four amounts each have their own type, unlike Price on cart
    ''' items.
    ''' </summary>
    Public Property price As Price1
    Public Property selected_modifier_groups As Object
    Public Property default_quantity As Integer
End Class

Public Class Price1
    Public Property unit_price As Unit_Price1
    Public Property total_price As Total_Price1
    Public Property base_unit_price As Base_Unit_Price1
    Public Property base_total_price As Base_Total_Price1
End Class

Public Class Payment
    Public Property charges As Charges
    Public Property promotions As Promotions
End Class

Public Class Charges
    ''' <summary>
    ''' All five charge amounts share the Unit_Price shape used by item prices.
    ''' </summary>
    Public Property total As Unit_Price
    Public Property sub_total As Unit_Price
    Public Property total_fee As Unit_Price
    Public Property total_promo_applied As Unit_Price
    Public Property sub_total_promo_applied As Unit_Price
End Class

Public Class Promotions
    ''' <summary>
    ''' The property holds a single Promotion and not a list.
    ''' </summary>
    Public Property promotions As Promotion
End Class
