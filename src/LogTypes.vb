''' <summary>
''' Identify all the possible log message type that can be logged and shown.
''' </summary>
Public Enum LogTypes
    ''' <summary>
    ''' System Message: Exception for unhandled messages.
    ''' </summary>
    SYST
    ''' <summary>
    ''' Error
    ''' </summary>
    EROR
    ''' <summary>
    ''' Warning: as not breaking but still relevant for understanding some potential unpredicted library behaviors.
    ''' </summary>
    WARN
    ''' <summary>
    ''' Information
    ''' </summary>
    INFO
    ''' <summary>
    ''' Communication Report
    ''' </summary>
    COMM
    ''' <summary>
    ''' Trace
    ''' </summary>
    TRCE
End Enum
