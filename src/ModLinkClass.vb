''' <summary>
''' Holds the settings of one link: a flag for whether it is on, a list of known connectors, the
''' active connector, channel data, and buffer and driver objects that carry integer versions. The
''' constructor fills every property with an empty or zero placeholder, so none of them is Nothing
''' after construction. Each connector builds its display names from its channel type and number.
''' The driver turns its packed integer version into dotted text. Its settings turn serial bit
''' formats into three-digit integer codes and back.
''' </summary>
Public Class ClassModLink
    Friend Property Enabled As Boolean
    Friend Property connectors As List(Of ModLink_Connector)
    Friend Property ChannelReady As Boolean
    Friend Property Connector As ModLink_Connector
    Friend Property ChannelType As String
    Friend Property Baudrate As Integer
    Friend Property DriverVers As Integer
    Friend Property BufferVers As Integer
    Friend Property Timeout As Integer
    Friend Property Buffer As ModLink_Buffer
    Friend Property Driver As ModLink_Driver
    Public Sub New()
        Me.Enabled = False
        Me.connectors = New List(Of ModLink_Connector)
        Me.ChannelReady = False
        ' The default connector is serial with number 0, so its NameShort reads "SL0" until the
        ' caller changes it.
        Me.Connector = New ModLink_Connector(ModLink_ChannelTypes.Serial)
        Me.ChannelType = ""
        Me.Baudrate = 0
        Me.DriverVers = 0
        Me.BufferVers = 0
        Me.Timeout = 0
        Me.Buffer = New ModLink_Buffer(0)
        Me.Driver = New ModLink_Driver(0)
    End Sub
End Class


Class ModLink_Connector
    Property Number As Integer
    ''' <summary>
    ''' ChannelType is a public read-only field set only by the constructor, so it stays fixed and
    ''' both name properties always branch the same way.
    ''' </summary>
    Public ReadOnly ChannelType As ModLink_ChannelTypes
    ReadOnly Property NameShort As String
        Get
            ' For example, an IP connector numbered 3 gives "IP3", and a channel type outside the
            ' two cases gives "??3".
            Select Case Me.ChannelType
                Case ModLink_ChannelTypes.Serial
                    Return "SL" & Me.Number
                Case ModLink_ChannelTypes.IP
                    Return "IP" & Me.Number
                Case Else
                    Return "??" & Me.Number
            End Select
        End Get
    End Property

    ReadOnly Property Name
        Get
            Select Case Me.ChannelType
                Case ModLink_ChannelTypes.Serial
                    Return "Serial port " & Me.Number
                Case ModLink_ChannelTypes.IP
                    Return "IP channel " & Me.Number
                Case Else
                    Return "Unknown channel " & Me.Number
            End Select
        End Get
    End Property

    Property DBAddress As Integer 'positive value if exists in DB

    Public Sub New(Type As ModLink_ChannelTypes)
        Me.ChannelType = Type
        Me.Number = 0
        ' -1 is used here as the value for a connector that is not in the database.
        Me.DBAddress = -1
    End Sub
End Class

Public Class ModLink_Buffer


    ReadOnly Property Version As Integer

    Public Sub New(iVersion As Integer)
        ' Version has no setter, so it can be set only through its backing field during
        ' construction.
        _Version = iVersion
    End Sub

End Class

Public Class ModLink_Driver


    ReadOnly Property Version As String
        Get
            ' The integer packs major, minor and patch as groups of three decimal digits. For
            ' example, 2015007 gives 2, then 15007 \ 1000 = 15, then 7 padded to "007", so the
            ' text is "2.15.007". A value of 0 gives "0.0.000".
            Dim version1 As Integer = Me.VersionInt \ 1000000
            Dim version2 As Integer = (Me.VersionInt Mod 1000000) \ 1000
            Dim version3 As Integer = Me.VersionInt Mod 1000

            Return version1 & "." & version2 & "." & version3.ToString("D3")
        End Get
    End Property

    ReadOnly Property VersionInt As Integer

    Property Settings As ModLink_DriverSettings

    Public Sub New(iVersion As Integer)
        _VersionInt = iVersion
        Me.Settings = New ModLink_DriverSettings
    End Sub
End Class

Public Class ModLink_DriverSettings

    Friend ReadOnly Property Type As DriverTypes
    Friend ReadOnly Property Mode As DriverModes
    Friend ReadOnly Property Channel As Integer
    Friend Property Baud As DriverBaudrates
    Friend Property BitSettings As ModUART
    ''' <summary>
    ''' The code is 8 for data bits, then 0, 1 or 2 for none, odd or even parity, then the stop bit
    ''' count. Any other value, including undefined after the default constructor, reports 801.
    ''' </summary>
    Friend ReadOnly Property BitSettingsInt As Integer
        Get
            Select Case Me.BitSettings
                Case ModUART.u8N1
                    Return 801
                Case ModUART.u8O1
                    Return 811
                Case ModUART.u8E1
                    Return 821
                Case ModUART.u8N2
                    Return 802
                Case ModUART.u8O2
                    Return 812
                Case ModUART.u8E2
                    Return 822
                Case Else
                    Return 801
            End Select
        End Get
    End Property
    Friend Property TimeoutMS As Integer
    Friend Property Retries As Integer

    Public Sub New()
        _Type = DriverTypes.RS232
        _Mode = DriverModes.Unknown
        _Channel = 0
        Me.Baud = DriverBaudrates.Undefined
        Me.BitSettings = ModUART.undefined
        Me.TimeoutMS = 0
        Me.Retries = 0
    End Sub

    ''' <summary>
    ''' This overload sets only Type and Channel. The other properties keep their type defaults, not
    ''' the values the parameterless constructor assigns.
    ''' </summary>
    Public Sub New(DriverType As DriverTypes, iChannel As Integer)
        _Type = DriverType
        _Channel = iChannel

    End Sub

    ''' <summary>
    ''' This is the reverse of BitSettingsInt. An unknown code falls back to u8N1, so reading
    ''' BitSettingsInt afterwards gives 801.
    ''' </summary>
    Friend Sub setBitSettings(iDriverCode As Integer)
        Try

            Select Case iDriverCode
                Case 801
                    Me.BitSettings = ModUART.u8N1
                Case 811
                    Me.BitSettings = ModUART.u8O1
                Case 821
                    Me.BitSettings = ModUART.u8E1
                Case 802
                    Me.BitSettings = ModUART.u8N2
                Case 812
                    Me.BitSettings = ModUART.u8O2
                Case 822
                    Me.BitSettings = ModUART.u8E2
                Case Else
                    Me.BitSettings = ModUART.u8N1
            End Select

        Catch ex As Exception

        End Try
    End Sub

    Friend Sub SetMode(iMode As Integer)


        Try
            ' Only values 1 to 5 are converted. Any other value leaves Mode as it was, which is
            ' Unknown after the parameterless constructor.
            If iMode > 0 And iMode <= 5 Then
                _Mode = CType(iMode, DriverModes)
            End If
        Catch ex As Exception

        End Try

    End Sub

End Class
