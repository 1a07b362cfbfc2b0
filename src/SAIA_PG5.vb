' Wraps the PCD communication DLLs (ScommDll52.dll, Sload52.dll, ScommUsr52.dll) so the program
' can load a channel configuration, connect to a PCD, read its status and firmware, and pass
' Modbus requests through a data block on the PCD. InitSComm52 or ShowConnectionSetup fills the
' shared tagPCDOPENDATA, a connect method turns it into the handle NewConnection, and each later
' DLL call passes that handle. Results land in Ret_Long, and failures go through
' COM_ERROR_HANDLER, which updates the shared PCD object and Gateway.ChannelReady. The connection
' and status methods take a one-slot semaphore; the ModLink and Modbus methods run without it and
' need an open connection and a chosen Gateway.Connector.
#Region "Imports"

Imports System.Runtime.InteropServices

#End Region                                 'Imports

Public Class SAIA_PG5

#Region "Constants"

    ''' <summary>
    ''' Result codes returned by the ScommDll52.dll calls. 0 is success, and COM_ERROR_HANDLER turns
    ''' the other codes into PCD.ErrMsg text and a connected or disconnected state. Codes that its
    ''' Select Case does not list, such as PCD_BUG or PCD_NOTSUP, fall to its Case Else.
    ''' </summary>
    Private Const PCD_OK As Integer = 0
    Private Const PCD_NAK As Integer = 1
    Private Const PCD_COMERR As Integer = 2
    Private Const PCD_BCCERR As Integer = 3
    Private Const PCD_INVALID As Integer = 4
    Private Const PCD_P8CONN As Integer = 5
    Private Const PCD_NORESP As Integer = 6
    Private Const PCD_NODCD As Integer = 8
    Private Const PCD_INUSE As Integer = 9
    Private Const PCD_BADPARM As Integer = 10
    Private Const PCD_VERIFERR As Integer = 11
    Private Const PCD_OUTOFMEM As Integer = 12
    Private Const PCD_WRONGCPU As Integer = 13
    Private Const PCD_NOCPU As Integer = 14
    Private Const PCD_UNKNOWN As Integer = 15
    Private Const PCD_DIFF As Integer = 16
    Private Const PCD_CANTOPEN As Integer = 17
    Private Const PCD_WRERROR As Integer = 18
    Private Const PCD_RDERROR As Integer = 19
    Private Const PCD_BADFILE As Integer = 20
    Private Const PCD_CSERROR As Integer = 21
    Private Const PCD_BADHDR As Integer = 22
    Private Const PCD_CODESIZE As Integer = 23
    Private Const PCD_TEXTSIZE As Integer = 24
    Private Const PCD_EXTSIZE As Integer = 25
    Private Const PCD_NOTINIT As Integer = 26
    Private Const PCD_EPROM As Integer = 27
    Private Const PCD_CANCEL As Integer = 28
    Private Const PCD_NOTDEF As Integer = 29
    Private Const PCD_RUNNING As Integer = 30
    Private Const PCD_NOTPROG As Integer = 31
    Private Const PCD_NOCHGEXT As Integer = 34
    Private Const PCD_NOTOPEN As Integer = 35
    Private Const PCD_COMBUSY As Integer = 37
    Private Const PCD_LOCKED As Integer = 40
    Private Const PCD_BUG As Integer = 44
    Private Const PCD_NOTSUP As Integer = 45
    Private Const PCD_ALRDYDEF As Integer = 46
    Private Const PCD_EXTHDR As Integer = 47
    Private Const PCD_BADPWRD As Integer = 48
    Private Const PCD_EXTHDRCS As Integer = 49
    Private Const PCD_WRONGSTN As Integer = 50
    Private Const PCD_WRONGFW As Integer = 51
    Private Const PCD_NOPARITY As Integer = 52
    Private Const PCD_NORTSCTS As Integer = 54
    Private Const PCD_SQLERR As Integer = 56
    Private Const PCD_WAITERROR As Integer = 62
    Private Const PCD_INTDATA As Integer = 63
    Private Const PCD_EXCEPTION As Integer = 64
    Private Const PCD_ASKPWRD As Integer = 65
    Private Const PCD_DLLSASM As Integer = 66
    Private Const PCD_NOTIMEOUT As Integer = 67
    Private Const PCD_NODRIVER As Integer = 68

    'Driver type
    Private Const PCD_COM As Integer = 0
    Private Const PCD_TAPI As Integer = 1
    Private Const PCD_RAS As Integer = 2
    Private Const PCD_PC104 As Integer = 3
    Private Const PCD_TCPIP As Integer = 4

    Private Const PCD_FIRST_PORT As Integer = 0
    Private Const PCD_LAST_PORT As Integer = 4

    Private Const PCD_FIRST_COM As Integer = 1
    Private Const PCD_LAST_COM As Integer = 32

#End Region                                 'Constants

#Region "Structures"

    ''' <summary>
    ''' Receives the firmware versions from PcdRdFWVersions as seven fixed four-byte arrays laid out
    ''' inline one after another, 28 bytes in all, so the native side fills them in place. The
    ''' arrays need no allocation before the call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure PCD_FW
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Friend fw0 As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Friend fw1 As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Friend fw2 As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Friend fw3 As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Friend fw4 As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Friend fw5 As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Friend fw6 As Byte()
    End Structure

    ''' <summary>
    ''' Receives the version text from PcdRdVersion in a fixed inline buffer of 9 characters.
    ''' ByValTStr keeps one of those for the terminating null, so at most 8 characters come back,
    ''' and PCD_READFWVERSION_SCOM needs at least 8 of them.
    ''' </summary>
    Public Structure PCD_sFW
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=9)>
        Friend fw As String
    End Structure

    ''' <summary>
    ''' Inline block of 64 bytes used as both source and destination buffer type of PcdRdSystemInfo.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure PCD_INFO
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Friend SerialNumber As Byte()
    End Structure

    ''' <summary>
    ''' Filled by PcdGetOnboardInfo. The six inline byte arrays total 8 + 8 + 16 + 32 + 16 + 144 =
    ''' 224 bytes. Text fields are padded with null bytes, which is why callers replace vbNullChar
    ''' and trim after decoding.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure PCD_ONBOARDINFO
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)>
        Friend SerialNumber As Byte()  '8 Bytes
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)>
        Friend MACAddress As Byte()  '8 Bytes
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Friend szFWVersion As Byte()  '16 Bytes
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Friend szSystemName As Byte()  '32 Bytes
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Friend szFabDate As Byte()  '16 Bytes
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=144)>
        Friend spare As Byte()  '144 Bytes
    End Structure

    ''' <summary>
    ''' Channel configuration passed ByRef to every setup, dialog and connect call. The DLL reads
    ''' and writes it as native memory, so field order, the Bool marshalling of the flags, the
    ''' 64-character inline strings and the 70-byte Reserved tail must stay as they are.
    ''' PCD_CONNECT_SCOM and changePCDConnection overwrite DeviceName and ReqStation.SbusStation
    ''' before connecting.
    ''' </summary>
    Structure tagPCDOPENDATA 'Channel declaration structure
        Public Port As Short
        Public Device As Short
        <MarshalAs(UnmanagedType.Bool)>
        Public bPguMode As Boolean
        'bPguMode are not used in the DLL any more.
        '     to allow Natural 3 (PC271B OS/2 driver application) to access
        '     the PG1000 protocol and channels, I have changed the interface.
        '     The OPENDATA structure now contains 3 new fields: 'SbusMode',
        '     'Protocol' and 'BaudRate'. These fields are set to NOTSP.
        Public SbusMode As UInteger
        Public Protocol As UInteger
        Public BaudRate As UInteger
        Public TsDelay As UInteger
        Public TnDelay As UInteger

        Public Timeout As UInteger
        Public BreakLen As UInteger
        Public UartFifoLen As UInteger

        <MarshalAs(UnmanagedType.Bool)>
        Public bDontClose As Boolean

        <MarshalAs(UnmanagedType.Bool)>
        Public bPortOpen As Boolean

        <MarshalAs(UnmanagedType.Bool)>
        Public bConnected As Boolean

        Public dwType As UInteger

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public Channel As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public Section As String
        Public ModeToTry As UInteger
        Public Cpu As UInteger
        Public bAutoStn As Integer
        Public Retry As UInteger

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public DeviceName As String
        Public bUseModem As Integer
        Public bAutoAnswer As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public PhoneNumber As String
        Public CountryCode As UInteger
        Public AreaCode As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public Location As String
        Public bUseDialing As Integer
        Public DialRetry As UInteger
        Public bBues As Integer
        ''' <summary>
        ''' IntPtr gives this field the native pointer width in both 32-bit and 64-bit processes.
        ''' </summary>
        Public hPWDlgParentWnd As IntPtr
        ''' <summary>
        ''' Declared as a structure, so its four fields are laid out inline inside the outer
        ''' structure rather than referenced.
        ''' </summary>
        Public ReqStation As tagREQSTATION
        Public SrcSap As Short
        Public DstSap As Short
        Public BDstSap As Short

        ''' <summary>
        ''' Fixed inline block of 70 one-byte elements that ends the native structure.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=70,
                   ArraySubType:=UnmanagedType.I1)>
        Public Reserved As Byte()
    End Structure

    ''' <summary>
    ''' Station addressing inside tagPCDOPENDATA. The connect methods store their stn argument in
    ''' the UShort SbusStation, so a value above 65535 raises an overflow that their Catch blocks
    ''' report.
    ''' </summary>
    Structure tagREQSTATION 'SBUS 
        Public SbusStation As UShort
        Public FdlStation As UShort
        Public TcpPort As UShort
        Public IpAddress As UInteger
    End Structure

    ''' <summary>
    ''' Holds the four bytes of one 32-bit register, most significant first, as split by
    ''' PCD_READFWVERSION_SCOM. It is also the destination type of PcdRdByte.
    ''' </summary>
    Structure RegisterToBytes
        Public Char0 As Byte
        Public Char1 As Byte
        Public Char2 As Byte
        Public Char3 As Byte
    End Structure

#End Region                                 'Structures

#Region "DLL declare"

    'Init ChannelSettings from INI File
    Private Declare Function PcdRdChanSetupFromIniEx Lib "ScommDll52.dll" (<MarshalAs(UnmanagedType.VBByRefStr)>
                                                             ByRef ChannelINIFile As String,
                                                             <MarshalAs(UnmanagedType.VBByRefStr)>
                                                             ByRef INIFile As String,
                                                             <MarshalAs(UnmanagedType.VBByRefStr)>
                                                             ByRef AppName As String,
                                                             ByRef PCDOPENDATA As tagPCDOPENDATA) As Integer
    ''' <summary>
    ''' VBByRefStr hands the native side a writable character buffer holding the VB string, and
    ''' copies any change back into the String afterwards.
    ''' </summary>
    Private Declare Function PcdGetChannel Lib "ScommDll52.dll" (<MarshalAs(UnmanagedType.VBByRefStr)>
                                                             ByRef INIFile As String,
                                                                <MarshalAs(UnmanagedType.VBByRefStr)>
                                                            ByRef ChannelName As String,
                                                            ByRef PCDOPENDATA As tagPCDOPENDATA) As Integer

    'Init ChannelSettings from INI File
    Private Declare Function PcdRdChanSetupFromIni Lib "ScommDll52.dll" (<MarshalAs(UnmanagedType.VBByRefStr)>
                                                             ByRef INIFile As String,
                                                             <MarshalAs(UnmanagedType.VBByRefStr)>
                                                             ByRef AppName As String,
                                                             ByRef PCDOPENDATA As tagPCDOPENDATA) As Integer

    'Connect to PCD Channel
    Private Declare Function PcdConnectChannel Lib "ScommDll52.dll" (ByRef ConnNum As Integer,
                                                               ByRef PCDOPENDATA As tagPCDOPENDATA,
                                                               ByVal WORD As Integer,
                                                               ByVal Wind As Integer) As Integer
    'Disconnect PCD Channel
    Private Declare Function PcdDisconnectChannel Lib "ScommDll52.dll" (ByVal ConnNum As Integer,
                                                                        ByVal WORD As Integer,
                                                                        ByVal Wind As Integer) As Integer

    ''' <summary>
    ''' Called by PCD_DISCONNECT_SCOM right after PcdDisconnectChannel with the same handle. Its
    ''' result is stored in Ret_Long but not checked.
    ''' </summary>
    Private Declare Function PcdComClose Lib "ScommDll52.dll" (ByVal ConnNum As Integer,
                                                               ByVal WORD As Integer,
                                                               ByVal Wind As Integer) As Integer

    'Write Channel Settings to INI File
    Private Declare Function PcdWrChanSetupToIni Lib "ScommDll52.dll" (<MarshalAs(UnmanagedType.VBByRefStr)>
                                                                        ByRef INI_Name As String,
                                                                        <MarshalAs(UnmanagedType.VBByRefStr)>
                                                                       ByRef INI_Sek As String,
                                                                       ByRef PCDOPENDATA As tagPCDOPENDATA) As Integer

    ''' <summary>
    ''' Reads flag-type values into consecutive bytes starting at strFlag.
    ''' </summary>
    Private Declare Function PcdRdIOF Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal Typ As Integer, ByVal Address As Integer, ByVal anzahl As Integer, ByRef strFlag As Byte) As Integer

    ''' <summary>
    ''' Callers pass PCDRegister(0) ByRef, so the DLL receives the address of the first array
    ''' element and fills the following elements. The array must be re-dimensioned to hold at least
    ''' anzahl items before the call.
    ''' </summary>
    Private Declare Function PcdRdRTC Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal Typ As Integer, ByVal Address As Integer, ByVal anzahl As Integer, ByRef wert As Integer) As Integer

    ''' <summary>
    ''' Reads NbrItem consecutive items of data block Number, starting at Offset, into wert and the
    ''' elements after it. Every ModLink read in this class goes through it with
    ''' Gateway.Connector.DBAddress as the block.
    ''' </summary>
    Private Declare Function PcdRdDBItem Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal Number As Integer, ByVal Offset As Integer, ByRef NbrItem As Integer, ByRef wert As Integer) As Integer

    ''' <summary>
    ''' Writes the status of the given CPU into lptStatus. Callers always ask for CPU 0 and store
    ''' the value in PCD.Status, comparing it with PCD_Status members.
    ''' </summary>
    Private Declare Function PcdRdStatus Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal CPU As Integer, ByRef lptStatus As Integer) As Integer

    Private Declare Function PcdSetStation Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal Station As Integer) As Integer
    ''' <summary>
    ''' Like PcdSetStation, but also takes the IP text as a writable buffer.
    ''' </summary>
    Private Declare Function PcdSetStationEx Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal Station As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef ExtraStation As String) As Integer

    ''' <summary>
    ''' Writes the station number reported by the PCD into Station.
    ''' </summary>
    Private Declare Function PcdRdStation Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByRef Station As Integer) As Integer

    Private Declare Function PcdWrOF Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal Typ As Integer, ByVal Address As Integer, ByVal NbrItem As Integer, ByRef strFlag As Integer) As Integer

    Private Declare Function PcdWrRTC Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal Typ As Integer, ByVal Address As Integer, ByVal NbrItem As Integer, ByRef wert As Integer) As Integer

    ''' <summary>
    ''' Writes NbrItem consecutive items from wert onward into data block Address, starting at
    ''' Offset. Every ModLink write goes through it.
    ''' </summary>
    Private Declare Function PcdWrDBItem Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal Address As Integer, ByVal Offset As Integer, ByVal NbrItem As Integer, ByRef wert As Integer) As Integer

    'Restart the SPS
    Private Declare Function PcdRestart Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal CPU As Integer, ByVal ColdWarmType As Integer) As Integer
    'PCDStop
    Private Declare Function PcdStop Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal CPU As Integer) As Integer
    'PCDRun
    Private Declare Function PcdRun Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal CPU As Integer) As Integer
    ''Reads the CPU firmware version of the connected PCD.
    Private Declare Function PcdRdFWVersions Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByRef fw As PCD_FW) As Integer
    'Reads the CPU firmware version of the connected PCD.
    Private Declare Function PcdRdVersion Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByRef fw As PCD_sFW) As Integer
    'Read system info of the connected PCD.
    Private Declare Function PcdRdSystemInfo Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal Type As Integer, ByRef lpDataSrc As PCD_INFO, ByVal cDataSrc As Integer, ByRef lpDataDst As PCD_INFO, ByRef lpcDataDst As Integer) As Integer
    'Reads the onboard information (firmware, system name) of the connected PCD.
    Private Declare Function PcdGetOnboardInfo Lib "Sload52.dll" Alias "_PcdGetOnboardInfo@8" (ByVal ConnNum As Integer, ByRef PCD_INFO As PCD_ONBOARDINFO) As Integer

    'Show the PCD Connexion Dialog
    Private Declare Function PcdConnectionDialog Lib "ScommUsr52.dll" (ByVal hParentWnd As Integer, ByRef PCDOPENDATA As tagPCDOPENDATA) As Integer

    ''' <summary>
    ''' Reads bytes into a RegisterToBytes destination.
    ''' </summary>
    Private Declare Function PcdRdByte Lib "ScommDll52.dll" (ByVal ConnNum As Integer, ByVal Addresss As Integer, ByVal Number As Integer, ByRef lpcDataDst As RegisterToBytes) As Integer

#End Region                                 'DLL declare

#Region "Events"

    ''' <summary>
    ''' Raised by AddNewEvent with LogTypes.INFO for trace messages. Handlers run on the thread that
    ''' called the raising method.
    ''' </summary>
    Friend Event NewPG5Event(commType As LogTypes, sMessage As String)

#End Region                                 'Events

#Region "Variables"
    ''' <summary>
    ''' One-slot semaphore created in New. The connection and status methods wait on it first and
    ''' release it in Finally, so only one of them talks to the DLL at a time, and early returns
    ''' still release it.
    ''' </summary>
    Private PCDSemaphore As Threading.Semaphore 'Scomm Semaphore
        ''' <summary>
        ''' Channel configuration shared by all methods. InitSComm52 and the connection dialog fill
        ''' it, the connect methods change the station and device name, and PcdConnectChannel reads
        ''' it.
        ''' </summary>
        Private PCDOPENDATA As tagPCDOPENDATA

    ''' <summary>
    ''' Created in InitSComm52 only when several connectors exist and none matches
    ''' frmMain.LastConnector.
    ''' </summary>
    Private channelWindow As frmModLinkChannel

    ''' <summary>
    ''' Connection handle written by PcdConnectChannel and passed to every later DLL call. The
    ''' connect methods reset it to 0 before connecting.
    ''' </summary>
    Private NewConnection As Integer

    ''' <summary>
    ''' Set only for .ini input in InitSComm52. While it is empty, the extended setup read is
    ''' skipped.
    ''' </summary>
    Dim iniFile As String
    ''' <summary>
    ''' Section name used by ShowConnectionSetup when it saves the dialog result.
    ''' </summary>
    Dim iniSect As String

    ''' <summary>
    ''' True after a channel setup read returned 0. Methods that test it call MoveCurDirToPG5 again
    ''' while it is False.
    ''' </summary>
    Private DLLLoaded As Boolean

    ''' <summary>
    ''' Result of the latest DLL call, shared across methods. ModLink_SetReady relies on the value
    ''' left here by ModLink_GetHandshake.
    ''' </summary>
    Private Ret_Long As Long

    ''' <summary>
    ''' Scratch buffer for DLL reads and writes. Each method re-dimensions it to the item count it
    ''' needs, so its contents only hold until the next such call.
    ''' </summary>
    Friend PCDRegister() As Integer
    Friend PCDFlag() As Integer

