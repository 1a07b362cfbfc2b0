''' <summary>
''' Enumerations for driver settings; DriverBaudrates numbers the speeds 1 to 5 rather than by bit
''' rate.
''' </summary>
Public Enum DriverBaudrates
    Undefined = 0
    Baud1200 = 1
    Baud9600 = 2
    Baud19200 = 3
    Baud38400 = 4
    Baud115200 = 5
End Enum
Public Enum DriverModes
    Unknown
    RTU
    ASCII
    TCP_RS
    TCPIP
    UDPIP
End Enum
Public Enum DriverTypes
    IP = 0
    ''' <summary>
    ''' Serial types use their interface number as value.
    ''' </summary>
    RS232 = 232
    RS485 = 485
    RS485ST = 486
    RS422 = 422
End Enum
