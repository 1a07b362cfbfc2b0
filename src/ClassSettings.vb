''' <summary>
''' The program's settings: the connection, the value columns shown, the main window and the
''' defaults for new requests. The initial values are those readCommSettings and
''' readValueViewSettings give a settings file without the keys.
''' </summary>
Public Class ClassSettings
    Public Property Connection As New ClassCON
    Public Property ValView As New ClassValView
    Public Property MainWin As New ClassMainWin
    Public Property Defaults As New ClassDefaults
End Class

''' <summary>
''' How the program reaches the devices.
''' </summary>
Public Class ClassCON
    Public Property Type As ConnTypes = ConnTypes.PCDGateway
    Public Property Protocol As ModProtocol = ModProtocol.RTU
    Public Property IPPort As Integer = 502
    Public Property Hardware As ModHardware = ModHardware.RS232
    Public Property COMPort As String = ""
    Public Property Baudrate As ModBaud = ModBaud.Baud9600
    Public Property UARTSettings As ModUART = ModUART.u8E1
    Public Property TimeoutMS As Integer = 250
    Public Property Retries As Integer = 2
    Public Property PollIntervalMS As Integer = 1000
    Public Property ShowFBoxDisconnectInfo As Integer = 1
    ''' <summary>
    ''' Set when the direct Modbus marker file lies beside the program.
    ''' </summary>
    Public Property AllowDirect As Boolean = False
End Class

''' <summary>
''' Which columns the values grid shows, 1 shown and 0 hidden.
''' </summary>
Public Class ClassValView
    Public Property Index As Integer = 0
    Public Property MediaAddress As Integer = 1
    Public Property RawValue As Integer = 1
    Public Property Int16S As Integer = 1
    Public Property Int16US As Integer = 1
    Public Property Hexa As Integer = 1
    Public Property Binary As Integer = 1
    Public Property ASCII As Integer = 1
    Public Property Val2Byte As Integer = 0
    Public Property Int32S_BE As Integer = 1
    Public Property Int32US_BE As Integer = 1
    Public Property IEEE_BE As Integer = 1
    Public Property FFP_BE As Integer = 0
    Public Property Int32S_LE As Integer = 0
    Public Property Int32US_LE As Integer = 0
    Public Property IEEE_LE As Integer = 0
    Public Property FFP_LE As Integer = 0
End Class

Public Class ClassMainWin
    Public Property LocationX As Integer
    Public Property LocationY As Integer
    Public Property SizeX As Integer
    Public Property SizeY As Integer
End Class

Public Class ClassDefaults
    Public Property AddressOffset As ModAddressOffsets = ModAddressOffsets.None
End Class
