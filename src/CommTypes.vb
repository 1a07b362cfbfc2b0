''' <summary>
''' Identify the Communication Message Type: RX, TX, Error
''' </summary>
Public Enum CommTypes
    ''' <summary>
    ''' Values are implicit: TX is 0, RX 1 and Error 2, so reordering changes them.
    ''' </summary>
    TX
    RX
    [Error]
End Enum
