''' <summary>
''' Modbus Function
''' </summary>
Public Enum ModbusFunctions
    ''' <summary>
    ''' Zero is no valid Modbus code.
    ''' </summary>
    Undefined = 0
    ''' <summary>
    ''' Each value is its Modbus function code, so unlisted codes such as 9 or 18 have no member.
    ''' </summary>
    RdCoil = 1
    RdDiscInput = 2
    RdHoldingR = 3
    RdInputR = 4
    WrSingleCoil = 5
    WrSingleHR = 6
    RdExceptionStatus = 7
    Diagnostics = 8
    GetCommEventCounter = 11
    GetCommEventLog = 12
    WrMultiCoil = 15
    WrMultiHR = 16
    ReportSlaveID = 17
    RdFileRecord = 20
    WrFileRecord = 21
    MaskWriteHR = 22
    RdWrMultiHR = 23
    RdFIFOQueue = 24
    EncapsulatedInterfaceTransport = 43
End Enum
