' Holds the state shared by all modules: file names and extensions, project paths, polling limits,
' the PCD status object, the Gateway instance, and the code enumerations for the driver handshake
' and controller status. PCD and Gateway are declared without instances, so they must be assigned
' before code such as getChannelsSymbol touches them.
Imports System.Threading
Imports Microsoft.Win32
Imports System.IO

Module modCommon
    Friend DisplayName As String
    Friend DisplayVersion As String

    Friend DataDir As String
    Friend BaseSettingsFile As String
    Friend SettingsFile As String
    Friend DataFile As String

    ''' <summary>
    ''' modLogFile declares private fields with these names, and those take precedence inside it, so
    ''' newLogEvent uses the paths given to setLogFile.
    ''' </summary>
    Friend LogFileName As String
    Friend LogFileBack As String

    Friend EasyModbusLibraryName As String = "EasyModbus.dll"

    Friend Const BaseSettingExt As String = "nglb"          'Base Settings file extention
    Friend Const SettingExt As String = "ngls"
    Friend Const DataFileExt As String = "ngld"

    Friend PG5MainVers As String                        'PG5 version registry key
    Friend PG5AppsDir As String                         'PG5 project ditrectory
    Friend PG5ProjectDir As String
    Friend GoOnlineFile As String                       'go online request file
    Friend PG5User As String                            'PG5 user accound 
    Friend PG5AddOn As Boolean

    Friend PG5ErrorsQueue As New Queue

    Friend PCD As PcdStat
    Friend Gateway As ClassModLink

    Friend Const minDBVers As Integer = 1               'minumum Setting file recognized
    Friend Const SettingsFileVersion As String = "1"    'Default Setting file Version
    Friend Const sDefaultFileName As String = "NG-Modlink_DefaultFile"

    ''' <summary>
    ''' These are variables, not constants, so the millisecond bounds can be changed at run time.
    ''' </summary>
    Friend DEFAULT_POLLING_INTERVAL_MS As Integer = 100
    Friend MAX_POLLING_INTERVAL_MS As Integer = 10000
    Friend MIN_POLLING_INTERVAL_MS As Integer = 10


    Friend Class PcdStat
        Friend Property Status As PCD_Status
        Friend Property DLL As Integer
        Friend Property DriverOK As Boolean
        Friend Property ErrMsg As String
        Friend Property ReadErr As Boolean
        Friend Property Station As Integer
        Friend Property SBus As Integer
        Friend Property Auto As Integer
        Friend Property IP As String
        Friend Property LastIP As String
        Friend Property CPU As Integer
        Friend Property AutoConn As Integer
        Friend Property Connect As Boolean
        Friend Property Connected As Boolean
        Friend Property Failed As Boolean
        Friend Property Baudrate As Integer
        Friend Property TraceEvent As Boolean
        Friend Property TraceRW As Boolean
        Friend Property Firmware As String
        Friend Property Hardware As String

        ''' <summary>
        ''' Starts offline with zero numbers, False flags and empty strings rather than Nothing.
        ''' </summary>
        Friend Sub New()
            Status = PCD_Status.PCD_OFFLINE
            DLL = 0
            DriverOK = False
            ErrMsg = ""
            ReadErr = False
            Station = 0
            SBus = 0
            Auto = 0
            IP = ""
            LastIP = ""
            CPU = 0
            AutoConn = 0
            Connect = False
            Connected = False
            Failed = False
            Baudrate = 0
            TraceEvent = False
            TraceRW = False
            Firmware = ""
            Hardware = ""
        End Sub

    End Class

    ''' <summary>
    ''' Implicit members count on from the previous value: Ready is 101, EndConnectTCP 111,
    ''' EndDisconnectTCP 112, and ModFncExecuted through TransmitEndedWithCRC are 120 to 122.
    ''' Inserting a member shifts the ones that follow it.
    ''' </summary>
    Friend Enum PCD_HSDriver
        Undefined = -1
        Free = 100
        Ready
        Busy = 103
        EndChangePortSettings = 110
        EndConnectTCP
        EndDisconnectTCP
        EndWithError = 119
        ModFncExecuted
        TransmitEndedWithoutResponse
        TransmitEndedWithCRC
        FatalError = 199
    End Enum

    ''' <summary>
    ''' RequestLink is 1, ConnectTCP 11, DisconnectTCP 12, and the two transmit requests are 21 and
    ''' 22.
    ''' </summary>
    Friend Enum PCD_HSClient
        Undefined = -1
        Ended = 0
        RequestLink
        KeepAlive = 8
        ChangePortSettings = 10
        ConnectTCP
        DisconnectTCP
        ModSndReq = 20
        TXDataPackageWOResponse
        TXDataPackageWithResponse
    End Enum

    Public Enum PCD_Status
        PCD_OFFLINE
        PCD_DISCONN
        PCD_RUN
        PCD_STOP
        PCD_HALT
        PCD_CRUN
        PCD_BADSTAT
        PCD_CSTOP
        PCD_TRACE
        PCD_FWBOOT
    End Enum

    ''' <summary>
    ''' SASI to Token_Locked run 1 to 8, Rx_IP to Frame_ID 15 to 17, Byte to Timeout 21 to 23,
    ''' Rx_Stat to Address 29 to 33, F_Invalid is 36 and Internal_0 to Internal_9 are 90 to 99.
    ''' </summary>
    Public Enum Driver_ErrorCodes
        undefined = -1
        OK = 0
        SASI
        Diag
        Overflow
        Data_Mode
        TCP_Client
        TCP_Connect
        Tx_Locked
        Token_Locked

        CRC_Slv = 11
        Rx_IP = 15
        IP_Length
        Frame_ID
        TCP_Connect_Timeout = 20
        [Byte]
        Receive
        Timeout
        Length = 26
        Rx_Func = 28
        Rx_Stat
        [Function]
        Message_Slave
        Nb_of_Data
        Address
        Fnc_File = 35
        F_Invalid

        Appliation = 40
        App_reply = 48
        Qwave = 49
        Trial_Ended = 88

        Internal_0 = 90
        Internal_1
        Internal_2
        Internal_3
        Internal_4
        Internal_5
        Internal_6
        Internal_7
        Internal_8
        Internal_9
    End Enum

    ''' <summary>
    ''' Reverses the bit order in place by swapping mirrored pairs. CInt rounds half to even, so
    ''' with 5 bits, i runs 0 to 1 and the middle bit stays put. With 7 bits, 3.5 rounds to 4, and
    ''' the last pass swaps index 3 with itself.
    ''' </summary>
    Public Sub ReverseBitArray(ByRef array As System.Collections.BitArray)
        Dim len As Integer = array.Length
        For i As Integer = 0 To CInt(len / 2) - 1
            Dim bit As Boolean = array(i)
            array(i) = array(len - i - 1)
            array(len - i - 1) = bit
        Next
    End Sub

End Module
