''' <summary>
''' Enumerations for serial and network link settings; each ModBaud value equals its own bit rate.
''' </summary>
Public Enum ModBaud
    Baud1200 = 1200
    Baud9600 = 9600
    Baud19200 = 19200
    Baud38400 = 38400
    Baud115200 = 115200
End Enum
Public Enum ModUART
    ''' <summary>
    ''' Being -1 makes u8N1 zero and u8E2 five.
    ''' </summary>
    undefined = -1
    u8N1
    u8O1
    u8E1
    u8N2
    u8O2
    u8E2
End Enum
Public Enum ModHardware
    RS232 = 0
    ''' <summary>
    ''' Default value.
    ''' </summary>
    RS485 = 1
End Enum
Public Enum ModProtocol
    RTU
    [TCP]
    [UDP]
End Enum
