''' <summary>
''' Which offset should be added to the Modbus register address before be sent in a ASCII-Header Command.
''' </summary>
Public Enum ModAddressOffsets
    None = 0
    ''' <summary>
    ''' Added to the register address, so register 1 is sent as 0.
    ''' </summary>
    Minus1 = -1
End Enum