#End Region                                 'Variables

    ''' <summary>
    ''' Creates the shared status object PCD with the driver and connection flags off, event tracing
    ''' on and read/write tracing off. It also creates the semaphore that guards the DLL calls. An
    ''' exception leaves its message in PCD.ErrMsg instead of propagating.
    ''' </summary>
    Friend Sub New()
        Try

            PCD = New PcdStat()
            PCDOPENDATA = New tagPCDOPENDATA
            PCD.DriverOK = False
            PCD.Connected = False
            PCD.TraceEvent = True
            PCD.TraceRW = False
            PCD.ErrMsg = ""

            ' Initial count 1 and maximum 1, so the first WaitOne passes and later ones block
            ' until a Release.
            PCDSemaphore = New Threading.Semaphore(1, 1)

        Catch ex As Exception
            PCD.ErrMsg = "New SAIA_PG5 Class Error : " & ex.Message
        End Try
    End Sub

    'initialisation of the PC COM Port communication
    Friend Function InitSComm52(ByVal sIniFile As String) As Boolean
        ' Loads the channel configuration into PCDOPENDATA while holding the semaphore. With
        ' PG5AddOn, an .ngls file first selects Gateway.Connector, and the setup then comes from
        ' the project's .5hw file. Without it, an .ini file names the channel under
        ' GoOnline/Channel, and that channel is read from the same file. Success sets DLLLoaded
        ' and PCD.DriverOK. The flag below records whether a connector matched
        ' frmMain.LastConnector.
        Dim bModLinkSettingsFound As Boolean = False
        Try
            PCDSemaphore.WaitOne()

            iniFile = ""
            Dim channel As String = ""
            Dim sSettingsFile As String

            If PG5AddOn Then
                If sIniFile.EndsWith(".ngls", StringComparison.OrdinalIgnoreCase) Then
                    ' Gateway.connectors is searched only when getChannelsSymbol returns True. On
                    ' False, the message already in PCD.ErrMsg gets a prefix.
                    If getChannelsSymbol() Then
                        For Each GatewayConnector As ModLink_Connector In Gateway.connectors
                            ' Case-insensitive match on NameShort. If several connectors match,
                            ' the last one wins.
                            If String.Compare(GatewayConnector.NameShort, frmMain.LastConnector.NameShort, True) = 0 Then
                                Gateway.Connector = GatewayConnector
                                bModLinkSettingsFound = True

                            End If

                        Next
                        If Gateway.connectors.Count = 0 Then
                            PCD.ErrMsg = "No Modbus Channel in the current PG5 project!"
                            Return False
                        End If

                        ' A single connector is taken as it is. With several and no match, the
                        ' user picks one in frmModLinkChannel.
                        If Gateway.connectors.Count = 1 Then
                            Gateway.Connector = Gateway.connectors(0)
                        ElseIf (Not bModLinkSettingsFound) Then

                            channelWindow = New frmModLinkChannel
                            channelWindow.SelectChannel()

                        End If
                    Else
                        PCD.ErrMsg = "Get symbol Error : " & PCD.ErrMsg
                        Return False
                    End If

                End If

                ' Moves to PG5AppsDir before the DLL call below. A missing ScommDll52.dll ends the
                ' method with False.
                If Not MoveCurDirToPG5() Then Return False

                ' The settings file is named after the folder that holds the input file, so
                ' C:\Proj\Alpha\main.ngls gives C:\Proj\Alpha\Alpha.5hw. The path is split on both
                ' slash kinds so that the last segment is the folder name.
                Dim sAppDir As String = IO.Path.GetDirectoryName(sIniFile)
                Dim directories() As String = sAppDir.Split("\"c, "/"c)
                Dim sDirName As String = directories(directories.Length - 1)
                sSettingsFile = sAppDir & "\" & sDirName & ".5hw"

                ' Reads section GoOnline of the .5hw file into PCDOPENDATA, leaving the code in
                ' Ret_Long for the check below.
                Ret_Long = PcdRdChanSetupFromIni(sSettingsFile, "GoOnline", PCDOPENDATA)

            ElseIf sIniFile.EndsWith(".ini", StringComparison.OrdinalIgnoreCase) Then
                iniFile = sIniFile
                ' The channel name found here is passed as the AppName of the extended read below.
                channel = ReadIniFile(iniFile, "GoOnline", "Channel")
            End If

            'Modify the current director to the PG5 directory
            If Not MoveCurDirToPG5() Then Return False

            ' The channel named in an .ini file is read from that file.
            If iniFile.Length <> 0 Then
                ' The same .ini file is passed as both the channel file and the settings file.
                Ret_Long = PcdRdChanSetupFromIniEx(iniFile, iniFile, channel, PCDOPENDATA)

            End If

            ' 0 means PCD_OK. Any other code is turned into text by COM_ERROR_HANDLER before the
            ' method fails.
            If Ret_Long = 0 Then
                DLLLoaded = True

            Else
                COM_ERROR_HANDLER(Ret_Long)
                PCD.ErrMsg = "Read Channel Settings Error : " & Err.Description
                Return False

            End If


            ' Outside the add-on, the loaded setup is written back to SettingsFile under section
            ' GoOnline.
            If Not PG5AddOn Then
                If PcdWrChanSetupToIni(SettingsFile, "GoOnline", PCDOPENDATA) <> 0 Then
                    COM_ERROR_HANDLER(Ret_Long)
                    PCD.ErrMsg = "Wrinting Ini file Error : " & Err.Description
                    Return False

                End If
            End If

            PCD.DriverOK = True
            If PCD.TraceEvent Then newLogEvent(LogTypes.INFO, "SBC SComm52 DLL Initialisation OK.", "")

            Return True

        Catch ex As Exception
            ' Unexpected exceptions are shown to the user and also kept in PCD.ErrMsg, which the
            ' Finally block queues.
            MessageBox.Show("InitSComm52 Function Error: " & vbCrLf &
                            ex.Message, DisplayName,
                                 MessageBoxButtons.OK,
                            MessageBoxIcon.Error)

            PCD.ErrMsg = "InitSComm52 Function Error : " & ex.Message
            Return False
        Finally
            ' Queues PCD.ErrMsg when it is not empty, then frees the semaphore on every exit path,
            ' including the early returns above.
            If PCD.ErrMsg.Length <> 0 Then AddNewError(PCD.ErrMsg)
            PCDSemaphore.Release()
        End Try
    End Function

    ''' <summary>
    ''' Shows the DLL's connection dialog for PCDOPENDATA. A result of 1 saves the edited settings
    ''' into GoOnlineFile under GoOnline and returns True. A result of 2 returns True without
    ''' saving, 0 shows an error, and any other value returns False.
    ''' </summary>
    Friend Function ShowConnectionSetup(WinhWnd As Long) As Boolean
        Try
            PCDSemaphore.WaitOne()

            If IsNothing(PCDOPENDATA) Then
                MessageBox.Show("Invalid PCDOPENDATA structure !" & vbCr &
                                "Please contact Belrarex Sàrl.", DisplayName,
                                     MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
                Return False
            End If

            iniSect = "GoOnline"

            ' Len of an empty or Nothing string is 0, which the If treats as False and so takes
            ' the error branch.
            If Len(GoOnlineFile) Then

                Ret_Long = PcdConnectionDialog(WinhWnd, PCDOPENDATA)

                If Ret_Long = 0 Then
                    MessageBox.Show("Display PG5 Setup Window Error : " & Err.Description, DisplayName,
                                         MessageBoxButtons.OK,
                                    MessageBoxIcon.Error)

                    Return False

                ElseIf Ret_Long = 1 Then
                    'Connect Click
                    If PcdWrChanSetupToIni(GoOnlineFile & vbNullChar, iniSect, PCDOPENDATA) Then
                        MessageBox.Show("Write Connection File Settings Error : " & Err.Description, DisplayName,
                                             MessageBoxButtons.OK,
                                        MessageBoxIcon.Error)

                    End If

                    Return True

                ElseIf Ret_Long = 2 Then
                    Return True
                Else
                    Return False
                End If


            Else
                MessageBox.Show("Empty PCD Channel configuration file name !" & vbCr &
                                "Please ontact Belrarex Sàrl.", DisplayName,
                                     MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
                Return False
            End If

        Catch ex As Exception
            MessageBox.Show("Cannot open PCD Channel Setup file !" & vbCr &
                            Err.Description, DisplayName,
                                 MessageBoxButtons.OK,
                            MessageBoxIcon.Error)

            Return False
        Finally
            ' Released on every path, including the returns inside the dialog branches.
            PCDSemaphore.Release()
        End Try
    End Function

    'Connect to SPS with driver knowing the Station Number
    Friend Function PCD_CONNECT_SCOM(Optional ByVal stn As Long = -1, Optional ByVal IPAdd As String = "") As Boolean
        ' Connects with PCDOPENDATA after applying optional overrides: stn -1 keeps the configured
        ' S-Bus station, and an empty IPAdd keeps DeviceName. With PCD.Auto, the station is then
        ' read back from the PCD into PCD.SBus. Otherwise PCD.SBus takes PCD.Station.
        Dim sCentralObjectName As String = ""
        Try
            PCDSemaphore.WaitOne()

            PCD.ErrMsg = ""

            If IsNothing(PCDOPENDATA) Then
                PCD.ErrMsg = "PG5 Connection Error : No PCDOPENDATA structure !"
                Return False
            End If
            ' A non-empty string's Length converts to True, so only a non-empty IPAdd replaces
            ' DeviceName.
            If IPAdd.Length Then
                PCDOPENDATA.DeviceName = IPAdd
                sCentralObjectName = "IP : " & IPAdd & " STN : " & stn
            Else
                sCentralObjectName = "STN : " & stn
            End If

            ' A negative stn keeps the station already in PCDOPENDATA.
            If stn >= 0 Then
                PCDOPENDATA.ReqStation.SbusStation = stn
            End If

            ' PCD.Station and PCD.IP mirror what is actually passed to the driver, after the
            ' overrides.
            PCD.Station = PCDOPENDATA.ReqStation.SbusStation
            PCD.IP = PCDOPENDATA.DeviceName

            NewConnection = 0
            Ret_Long = PcdConnectChannel(NewConnection, PCDOPENDATA, 0, 0)

            If Ret_Long = 0 Then
                PCD.Connected = True

            Else
                COM_ERROR_HANDLER(Ret_Long)
                PCD.Connected = False
                Gateway.ChannelReady = False
                PCD.Status = PCD_Status.PCD_OFFLINE
                Return False
            End If

            If PCD.TraceEvent Then AddNewEvent("Connection with SPS " & sCentralObjectName & " OK.")

            If PCD.Auto Then
                ' PcdRdStation overwrites stn with the station that the PCD reports.
                Ret_Long = PcdRdStation(NewConnection, stn)
                If Ret_Long = 0 Then
                    ' Reported stations below 0 or from 254 upwards become 0. For example, 254
                    ' gives SBus 0 and 12 gives SBus 12.
                    If stn < 0 Or stn >= 254 Then
                        PCD.SBus = 0
                    Else
                        PCD.SBus = stn
                    End If
                    If PCD.TraceRW Then AddNewEvent("PcdRdStation " & stn & " OK.")
                Else
                    COM_ERROR_HANDLER(Ret_Long)

                    Return False
                End If
            Else
                PCD.SBus = PCD.Station
            End If

            Return True
        Catch ex As Exception
            PCD.ErrMsg = "PCD_CONNECT_SCOM Error : __ " & ex.Message
            PCD.Connected = False
            Gateway.ChannelReady = False
            Return False
        Finally
            ' PCD.ErrMsg was cleared at the start, so a non-empty value means this call failed.
            ' Both the event and the error queue get the target name.
            If PCD.ErrMsg.Length <> 0 Then
                If PCD.TraceEvent Then AddNewEvent("Connection with SPS " & sCentralObjectName & " Aborted !")
                AddNewError("Connect with SPS " & sCentralObjectName & " Aborted : " & PCD.ErrMsg)
            End If
            PCDSemaphore.Release()
        End Try
    End Function

    'Close the COM channel used by the PCD
    Friend Function PCD_DISCONNECT_SCOM() As Boolean
        ' Disconnects the channel, then closes the port with the same handle, and clears
        ' PCD.Connected and Gateway.ChannelReady. Only a positive disconnect result counts as
        ' failure.
        Try
            PCDSemaphore.WaitOne()

            PCD.ErrMsg = ""

            ' While no setup has been loaded, the current directory is first moved to PG5AppsDir
            ' so that the DLL can be found.
            If Not DLLLoaded Then
                If Not MoveCurDirToPG5() Then
                    Return False
                End If
            End If

            Ret_Long = PcdDisconnectChannel(NewConnection, 0, 0)
            If Ret_Long > 0 Then
                COM_ERROR_HANDLER(Ret_Long)
                Return False
            End If

            Ret_Long = PcdComClose(NewConnection, 0, 0)

            PCD.Connected = False
            Gateway.ChannelReady = False

            Return True
        Catch ex As Exception
            PCD.ErrMsg = "PCD_DISCONNECT_SCOM Error : " & ex.Message
            PCD.Connected = False
            Gateway.ChannelReady = False

            Return False
        Finally
            PCDSemaphore.Release()
        End Try
    End Function

    'Set the number of the SPS connected on the sBus with the DRiver
    Friend Function PCD_SETSTATION_SCOM(stn As Integer) As Boolean
        ' Switches the S-Bus station on the open connection and confirms it by reading the CPU
        ' status. On failure, the previous station PCD.Station is set again, so the connection
        ' goes back to its former target, and False is returned.
        Dim status As Integer

        Try
            PCDSemaphore.WaitOne()

            PCD.ErrMsg = ""

            Ret_Long = PcdSetStation(NewConnection, stn)
            ' 100 ms pause between setting the station and the next DLL call. The restore below
            ' pauses the same way.
            System.Threading.Thread.Sleep(100)

            If Ret_Long = 0 Then
                Ret_Long = PcdRdStatus(NewConnection, 0, status)
                If Ret_Long = 0 Then
                    PCD.Status = status
                    If PCD.TraceEvent Then AddNewEvent("PcdSetStation " & stn & " OK.")
                    Return True
                End If
            End If

            If PCD.TraceEvent Then AddNewEvent("PcdSetStation " & stn & " Aborted.")
            ' Ret_Long holds the code of whichever of the two calls failed.
            COM_ERROR_HANDLER(Ret_Long)

            ' The result of restoring the old station is not checked.
            Ret_Long = PcdSetStation(NewConnection, PCD.Station)
            System.Threading.Thread.Sleep(100)

            Return False
        Catch ex As Exception
            PCD.ErrMsg = "PCD_SETSTATION_SCOM Error : " & ex.Message
            PCD.Connected = False
            Gateway.ChannelReady = False

            Return False
        Finally
            If PCD.ErrMsg.Length <> 0 Then
                AddNewError("PcdSetStation " & stn & " Error : " & PCD.ErrMsg)
            End If

            PCDSemaphore.Release()
        End Try
    End Function

    'Set the number of the SPS connected on the sBus with the Driver
    Friend Function PCD_SETIPSTATION_SCOM(stn As Long, IPAdd As String) As Boolean
        ' Like PCD_SETSTATION_SCOM, but addresses the station through IP text with PcdSetStationEx
        ' and does not restore anything on failure. A successful status read marks the PCD
        ' connected, and any DLL failure sets PCD_OFFLINE.
        Dim status As Integer

        Try
            PCDSemaphore.WaitOne()

            PCD.ErrMsg = ""

            Ret_Long = PcdSetStationEx(NewConnection, stn, IPAdd)

            If Ret_Long = 0 Then
                Ret_Long = PcdRdStatus(NewConnection, 0, status)
                If Ret_Long = 0 Then
                    PCD.Status = status
                    PCD.Connected = True
                Else
                    COM_ERROR_HANDLER(Ret_Long)

                    PCD.Status = PCD_Status.PCD_OFFLINE
                    Return False
                End If
            Else
                PCD.Status = PCD_Status.PCD_OFFLINE
                COM_ERROR_HANDLER(Ret_Long)

                Return False
            End If

            If PCD.TraceEvent Then AddNewEvent("Connect with SPS IP" & IPAdd & " OK.")
            Return True

        Catch ex As Exception
            PCD.ErrMsg = "PCD_SETIPSTATION_SCOM Error : " & ex.Message
            PCD.Connected = False
            Gateway.ChannelReady = False

            Return False
        Finally
            If PCD.ErrMsg.Length <> 0 Then
                If PCD.TraceEvent Then AddNewEvent("Connect with SPS IP " & IPAdd & " Aborted !")
                AddNewError("Connect with SPS IP " & IPAdd & " Aborted : " & PCD.ErrMsg)
            End If

            PCDSemaphore.Release()
        End Try
    End Function

    ''' <summary>
    ''' Opens a new connection to another IP address and station with the same steps as
    ''' PCD_CONNECT_SCOM, but never reads the station back: PCD.SBus takes PCD.Station directly.
    ''' sIPAddress is only read, although it is passed ByRef.
    ''' </summary>
    Friend Function changePCDConnection(ByRef sIPAddress As String, sbusStation As Integer) As Boolean
        Dim IPAdd As String
        Dim stn As Long
        Dim sCentralObjectName As String = ""

        Try
            PCDSemaphore.WaitOne()

            PCD.ErrMsg = ""
            ' A negative sbusStation keeps the station already configured, as in PCD_CONNECT_SCOM.
            stn = sbusStation
            IPAdd = sIPAddress

            If IsNothing(PCDOPENDATA) Then
                PCD.ErrMsg = "PG5 Connection Error : No PCDOPENDATA structure !"
                Return False
            End If
            If IPAdd.Length Then
                PCDOPENDATA.DeviceName = IPAdd
                sCentralObjectName = "IP : " & IPAdd & " STN : " & stn
            Else
                sCentralObjectName = "STN : " & stn
            End If

            If stn >= 0 Then
                PCDOPENDATA.ReqStation.SbusStation = stn
            End If

            PCD.Station = PCDOPENDATA.ReqStation.SbusStation
            PCD.IP = PCDOPENDATA.DeviceName

            NewConnection = 0
            Ret_Long = PcdConnectChannel(NewConnection, PCDOPENDATA, 0, 0)

            If Ret_Long = 0 Then
                PCD.Connected = True
            Else
                PCD.Connected = False
                Gateway.ChannelReady = False
                PCD.Status = PCD_Status.PCD_OFFLINE
                COM_ERROR_HANDLER(Ret_Long)
                Return False
            End If

            If PCD.TraceEvent Then AddNewEvent("Connection with SPS " & sCentralObjectName & " OK.")

            PCD.SBus = PCD.Station

            Return True

        Catch ex As Exception
            PCD.ErrMsg = "changePCDConnection Error : " & ex.Message
            PCD.Connected = False
            Gateway.ChannelReady = False

            Return False
        Finally
            If PCD.ErrMsg.Length <> 0 Then
                If PCD.TraceEvent Then AddNewEvent("Connection with SPS " & sCentralObjectName & " Aborted !")
                AddNewError("Connect with SPS " & sCentralObjectName & " Aborted : " & PCD.ErrMsg)
            End If

            PCDSemaphore.Release()
        End Try
    End Function

    'Read PCD Status with the Driver
    Friend Function PCD_READSTATUS_SCOM(ByRef newPCDStatus As Integer, Optional noError As Boolean = False) As Boolean
        ' Reads the status of CPU 0 into PCD.Status and newPCDStatus. On a failed read, both get
        ' PCD_OFFLINE. With noError True, the message still lands in PCD.ErrMsg but is not queued.
        Dim status As Integer

        Try
            PCDSemaphore.WaitOne()

            PCD.ErrMsg = ""

            If Not DLLLoaded Then
                If Not MoveCurDirToPG5() Then
                    Return False
                End If
            End If

            Ret_Long = PcdRdStatus(NewConnection, 0, status)

            If Ret_Long = 0 Then
                PCD.Status = status
                newPCDStatus = PCD.Status
            Else
                PCD.Status = PCD_Status.PCD_OFFLINE
                newPCDStatus = PCD.Status
                COM_ERROR_HANDLER(Ret_Long)
                Return False
            End If

            If PCD.TraceRW Then AddNewEvent("Read SPS Status OK. (" & PCD.Status.ToString() & ")")

            Return True

        Catch ex As Exception
            PCD.ErrMsg = "PCD_READSTATUS_SCOM Error : " & ex.Message
            PCD.Connected = False
            Gateway.ChannelReady = False

            Return False
        Finally
            If Not noError Then
                If PCD.ErrMsg.Length <> 0 Then
                    AddNewError(PCD.ErrMsg)
                End If
            End If

            PCDSemaphore.Release()
        End Try
    End Function

    ''' <summary>
    ''' Restarts the given CPU with PcdRestart, passing ColdWarmType 0. Only a positive result
    ''' counts as failure, and the error code text is prefixed after COM_ERROR_HANDLER has set it.
    ''' </summary>
    Friend Function PCD_RESTART_SCOM(ByVal CPU As Integer) As Boolean

        Try
            PCDSemaphore.WaitOne()

            PCD.ErrMsg = ""

            If Not DLLLoaded Then
                If Not MoveCurDirToPG5() Then
                    Return False
                End If
            End If

            Ret_Long = PcdRestart(NewConnection, CPU, 0)

            If Ret_Long > 0 Then
                COM_ERROR_HANDLER(Ret_Long)
                PCD.ErrMsg = "PCD Set Stop Error : " & PCD.ErrMsg
                Return False
            End If

            If PCD.TraceRW Then AddNewEvent("Set SPS in Restart OK.")
            Return True
        Catch ex As Exception
            PCD.ErrMsg = "PCD Set Restart Error : " & ex.Message
            Return False
        Finally
            If PCD.ErrMsg.Length <> 0 Then
                AddNewError(PCD.ErrMsg)
            End If
            PCDSemaphore.Release()
        End Try
    End Function

    ''' <summary>
    ''' Puts the given CPU in run with PcdRun. Only positive DLL results are failures.
    ''' </summary>
    Friend Function PCD_RUN_SCOM(ByVal CPU As Integer) As Boolean
        Try
            PCDSemaphore.WaitOne()

            PCD.ErrMsg = ""

            Ret_Long = PcdRun(NewConnection, CPU)
            If Ret_Long > 0 Then
                COM_ERROR_HANDLER(Ret_Long)
                Return False
            End If

            If PCD.TraceRW Then AddNewEvent("Set SPS to Run OK.")
            Return True

        Catch ex As Exception
            Return False
        Finally
            If PCD.ErrMsg.Length <> 0 Then AddNewError(PCD.ErrMsg)
            PCDSemaphore.Release()
        End Try
    End Function

    ''' <summary>
    ''' The same status read as PCD_READSTATUS_SCOM, but it only updates PCD.Status and always
    ''' queues a failure message.
    ''' </summary>
    Friend Function getSPSStatus() As Boolean
        Dim status As Integer

        Try
            PCDSemaphore.WaitOne()

            PCD.ErrMsg = ""

            If Not DLLLoaded Then
                If Not MoveCurDirToPG5() Then
                    Return False
                End If
            End If

            Ret_Long = PcdRdStatus(NewConnection, 0, status)

            If Ret_Long = 0 Then
                PCD.Status = status
            Else
                PCD.Status = PCD_Status.PCD_OFFLINE
                COM_ERROR_HANDLER(Ret_Long)
                Return False
            End If

            If PCD.TraceRW Then AddNewEvent("Read SPS Status OK. (" & PCD.Status.ToString() & ")")

            Return True

        Catch ex As Exception
            PCD.ErrMsg = "PCD_READSTATUS_SCOM Error : " & ex.Message
            PCD.Connected = False
            Gateway.ChannelReady = False

            Return False
        Finally

            If PCD.ErrMsg.Length <> 0 Then
                AddNewError(PCD.ErrMsg)
            End If

            PCDSemaphore.Release()
        End Try
    End Function

    Friend Function PCD_READFWVERSION_SCOM(ByRef sFW As String, ByRef sInfosTxt As String, NTSystem As Integer, Optional ByRef BooterVers As Integer = 0, Optional ByRef readBooterVers As Boolean = False) As Boolean
        ' Builds the firmware text. With NTSystem nonzero, it comes from the onboard info.
        ' Otherwise it comes from PcdRdVersion, optionally preceded by the booter version read
        ' from a register. sInfosTxt becomes "FW x" or "FW x By", and the return value is True
        ' only when the firmware read itself succeeded.
        Dim strBooterVersion As String = ""
        Dim readDone As Boolean = False

        Try
            PCDSemaphore.WaitOne()

            PCD.ErrMsg = ""
            sFW = ""

            ' An Integer used as a condition is True for any nonzero value.
            If NTSystem Then
                Dim PCD_INFO As PCD_ONBOARDINFO
                PCD_INFO = New PCD_ONBOARDINFO

                Ret_Long = PcdGetOnboardInfo(NewConnection, PCD_INFO)
                If Ret_Long > 0 Then
                    COM_ERROR_HANDLER(Ret_Long)
                Else
                    ' UTF7 decoding of the fixed 16-byte field. Null bytes become spaces and are
                    ' then trimmed, so a short version leaves no padding.
                    sFW = System.Text.Encoding.UTF7.GetString(PCD_INFO.szFWVersion)
                    sFW = sFW.Replace(vbNullChar, " ").Trim
                    sInfosTxt = "FW " & sFW
                    readDone = True

                End If
            Else
                If readBooterVers Then
                    Dim c As RegisterToBytes

                    ' ReDim PCDRegister(1) makes two elements, enough for the one register read.
                    ReDim PCDRegister(1)
                    ' Type 82 with address 67 is read as one register.
                    Ret_Long = PcdRdRTC(NewConnection, 82, 67, 1, PCDRegister(0))

                    If Ret_Long = 0 Then
                        ' The 32-bit register is split most significant byte first, so 0x31323334
                        ' gives Char0..Char3 = 0x31, 0x32, 0x33, 0x34. It is taken unsigned, so a
                        ' top byte of 0x80 or more stays a byte.
                        Dim uReg As Long = PCDRegister(0) And &HFFFFFFFFL
                        ' The divisors are Doubles, and \ truncates the result, so each expression
                        ' yields a whole byte value from 0 to 255.
                        c.Char0 = CByte(uReg \ (256 ^ 3))
                        c.Char1 = CByte((uReg Mod (256 ^ 3)) \ (256 ^ 2))
                        c.Char2 = CByte((uReg Mod (256 ^ 2)) \ 256)
                        c.Char3 = CByte(uReg Mod 256)

                        ' All four bytes must be ASCII digits, 48 to 57. For example, bytes 0x30,
                        ' 0x31, 0x30, 0x35 give "0105" and BooterVers 105. Anything else gives 0.
                        If c.Char0 >= 48 And c.Char0 < 58 And c.Char1 >= 48 And c.Char1 < 58 And c.Char2 >= 48 And c.Char2 < 58 And c.Char3 >= 48 And c.Char3 < 58 Then
                            strBooterVersion = Chr(c.Char0) & Chr(c.Char1) & Chr(c.Char2) & Chr(c.Char3)
                            BooterVers = CInt(strBooterVersion)
                        Else
                            BooterVers = 0
                        End If
                    End If
                End If

                Dim fw As PCD_sFW
                ' Starts as an empty string before the DLL fills the inline buffer.
                fw.fw = ""

                Ret_Long = PcdRdVersion(NewConnection, fw)
                If Ret_Long = 0 Then
                    ' Keeps characters 6 to 8 of the returned text, so ABCDE123 gives 123. A reply
                    ' shorter than 8 characters throws, and the Catch below handles it.
                    sFW = fw.fw.Substring(5, 3)
                    readDone = True
                End If
                ' This text is built even when PcdRdVersion failed, in which case sFW is empty.
                If readBooterVers Then
                    sInfosTxt = "FW " & sFW & " B" & BooterVers
                Else
                    sInfosTxt = "FW " & sFW
                End If

            End If

            Return readDone

        Catch ex As Exception
            PCD.ErrMsg = "PCD_READFWVERSION_SCOM Error : " & ex.Message
            PCD.Connected = False
            Gateway.ChannelReady = False

            Return False
        Finally
            If PCD.ErrMsg.Length <> 0 Then
                AddNewError(PCD.ErrMsg)
            End If
            PCDSemaphore.Release()
        End Try
    End Function

    'compare the 2 version passed in parameter check if firmware has to be updated
    Friend Function needVersionUpdate(ByVal sVersion1 As String, ByVal sVersion2 As String) As Boolean
        ' Returns True when sVersion1 is lower than sVersion2, comparing dot-separated parts as
        ' numbers from the left until one differs. For example, 1.10 against 1.9 gives False, 1.2
        ' against 1.3 gives True, and 1.2 against 1.2.1 gives False because the extra part is
        ' never compared.
        Try
            Dim countAdr As Integer
            Dim lAddr1 As Integer
            Dim lAddr2 As Integer

            Dim vers1() As String = sVersion1.Split(".")
            Dim vers2() As String = sVersion2.Split(".")

            ' The loop runs over the parts of sVersion1, and parts of sVersion2 beyond that count
            ' are skipped.
            For countAdr = 0 To (vers1.Length - 1)
                If countAdr < vers2.Length Then
                    ' Val reads the leading number and gives 0 for non-numeric text, so "2a"
                    ' counts as 2.
                    lAddr1 = Val(vers1(countAdr))
                    lAddr2 = Val(vers2(countAdr))

                    If lAddr1 > lAddr2 Then
                        Return False
                    ElseIf lAddr1 < lAddr2 Then
                        Return True
                    End If
                End If
            Next

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes PG5AppsDir the current directory after checking that ScommDll52.dll is there. The
    ''' Declare statements name their DLLs without a path, and Windows includes the current
    ''' directory in its DLL search. When the file is missing, a message box is shown, DLLLoaded and
    ''' PCD.AutoConn are cleared, and False is returned.
    ''' </summary>
    Private Function MoveCurDirToPG5() As Boolean
        Try

            If Not System.IO.File.Exists(PG5AppsDir & "\ScommDll52.dll") Then
                PCD.ErrMsg = "No PG5 ScommDll found !" & vbCrLf & "Looking in: " & PG5AppsDir
                MessageBox.Show(PCD.ErrMsg, DisplayName,
                                     MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
                DLLLoaded = False
                PCD.AutoConn = 0

                Return False
            End If

            If CurDir() <> PG5AppsDir Then
                ' Skips the change when PG5AppsDir is empty or a single character.
                If Len(PG5AppsDir) > 1 Then
                    ' ChDir does not change the current drive, so the drive letter is switched
                    ' first.
                    ChDrive(Left(PG5AppsDir, 1))
                    ChDir(PG5AppsDir)
                End If
            End If

            Return True

        Catch ex As Exception
            PCD.ErrMsg = "MoveCurDirToPG5 function Error : " & ex.Message
            MessageBox.Show(PCD.ErrMsg, DisplayName,
                                 MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            PCD.AutoConn = 0

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps a DLL result code to PCD.ErrMsg and PCD.Connected. OK, NAK, BCCERR, CODESIZE through
    ''' NOCHGEXT, and COMBUSY set Connected True, and the other listed codes set it False. Unlisted
    ''' codes leave PCD.ErrMsg unchanged and set Connected False. Whenever Connected ends False,
    ''' Gateway.ChannelReady is cleared too. For example, 6 gives " PCD_NORESP" with both flags
    ''' False.
    ''' </summary>
    Private Sub COM_ERROR_HANDLER(ByVal resp As Long)
        Select Case resp
            Case PCD_OK
                PCD.ErrMsg = "PCD_OK!"
                PCD.Connected = True
            Case PCD_NAK
                PCD.ErrMsg = " PCD_NAK"
                PCD.Connected = True
            Case PCD_COMERR
                PCD.ErrMsg = " PCD_COMERR"
                PCD.Connected = False
            Case PCD_BCCERR
                PCD.ErrMsg = " PCD_BCCERR"
                PCD.Connected = True
            Case PCD_INVALID
                PCD.ErrMsg = " PCD_INVALID"
                PCD.Connected = False
            Case PCD_P8CONN
                PCD.ErrMsg = " PCD_P8CONN"
                PCD.Connected = False
            Case PCD_NORESP
                PCD.ErrMsg = " PCD_NORESP"
                PCD.Connected = False
            Case PCD_NODCD
                PCD.ErrMsg = " PCD_NODCD"
                PCD.Connected = False
            Case PCD_INUSE
                PCD.ErrMsg = " PCD_INUSE"
                PCD.Connected = False
            Case PCD_BADPARM
                PCD.ErrMsg = " PCD_BADPARM"
                PCD.Connected = False
            Case PCD_VERIFERR
                PCD.ErrMsg = " PCD_VERIFERR"
                PCD.Connected = False
            Case PCD_OUTOFMEM
                PCD.ErrMsg = " PCD_OUTOFMEM"
                PCD.Connected = False
            Case PCD_WRONGCPU
                PCD.ErrMsg = " PCD_WRONGCPU"
                PCD.Connected = False
            Case PCD_NOCPU
                PCD.ErrMsg = " PCD_NOCPU"
                PCD.Connected = False
            Case PCD_UNKNOWN
                PCD.ErrMsg = " PCD_UNKNOWN"
                PCD.Connected = False
            Case PCD_DIFF
                PCD.ErrMsg = " PCD_DIFF"
                PCD.Connected = False
            Case PCD_CANTOPEN
                PCD.ErrMsg = " PCD_CANTOPEN"
                PCD.Connected = False
            Case PCD_WRERROR
                PCD.ErrMsg = " PCD_WRERROR"
                PCD.Connected = False
            Case PCD_RDERROR
                PCD.ErrMsg = " PCD_RDERROR"
                PCD.Connected = False
            Case PCD_BADFILE
                PCD.ErrMsg = " PCD_BADFILE"
                PCD.Connected = False
            Case PCD_CSERROR
                PCD.ErrMsg = " PCD_CSERROR"
                PCD.Connected = False
            Case PCD_BADHDR
                PCD.ErrMsg = " PCD_BADHDR"
                PCD.Connected = False
            Case PCD_CODESIZE
                PCD.ErrMsg = " PCD_CODESIZE"
                PCD.Connected = True
            Case PCD_TEXTSIZE
                PCD.ErrMsg = " PCD_TEXTSIZE"
                PCD.Connected = True
            Case PCD_EXTSIZE
                PCD.ErrMsg = " PCD_EXTSIZE"
                PCD.Connected = True
            Case PCD_NOTINIT
                PCD.ErrMsg = " PCD_NOTINIT"
                PCD.Connected = True
            Case PCD_EPROM
                PCD.ErrMsg = " PCD_EPROM"
                PCD.Connected = True
            Case PCD_CANCEL
                PCD.ErrMsg = " PCD_CANCEL"
                PCD.Connected = True
            Case PCD_NOTDEF
                PCD.ErrMsg = " PCD_NOTDEF"
                PCD.Connected = True
            Case PCD_RUNNING
                PCD.ErrMsg = " PCD_RUNNING"
                PCD.Connected = True
            Case PCD_NOTPROG
                PCD.ErrMsg = " PCD_NOTPROG"
                PCD.Connected = True
            Case PCD_NOCHGEXT
                PCD.ErrMsg = " PCD_NOCHGEXT"
                PCD.Connected = True
            Case PCD_NOTOPEN
                PCD.ErrMsg = " PCD_NOTOPEN"
                PCD.Connected = False
            Case PCD_COMBUSY
                PCD.ErrMsg = " PCD_COMBUSY"
                PCD.Connected = True
            Case PCD_LOCKED
                PCD.ErrMsg = " PCD_LOCKED"
                PCD.Connected = False
            Case Else
                PCD.Connected = False
        End Select

        ' Applies to the Case Else as well, so any unknown code also clears the channel's ready
        ' state.
        If Not PCD.Connected Then
            Gateway.ChannelReady = False
        End If
    End Sub

    ''' <summary>
    ''' Checks the data block at Gateway.Connector.DBAddress: reads its first 10 items, requires
    ''' item 0 to equal the fixed value 1297040451 and item 1, the buffer version, to reach
    ''' minDBVers, then builds Gateway.Driver and its settings from items 2 to 9. It then records
    ''' firmware and hardware text and requires CPU status RUN or CRUN.
    ''' </summary>
    Friend Function ModLink_TestDB() As Boolean
        Dim PCDstatus As Integer
        Dim sInfos As String = ""
        Try
            ' Ten elements for the ten items read from offset 0.
            ReDim PCDRegister(9)

            Ret_Long = PcdRdDBItem(NewConnection, Gateway.Connector.DBAddress, 0, 10, PCDRegister(0))
            If Ret_Long = 0 Then
                If PCDRegister(0) = 1297040451 Then
                    Gateway.Buffer = New ModLink_Buffer(PCDRegister(1))
                    ' A version below minDBVers stops before any driver object is built.
                    If Gateway.Buffer.Version < minDBVers Then
                        PCD.ErrMsg = "Invalid Buffer versions " & Gateway.Buffer.Version & " < min. DB buffer version " & minDBVers
                        newLogEvent(LogTypes.COMM, PCD.ErrMsg, "")
                        Return False
                    Else
                        ' Gateway.Driver and its settings are replaced on each successful test.
                        Gateway.Driver = New ModLink_Driver(PCDRegister(2))
                        ' Item 4 is passed to the settings constructor first and item 3 second.
                        Gateway.Driver.Settings = New ModLink_DriverSettings(PCDRegister(4), PCDRegister(3))
                        Gateway.Driver.Settings.Baud = PCDRegister(5)
                        Gateway.Driver.Settings.setBitSettings(PCDRegister(6))
                        Gateway.Driver.Settings.TimeoutMS = PCDRegister(7)
                        Gateway.Driver.Settings.Retries = PCDRegister(8)
                        Gateway.Driver.Settings.SetMode(PCDRegister(9))

                        Dim PCD_INFO As PCD_ONBOARDINFO
                        PCD_INFO = New PCD_ONBOARDINFO

                        Ret_Long = PcdGetOnboardInfo(NewConnection, PCD_INFO)
                        ' A failed onboard read only records the error. The test goes on to the
                        ' status check.
                        If Ret_Long > 0 Then
                            COM_ERROR_HANDLER(Ret_Long)
                        Else
                            sInfos = System.Text.Encoding.UTF7.GetString(PCD_INFO.szFWVersion)
                            PCD.Firmware = sInfos.Replace(vbNullChar, " ").Trim
                            sInfos = System.Text.Encoding.UTF7.GetString(PCD_INFO.szSystemName)
                            PCD.Hardware = sInfos.Replace(vbNullChar, " ").Trim
                        End If

                        Ret_Long = PcdRdStatus(NewConnection, 0, PCDstatus)
                        If Ret_Long = 0 Then
                            PCD.Status = PCDstatus
                            ' The empty Then branch lets only these two states continue to the
                            ' True result.
                            If PCD.Status = PCD_Status.PCD_CRUN Or PCD.Status = PCD_Status.PCD_RUN Then

                            Else
                                PCD.ErrMsg = "PCD is not in Run, can not get handshake"
                                newLogEvent(LogTypes.COMM, PCD.ErrMsg, "")
                                Return False
                            End If
                        Else
                            COM_ERROR_HANDLER(Ret_Long)
                            Return False
                        End If

                        Return True

                    End If

                Else
                    PCD.ErrMsg = "Invalid DB " & Gateway.Connector.DBAddress
                    newLogEvent(LogTypes.COMM, PCD.ErrMsg, "")
                End If

            Else
                COM_ERROR_HANDLER(Ret_Long)
            End If

            ' Reached after a wrong value in item 0 or a failed read. Both mark the channel not
            ' ready.
            Gateway.ChannelReady = False
            Return False

        Catch ex As Exception
            PCD.ErrMsg = "ModLink_TestDB Error : " & Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the handshake word to ChannelReady. 100 requests readiness and waits for 101, 101 is
    ''' already ready, 103 polls for up to about 3 seconds, and 199 is fatal. Every other value is
    ''' taken as ready, unless the handshake could not be read.
    ''' </summary>
    Friend Function ModLink_SetReady() As Boolean
        Try
            Select Case ModLink_GetHandshake()

                Case PCD_HSDriver.Free
                    Gateway.ChannelReady = setRequestStatus()

                Case PCD_HSDriver.Ready
                    Gateway.ChannelReady = True

                Case PCD_HSDriver.Busy
                    Gateway.ChannelReady = waitReadyStatus(30)

                Case PCD_HSDriver.FatalError
                    PCD.ErrMsg = "PCD Driver fatal error code !"
                    Gateway.ChannelReady = False

                Case Else
                    ' Ret_Long still holds the code of the handshake read inside
                    ' ModLink_GetHandshake, so an unknown value counts as ready only when that
                    ' read returned 0.
                    Gateway.ChannelReady = (Ret_Long = 0)
            End Select

            Return Gateway.ChannelReady

        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function waitReadyStatus(iS_10 As Integer) As Boolean
        Try
            ' Runs iS_10+1 times at 100 ms each, so 30 gives 31 polls, about 3.1 s.
            ' The message reports iS_10/10 seconds.
            For count = 0 To iS_10
                ' DoEvents keeps the window message queue served while the thread sleeps between
                ' polls.
                Application.DoEvents()
                Threading.Thread.Sleep(100)
                If ModLink_GetHandshake() = PCD_HSDriver.Ready Then
                    Return True
                End If
            Next
            PCD.ErrMsg = "DB Handshake is not ready after " & (iS_10 / 10) & " sec."
            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes RequestLink into the handshake item, then polls every 250 ms until the driver reports
    ''' Ready. The counter gives up once it passes 80, that is after 81 sleeps or about 20.25 s. A
    ''' failed write returns False at once, and a failed read counts as not ready.
    ''' </summary>
    Private Function setRequestStatus() As Boolean
        Try

            If Not ModLink_SetHandshake(PCD_HSClient.RequestLink) Then
                Return False
            End If

            Dim IS_25 As Integer = 0

            While ModLink_GetHandshake() <> PCD_HSDriver.Ready
                Application.DoEvents()
                Threading.Thread.Sleep(250)
                IS_25 += 1
                If IS_25 > 80 Then
                    PCD.ErrMsg = "DB Handshake is not ready after 20 seconds."

                    Return False
                End If
            End While

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Packs up to 32 bits into an Integer with BitArray.CopyTo. Bit 0 of the array becomes the
    ''' least significant bit, so bits 0 and 3 set give 9, and bit 31 set makes the value negative.
    ''' </summary>
    Private Function getIntFromBitArray(ByVal bitArray As BitArray) As Integer
        If bitArray.Length > 32 Then
            Throw New ArgumentException("Argument length shall be at most 32 bits.")
        End If

        Dim array(0) As Integer
        bitArray.CopyTo(array, 0)
        Return array(0)
    End Function

    ''' <summary>
    ''' Sends one Modbus request through the data block in three writes: the payload (byte count,
    ''' then packed data) from offset 31, nine header items from offset 17, and finally ModSndReq
    ''' into the handshake item at offset 16. Each write happens only after the previous one
    ''' returned 0, so the handshake is written last. Unsupported functions return False before any
    ''' write.
    ''' </summary>
    Friend Function SetModbusRequest(ByRef sendRequest As ClassModbusRequest) As Boolean
        Dim dataSize As Integer
        Dim byteSize As Integer
        Dim nextInt As Integer
        Dim msIndex As Integer
        Try
            Select Case sendRequest.ModFunction
                ' Read functions carry no data, so the payload is only the byte count 0.
                Case ModbusFunctions.RdCoil, ModbusFunctions.RdDiscInput, ModbusFunctions.RdHoldingR, ModbusFunctions.RdInputR
                    dataSize = 0
                    byteSize = 0
                    ReDim PCDRegister(dataSize)

                ' One coil: a nonzero value is sent as &HFF000000, with the top byte set, and zero
                ' is sent as 0.
                Case ModbusFunctions.WrSingleCoil
                    dataSize = 1
                    byteSize = 1
                    ReDim PCDRegister(dataSize)

                    If sendRequest.EditValues(0) = 0 Then
                        PCDRegister(1) = 0

                    Else
                        PCDRegister(1) = &HFF000000
                    End If

                ' Coils are packed 32 to an item. For MediaRange 10, byteSize is 10 \ 8 + 1 = 2,
                ' dataSize is (2 + 4) \ 4 = 1, and bits 0 to 9 of item 1 come from EditValues 0 to
                ' 9.
                Case ModbusFunctions.WrMultiCoil
                    byteSize = (sendRequest.MediaRange \ 8) + 1
                    dataSize = (byteSize + 4) \ 4

                    ReDim PCDRegister(dataSize)

                    For i As Integer = 0 To (dataSize - 1)
                        Dim iRegister As Integer = &H0
                        ' Each item starts from a zero 32-bit BitArray. Bit j of item i comes from
                        ' EditValues(j + 32 * i), so i = 1, j = 2 reads EditValues(34), and values
                        ' past MediaRange stay 0.
                        Dim bArray As New BitArray(New Integer() {iRegister})

                        For j As Integer = 0 To 31
                            msIndex = j + (i * 32)

                            If msIndex < sendRequest.MediaRange Then
                                If sendRequest.EditValues(msIndex) > 0 Then
                                    bArray.Set(j, True)
                                End If
                            End If
                        Next
                        ' The word's bits go through ReverseBitArray before being packed into an
                        ' Integer, and the result is stored one slot after the byte count.
                        ReverseBitArray(bArray)
                        nextInt = getIntFromBitArray(bArray)
                        PCDRegister(i + 1) = nextInt
                    Next

                ' One holding register: the 16-bit value goes into the upper half of the item, so
                ' 5 becomes &H00050000.
                Case ModbusFunctions.WrSingleHR
                    byteSize = 2
                    dataSize = 1

                    ReDim PCDRegister(dataSize)
                    nextInt = sendRequest.EditValues(0)
                    nextInt = nextInt << 16
                    PCDRegister(1) = nextInt

                ' Two registers per item, the first one high. With MediaRange 3 and values 10, 20,
                ' 30, byteSize is 6. dataSize is 3 / 2 + 1 = 2.5, which converts to 2 under
                ' round-half-to-even. Item 1 becomes &H000A0014 and item 2 becomes &H001E0000.
                Case ModbusFunctions.WrMultiHR, ModbusFunctions.RdWrMultiHR
                    byteSize = sendRequest.MediaRange * 2
                    dataSize = (sendRequest.MediaRange / 2) + 1
                    ReDim PCDRegister(dataSize)

                    Dim allValuesDefined As Boolean = True
                    nextInt = 0
                    For counter = 0 To sendRequest.MediaRange - 1
                        If counter Mod 2 = 0 Then
                            nextInt = sendRequest.EditValues(counter)

                            If counter = sendRequest.MediaRange - 1 Then
                                If sendRequest.EditValues.ContainsKey(counter) Then
                                    ' With an odd count, the last register sits alone in the high
                                    ' half, and the low half stays zero.
                                    PCDRegister((counter \ 2) + 1) = nextInt << 16
                                Else
                                    allValuesDefined = False
                                End If
                            End If
                        Else
                            nextInt = nextInt << 16
                            ' And 65535 keeps only the low 16 bits, so -1 adds &HFFFF rather than
                            ' sign bits over the high register.
                            nextInt = nextInt Or (sendRequest.EditValues(counter) And 65535)

                            If sendRequest.EditValues.ContainsKey(counter) Then
                                PCDRegister((counter \ 2) + 1) = (nextInt)
                            Else
                                allValuesDefined = False
                            End If
                        End If

                    Next
                    If Not allValuesDefined Then

                    End If



                Case Else
                    byteSize = 0
                    dataSize = 0
                    Return False

            End Select

            ' Item 0 of the payload is the byte count. dataSize + 1 items are written so that the
            ' count is included.
            PCDRegister(0) = byteSize
            Ret_Long = PcdWrDBItem(NewConnection, Gateway.Connector.DBAddress, 31, dataSize + 1, PCDRegister(0))

            If Ret_Long = 0 Then
                ReDim PCDRegister(8)

                PCDRegister(0) = 0
                PCDRegister(1) = 0
                PCDRegister(2) = 0
                PCDRegister(3) = 0
                ' When the request has no IP text, 0 is sent in its place.
                If sendRequest.IPAddress.Length > 0 Then
                    PCDRegister(4) = sendRequest.iIPAddress
                Else
                    PCDRegister(4) = 0
                End If

                PCDRegister(5) = sendRequest.DeviceID
                PCDRegister(6) = sendRequest.ModFunction
                ' The start address sent is MediaAddress plus MediaOffset.
                PCDRegister(7) = sendRequest.MediaAddress + sendRequest.MediaOffset
                PCDRegister(8) = sendRequest.MediaRange

                ' Items 17 to 20 are written as zero, followed by the IP, device id, function
                ' code, address and range in items 21 to 25.
                Ret_Long = PcdWrDBItem(NewConnection, Gateway.Connector.DBAddress, 17, 9, PCDRegister(0))

                If Ret_Long = 0 Then
                    ReDim PCDRegister(0)
                    PCDRegister(0) = PCD_HSClient.ModSndReq
                    ' A failure of this last write returns False without going through
                    ' COM_ERROR_HANDLER.
                    Ret_Long = PcdWrDBItem(NewConnection, Gateway.Connector.DBAddress, 16, 1, PCDRegister(0))
                    If Ret_Long <> 0 Then
                        Return False
                    End If
                    Return True
                Else
                    COM_ERROR_HANDLER(Ret_Long)
                End If

            Else
                COM_ERROR_HANDLER(Ret_Long)
            End If

            Return False

        Catch ex As Exception
            PCD.ErrMsg = "SetModbusRequest Error : " & Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes ChangePortSettings into handshake item 16 together with timeout, retries, baud and
    ''' bit settings in items 17 to 20, all in one five-item write. ModLink_GetPortSettings reads
    ''' the same four values back from item 17 in the same order.
    ''' </summary>
    Friend Function SetModLinkChannelSettings(ByRef modifSettings As ModLink_DriverSettings) As Boolean
        Try
            ReDim PCDRegister(4)

            PCDRegister(0) = PCD_HSClient.ChangePortSettings
            PCDRegister(1) = modifSettings.TimeoutMS
            PCDRegister(2) = modifSettings.Retries
            PCDRegister(3) = modifSettings.Baud
            PCDRegister(4) = modifSettings.BitSettingsInt

            Ret_Long = PcdWrDBItem(NewConnection, Gateway.Connector.DBAddress, 16, 5, PCDRegister(0))
            If Ret_Long = 0 Then
                Return True
            Else
                COM_ERROR_HANDLER(Ret_Long)
                Return False
            End If

        Catch ex As Exception
            PCD.ErrMsg = "SetModLinkChannelSettings Error : " & Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads two items from offset 32 into iError and iArgument. iError stays -1 and iArgument 0
    ''' when the read fails.
    ''' </summary>
    Friend Function GetModbusError(ByRef iError As Integer, ByRef iArgument As Integer) As Boolean
        Try
            iError = -1
            iArgument = 0
            ReDim PCDRegister(1)
            Ret_Long = PcdRdDBItem(NewConnection, Gateway.Connector.DBAddress, 32, 2, PCDRegister(0))
            If Ret_Long = 0 Then
                iError = PCDRegister(0)
                iArgument = PCDRegister(1)
                Return True
            Else
                COM_ERROR_HANDLER(Ret_Long)
                Return False
            End If

        Catch ex As Exception
            PCD.ErrMsg = "GetModbusError Error : " & Err.Description
            Return False
        End Try

    End Function

    Friend Function ModLink_GetHandshake() As Long
        Try
            ReDim PCDRegister(1)
            ' A failed read returns 0, never one of the handshake values tested in
            ' ModLink_SetReady, and leaves its error in Ret_Long.
            Ret_Long = PcdRdDBItem(NewConnection, Gateway.Connector.DBAddress, 16, 1, PCDRegister(0))
            If Ret_Long = 0 Then
                Return CLng(PCDRegister(0))

            Else
                COM_ERROR_HANDLER(Ret_Long)

            End If

            Return 0

        Catch ex As Exception
            PCD.ErrMsg = "ModLink_GetHandshake Error : " & Err.Description
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Writes newValue straight into the handshake item at offset 16. setRequestStatus uses it to
    ''' post RequestLink.
    ''' </summary>
    Friend Function ModLink_SetHandshake(newValue As Integer) As Boolean
        Try
            Ret_Long = PcdWrDBItem(NewConnection, Gateway.Connector.DBAddress, 16, 1, newValue)
            If Ret_Long = 0 Then
                Return True

            Else
                COM_ERROR_HANDLER(Ret_Long)

                Return False
            End If

        Catch ex As Exception
            PCD.ErrMsg = "ModLink_SetHandshake Error : " & Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes newValue into item 17, the first slot of the area that SetModbusRequest fills with
    ''' its header and that ModLink_GetPortSettings reads as the timeout.
    ''' </summary>
    Friend Function ModLink_SetTimeout(newValue As Integer) As Boolean
        Try
            Ret_Long = PcdWrDBItem(NewConnection, Gateway.Connector.DBAddress, 17, 1, newValue)
            If Ret_Long = 0 Then
                Return True

            Else
                COM_ERROR_HANDLER(Ret_Long)

                Return False
            End If

        Catch ex As Exception
            PCD.ErrMsg = "ModLink_SetTimeout Error : " & Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads 32 items from offset 31. Item 0 is the length returned in iLen, and items 1 to 30 are
    ''' unpacked into data most significant byte first, 120 bytes in all, so data must already hold
    ''' at least 120 bytes.
    ''' </summary>
    Friend Function ModLink_GetData(ByRef iLen As Integer, ByRef data() As Byte) As Boolean
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Try
            ReDim PCDRegister(31)

            Ret_Long = PcdRdDBItem(NewConnection, Gateway.Connector.DBAddress, 31, 32, PCDRegister(0))
            If Ret_Long = 0 Then
                iLen = PCDRegister(0)
                k = 0
                For j = 1 To 30
                    Dim b(3) As Byte
                    ' BitConverter.GetBytes returns bytes in machine order. On a little-endian
                    ' machine, writing them back to front turns &H01020304 into data bytes 01 02
                    ' 03 04.
                    b = BitConverter.GetBytes(PCDRegister(j))

                    For m = 0 To 3
                        data((k) + (3 - m)) = b(m)
                    Next
                    k = k + 4
                Next

                Return True

            Else
                COM_ERROR_HANDLER(Ret_Long)
            End If

            Return False

        Catch ex As Exception
            PCD.ErrMsg = "ModLink_GetHandshake Error : " & Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads timeout, retries, baud and bit settings from items 17 to 20 into settings, through the
    ''' same slots SetModLinkChannelSettings writes.
    ''' </summary>
    Friend Function ModLink_GetPortSettings(ByRef settings As ModLink_DriverSettings) As Boolean
        Dim BitSettings As Integer

        Try
            ReDim PCDRegister(4)

            Ret_Long = PcdRdDBItem(NewConnection, Gateway.Connector.DBAddress, 17, 5, PCDRegister(0))
            If Ret_Long = 0 Then
                settings.TimeoutMS = PCDRegister(0)
                settings.Retries = PCDRegister(1)
                settings.Baud = PCDRegister(2)
                BitSettings = PCDRegister(3)
                settings.setBitSettings(BitSettings)

                Return True

            Else
                COM_ERROR_HANDLER(Ret_Long)

                Return False
            End If

        Catch ex As Exception
            PCD.ErrMsg = "ModLink_GetPortSettings Error : " & Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Raises NewPG5Event at INFO level. Exceptions thrown by handlers are swallowed here.
    ''' </summary>
    Private Sub AddNewEvent(sEvent As String)
        Try
            RaiseEvent NewPG5Event(LogTypes.INFO, sEvent)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Queues "&lt;time&gt; - &lt;message&gt;" into PG5ErrorsQueue when it exists. Otherwise the
    ''' message is dropped, and exceptions are swallowed.
    ''' </summary>
    Private Sub AddNewError(sError As String)
        Try
            If Not IsNothing(PG5ErrorsQueue) Then
                PG5ErrorsQueue.Enqueue(Now() & " - " & sError)
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
