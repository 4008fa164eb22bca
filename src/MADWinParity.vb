''' <summary>
''' Serial port parity for PortOpen, with the values of the parity constants in bmBase.
''' </summary>
Public Enum MADWinParity
    PARITY_NONE = 0
    PARITY_ODD = 1
    PARITY_EVEN = 2
End Enum
