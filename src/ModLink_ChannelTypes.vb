''' <summary>
''' Which type of "ModbusChannel" is the NG portal going to implement. If it's a Serial Channel (COM port) or and Ethernet Channel, using a proper IP_Port
''' </summary>
Public Enum ModLink_ChannelTypes
    ''' <summary>
    ''' Unknown is 0, so an unassigned variable of this type reads Unknown.
    ''' </summary>
    Unknown = 0
    Serial = 1
    IP = 2
End Enum
