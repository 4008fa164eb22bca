''' <summary>
''' Holds a single point-based discount rule as plain fields. Each property reads or writes its
''' backing field directly, with no validation, so negative or zero values are stored unchanged.
''' Numbers start at 0 and strings at "", so no member of a new instance is Nothing.
''' </summary>
Public Class Nidin_PointRule
    Private _Point_ID As Int32 = 0
    Private _Point_Name As String = ""
    Private _Point_Code As String = ""
    Private _User_Point_Amount As Int32 = 0
    ''' <summary>
    ''' This is stored as an Int32, not a Boolean, so callers must test it against numeric values.
    ''' </summary>
    Private _Is_Applicable As Int32 = 0
    Private _Point_Discount_ID As Int32 = 0
    ''' <summary>
    ''' These three unit values are independent fields, and nothing here checks that they are
    ''' consistent with one another or with User_Point_Amount.
    ''' </summary>
    Private _Unit_Point_Amount As Int32 = 0
    Private _Unit_Discount_Money As Int32 = 0
    Private _Max_Apply_Unit As Int32 = 0


    Public Property Point_ID() As Int32
        Get
            Return _Point_ID
        End Get
        Set(value As Int32)
            _Point_ID = value
        End Set
    End Property

    Public Property Point_Name() As String
        Get
            Return _Point_Name
        End Get
        Set(value As String)
            _Point_Name = value
        End Set
    End Property

    Public Property Point_Code() As String
        Get
            Return _Point_Code
        End Get
        Set(value As String)
            _Point_Code = value
        End Set
    End Property

    Public Property User_Point_Amount() As Int32
        Get
            Return _User_Point_Amount
        End Get
        Set(value As Int32)
            _User_Point_Amount = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any Int32, not only 0 or 1.
    ''' </summary>
    Public Property Is_Applicable() As Int32
        Get
            Return _Is_Applicable
        End Get
        Set(value As Int32)
            _Is_Applicable = value
        End Set
    End Property


    Public Property Point_Discount_ID() As Int32
        Get
            Return _Point_Discount_ID
        End Get
        Set(value As Int32)
            _Point_Discount_ID = value
        End Set
    End Property

    Public Property Unit_Point_Amount() As Int32
        Get
            Return _Unit_Point_Amount
        End Get
        Set(value As Int32)
            _Unit_Point_Amount = value
        End Set
    End Property

    Public Property Unit_Discount_Money() As Int32
        Get
            Return _Unit_Discount_Money
        End Get
        Set(value As Int32)
            _Unit_Discount_Money = value
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 is the default and is kept as is, because this class enforces no limit.
    ''' </summary>
    Public Property Max_Apply_Unit() As Int32
        Get
            Return _Max_Apply_Unit
        End Get
        Set(value As Int32)
            _Max_Apply_Unit = value
        End Set
    End Property

End Class
