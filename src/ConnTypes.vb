''' <summary>
''' Which type of connection is the NG portal going to use to communicate with the Field Device
''' </summary>
Public Enum ConnTypes
    ''' <summary>
    ''' If the Field Device needs to be a Modbus slave behind another device, here Modbus Slave/P2P. The Modbus Frame which is going to be sent is a complete PDU.
    ''' </summary>
    PCDGateway
    ''' <summary>
    ''' If the Field Device is a direct Modbus device where all the Modbus Functions may be directly addressed. The Modbus Frame which is going to be sent is just the Modbus Function with its data
    ''' </summary>
    DirectModbus
End Enum
