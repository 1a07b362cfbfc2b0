' Prepares the main form before use: it works out where the application keeps its data, log and
' settings files, and reads command-line arguments. It also builds the Modbus function and offset
' lists, then loads the saved connection settings, requests and values into the shared Requests
' and blValues collections. setFiles must run first, because it sets SettingsFile, DataDir and the
' log paths that ReadSettings and the logging calls depend on. The values grid gets its columns
' from bindValuesToDatagird, and hideValuesIndgvValues then finds those columns by name to show or
' hide them. Each routine catches its own exceptions and logs them, or falls back to a default
' return value, so startup keeps going after a failure.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

Partial Public Class frmMain
    Inherits Form

#Region " GUI initializers "
    ''' <summary>
    ''' Writes sStatus into the "Status" cell of every row in dgvRequests. If the grid has no column
    ''' of that name, the first row throws, the error is logged, and no row is changed.
    ''' </summary>
    Private Sub initStatusTexts(ByVal sStatus As String)
        'Initialise all status texts to 'waiting'
        Try
            For Each dr As DataGridViewRow In dgvRequests.Rows
                dr.Cells("Status").Value = sStatus
            Next
        Catch exErr As Exception
            newLogEvent(LogTypes.EROR, "initStatusTexts error: " & exErr.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' DoubleBuffered is a protected property of Control, so it can only be reached through
    ''' reflection with the NonPublic and Instance flags. Turning it on makes the grid paint through
    ''' an off-screen buffer, which cuts flicker when many cells refresh.
    ''' </summary>
    Public Sub EnableDoubleBuffered(ByVal dgv As DataGridView)
        Dim dgvType As Type = dgv.[GetType]()
        Dim pi As System.Reflection.PropertyInfo = dgvType.GetProperty("DoubleBuffered", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        pi.SetValue(dgv, True, Nothing)
    End Sub

    ''' <summary>
    ''' Builds the fixed column layout of dgvValues over the blValues binding list. Each column's
    ''' DataPropertyName must match a property of the bound items for its cells to fill. Each
    ''' column's Name is the key that hideValuesIndgvValues later uses to find it.
    ''' </summary>
    Private Sub bindValuesToDatagird()
        Try
            ' With auto-generation off, only the columns added below appear, even if the bound
            ' items have more properties.
            dgvValues.AutoGenerateColumns = False
            dgvValues.DataSource = blValues

            Dim cReq As New DataGridViewTextBoxColumn
            cReq.DataPropertyName = "RequestID"
            cReq.Name = "RequestID"
            cReq.HeaderText = "ReqID"
            cReq.Width = 50

            Dim cKey As New DataGridViewTextBoxColumn
            cKey.DataPropertyName = "ValueKey"
            cKey.Name = "ValueKey"
            cKey.HeaderText = "ValueKey"
            cKey.Visible = False
            cKey.Width = 60

            Dim cIPA As New DataGridViewTextBoxColumn
            cIPA.DataPropertyName = "IPAddress"
            cIPA.Name = "IPAddress"
            cIPA.HeaderText = "IP address"
            cIPA.Width = 100

            Dim cDevA As New DataGridViewTextBoxColumn
            cDevA.DataPropertyName = "DeviceAddress"
            cDevA.Name = "DeviceAddress"
            cDevA.HeaderText = "Station"
            cDevA.Width = 60

            Dim cInd As New DataGridViewTextBoxColumn
            cInd.DataPropertyName = "Index"
            cInd.Name = "Index"
            cInd.HeaderText = "Index"
            cInd.Visible = False
            cInd.Width = 60

            ' Two columns share the header "Media": MediaAddressFullNO is shown at first and
            ' MediaFull is hidden.
            Dim cMedA As New DataGridViewTextBoxColumn
            cMedA.DataPropertyName = "MediaAddressFullNO"
            cMedA.Name = "MediaAddressFullNO"
            cMedA.HeaderText = "Media"
            cMedA.Visible = True
            cMedA.Width = 60

            Dim cMedAF As New DataGridViewTextBoxColumn
            cMedAF.DataPropertyName = "MediaFull"
            cMedAF.Name = "MediaFull"
            cMedAF.HeaderText = "Media"
            cMedAF.Visible = False
            cMedAF.Width = 60

            Dim cRawV As New DataGridViewTextBoxColumn
            cRawV.DataPropertyName = "Val_Raw"
            cRawV.Name = "Val_Raw"
            cRawV.HeaderText = "Raw value"
            cRawV.Width = 90
            cRawV.Visible = False

            Dim c16S As New DataGridViewTextBoxColumn
            c16S.DataPropertyName = "Val_Int16_S"
            c16S.Name = "Val_Int16_S"
            c16S.HeaderText = "Int16 S"
            c16S.Width = 80

            Dim c16US As New DataGridViewTextBoxColumn
            c16US.DataPropertyName = "Val_Int16_US"
            c16US.Name = "Val_Int16_US"
            c16US.HeaderText = "Int16 US"
            c16US.Width = 80

            Dim cHexaV As New DataGridViewTextBoxColumn
            cHexaV.DataPropertyName = "Val_Hex"
            cHexaV.Name = "Val_Hex"
            cHexaV.HeaderText = "Hexa"
            cHexaV.Width = 60

            Dim cBinV As New DataGridViewTextBoxColumn
            cBinV.DataPropertyName = "Val_Bin"
            cBinV.Name = "Val_Bin"
            cBinV.HeaderText = "Binary"
            cBinV.Width = 120

            Dim cAsciiV As New DataGridViewTextBoxColumn
            cAsciiV.DataPropertyName = "Val_ASCII"
            cAsciiV.Name = "Val_ASCII"
            cAsciiV.HeaderText = "ASCII"
            cAsciiV.Width = 60

            Dim c2Byte As New DataGridViewTextBoxColumn
            c2Byte.DataPropertyName = "Val_2Byte"
            c2Byte.Name = "Val_2Byte"
            c2Byte.HeaderText = "2 byte"
            c2Byte.Width = 60

            Dim c32S_LE As New DataGridViewTextBoxColumn
            c32S_LE.DataPropertyName = "Val_Int32_S_LE"
            c32S_LE.Name = "Val_Int32_S_LE"
            c32S_LE.HeaderText = "Int32 S (LE)"
            c32S_LE.Width = 100

            Dim c32S_BE As New DataGridViewTextBoxColumn
            c32S_BE.DataPropertyName = "Val_Int32_S_BE"
            c32S_BE.Name = "Val_Int32_S_BE"
            c32S_BE.HeaderText = "Int32 S (BE)"
            c32S_BE.Width = 100

            Dim c32US_LE As New DataGridViewTextBoxColumn
            c32US_LE.DataPropertyName = "Val_Int32_US_LE"
            c32US_LE.Name = "Val_Int32_US_LE"
            c32US_LE.HeaderText = "Int32 US (LE)"
            c32US_LE.Width = 100

            Dim c32US_BE As New DataGridViewTextBoxColumn
            c32US_BE.DataPropertyName = "Val_Int32_US_BE"
            c32US_BE.Name = "Val_Int32_US_BE"
            c32US_BE.HeaderText = "Int32 US (BE)"
            c32US_BE.Width = 100

            Dim cFPIeee_LE As New DataGridViewTextBoxColumn
            cFPIeee_LE.DataPropertyName = "Val_IEEE_LE"
            cFPIeee_LE.Name = "Val_IEEE_LE"
            cFPIeee_LE.HeaderText = "Float IEEE (LE)"
            cFPIeee_LE.Width = 110

            Dim cFPIeee_BE As New DataGridViewTextBoxColumn
            cFPIeee_BE.DataPropertyName = "Val_IEEE_BE"
            cFPIeee_BE.Name = "Val_IEEE_BE"
            cFPIeee_BE.HeaderText = "Float IEEE (BE)"
            cFPIeee_BE.Width = 110

            Dim cFPFFP_LE As New DataGridViewTextBoxColumn
            cFPFFP_LE.DataPropertyName = "Val_FFP_LE"
            cFPFFP_LE.Name = "Val_FFP_LE"
            cFPFFP_LE.HeaderText = "Float FFP (LE)"
            cFPFFP_LE.Visible = False
            cFPFFP_LE.Width = 110

            Dim cFPFFP_BE As New DataGridViewTextBoxColumn
            cFPFFP_BE.DataPropertyName = "Val_FFP_BE"
            cFPFFP_BE.Name = "Val_FFP_BE"
            cFPFFP_BE.HeaderText = "Float FFP (BE)"
            cFPFFP_BE.Visible = False
            cFPFFP_BE.Width = 110

            ' The order of these Add calls sets the left-to-right order of the columns. The
            ' Visible flags set above are only the starting state until hideValuesIndgvValues
            ' applies the user's view settings.
            dgvValues.Columns.Add(cReq)
            dgvValues.Columns.Add(cKey)
            dgvValues.Columns.Add(cIPA)
            dgvValues.Columns.Add(cDevA)
            dgvValues.Columns.Add(cInd)
            dgvValues.Columns.Add(cMedA)
            dgvValues.Columns.Add(cMedAF)
            dgvValues.Columns.Add(cRawV)
            dgvValues.Columns.Add(c16S)
            dgvValues.Columns.Add(c16US)
            dgvValues.Columns.Add(cHexaV)
            dgvValues.Columns.Add(cBinV)
            dgvValues.Columns.Add(cAsciiV)
            dgvValues.Columns.Add(c2Byte)
            dgvValues.Columns.Add(c32S_LE)
            dgvValues.Columns.Add(c32S_BE)
            dgvValues.Columns.Add(c32US_LE)
            dgvValues.Columns.Add(c32US_BE)
            dgvValues.Columns.Add(cFPIeee_LE)
            dgvValues.Columns.Add(cFPIeee_BE)
            dgvValues.Columns.Add(cFPFFP_LE)
            dgvValues.Columns.Add(cFPFFP_BE)

        Catch exErr As Exception
            newLogEvent(LogTypes.EROR, "bindRequestsToDatagird error: " & exErr.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Applies the Settings.ValView flags to the value columns by name, so it must run after
    ''' bindValuesToDatagird. The RequestID, ValueKey, IPAddress, DeviceAddress and MediaFull
    ''' columns are not touched here. If a name is not found, the indexer returns Nothing and the
    ''' next access throws. That stops the method, so the columns after it keep their current
    ''' visibility.
    ''' </summary>
    Private Sub hideValuesIndgvValues()
        Try
            dgvValues.Columns("Index").Visible = Settings.ValView.Index
            dgvValues.Columns("MediaAddressFullNO").Visible = Settings.ValView.MediaAddress
            dgvValues.Columns("Val_Raw").Visible = Settings.ValView.RawValue
            dgvValues.Columns("Val_Int16_S").Visible = Settings.ValView.Int16S
            dgvValues.Columns("Val_Int16_US").Visible = Settings.ValView.Int16US
            dgvValues.Columns("Val_Hex").Visible = Settings.ValView.Hexa
            dgvValues.Columns("Val_Bin").Visible = Settings.ValView.Binary
            dgvValues.Columns("Val_ASCII").Visible = Settings.ValView.ASCII
            dgvValues.Columns("Val_2Byte").Visible = Settings.ValView.Val2Byte
            dgvValues.Columns("Val_Int32_S_BE").Visible = Settings.ValView.Int32S_BE
            dgvValues.Columns("Val_Int32_US_BE").Visible = Settings.ValView.Int32US_BE
            dgvValues.Columns("Val_IEEE_BE").Visible = Settings.ValView.IEEE_BE
            dgvValues.Columns("Val_FFP_BE").Visible = Settings.ValView.FFP_BE
            dgvValues.Columns("Val_Int32_S_LE").Visible = Settings.ValView.Int32S_LE
            dgvValues.Columns("Val_Int32_US_LE").Visible = Settings.ValView.Int32US_LE
            dgvValues.Columns("Val_IEEE_LE").Visible = Settings.ValView.IEEE_LE
            dgvValues.Columns("Val_FFP_LE").Visible = Settings.ValView.FFP_LE

        Catch exErr As Exception
            newLogEvent(LogTypes.EROR, "hideValuesIndgvValues error: " & exErr.Message, "")
        End Try
    End Sub

#End Region
#Region " Start-up processes "

    ''' <summary>
    ''' Sets every path and global that startup relies on, in a fixed order: data folders, file
    ''' names, lookup lists, the log file, command-line overrides, the default settings file, and
    ''' finally the paths read from PG5Global.ini. If an exception occurs partway through, it is
    ''' logged and the steps after it are skipped.
    ''' </summary>
    Private Sub setFiles()
        'Checks and initialises the input- and output files
        Dim cHeader() As String
        Dim sFileIn As String
        Dim sDataFileIn As String
        Dim iPG5Vers As Integer
        ' Fallback folder name, used when no valid PG5= argument is passed.
        Dim sDataIn As String = "PG5_21"
        Try
            DisplayName = My.Application.Info.Title
            DisplayVersion = String.Format("{0}.{1}.{2:000}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)

            ' The data folder is CommonApplicationData, then the first word of the company name,
            ' then the assembly name. Both that folder and its Log subfolder are created if
            ' missing.
            cHeader = Split(Application.CompanyName, " ")
            DataDir = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), cHeader(0))
            DataDir = System.IO.Path.Combine(DataDir, My.Application.Info.AssemblyName)
            If Not System.IO.Directory.Exists(DataDir) Then Directory.CreateDirectory(DataDir)
            If Not System.IO.Directory.Exists(System.IO.Path.Combine(DataDir, "Log")) Then Directory.CreateDirectory(System.IO.Path.Combine(DataDir, "Log"))

            ' SettingsFile is cleared so the check after the argument loop can tell whether a
            ' settings file was passed.
            SettingsFile = ""
            BaseSettingsFile = System.IO.Path.Combine(DataDir, "Settings.nglb")
            LogFileName = System.IO.Path.Combine(DataDir, "Log", "NGModLink.log")
            LogFileBack = System.IO.Path.Combine(DataDir, "Log", "NGModLink.bac")

            PG5MainVers = ""
            ' A version of 0 means none was passed; it selects the first, lowest-version branch of
            ' the folder lookup below.
            iPG5Vers = 0
            PG5AppsDir = ""
            PG5User = ""
            PG5AddOn = False

            FunctionList = defineModFunctions()

            OffsetList = defineModOffsets()

            ' The log file is set before any startup event is logged, so the banner and the
            ' argument messages go to LogFileName.
            setLogFile(LogFileName, LogFileBack)
            newLogEvent(LogTypes.SYST, "****************", "")
            newLogEvent(LogTypes.SYST, "Starting " & DisplayName & " version " & DisplayVersion, "")

            ' For each kind of argument, the last matching one wins. The PG5= and .ngld branches
            ' both set PG5AddOn, so whichever of them comes last decides its final value.
            For Each sCmdLineArg As String In My.Application.CommandLineArgs
                If sCmdLineArg.EndsWith(".ngls", StringComparison.OrdinalIgnoreCase) Then
                    sFileIn = sCmdLineArg
                    If File.Exists(sFileIn) Then
                        SettingsFile = sFileIn
                        newLogEvent(LogTypes.INFO, "Using passed settings file '" & sFileIn & "'", "")
                    Else
                        ' A missing settings file is still kept. This keeps the default below from
                        ' being used, and ReadSettings will then write a new header-only file at
                        ' that path if its folder exists.
                        SettingsFile = sFileIn
                        newLogEvent(LogTypes.WARN, "Could not find passed settings file '" & sFileIn & "'", "")
                    End If
                ElseIf sCmdLineArg.StartsWith("PG5=", StringComparison.OrdinalIgnoreCase) Then
                    'Add the PG5 folder selection to the link
                    sDataIn = getPG5Folder(sCmdLineArg)
                    iPG5Vers = getiPG5Vers(sCmdLineArg)
                    ' Mid is 1-based, so it takes characters 5 and 6 just after "PG5=". For
                    ' "PG5=21266" this gives "21".
                    PG5MainVers = Mid(sCmdLineArg, 5, 2)
                    newLogEvent(LogTypes.INFO, "Using passed PG5 version '" & iPG5Vers & "'", "")
                    PG5AddOn = True
                ElseIf sCmdLineArg.EndsWith(".ngld", StringComparison.OrdinalIgnoreCase) Then
                    sDataFileIn = sCmdLineArg
                    If File.Exists(sDataFileIn) Then
                        newLogEvent(LogTypes.INFO, "Using passed data file '" & sDataFileIn & "'", "")
                        DataFile = sDataFileIn
                    Else
                        newLogEvent(LogTypes.WARN, "Could not find passed data file '" & sDataFileIn & "'", "")
                    End If
                    PG5AddOn = False
                Else
                    newLogEvent(LogTypes.WARN, "Argument '" & sCmdLineArg & "' is not recognized", "")
                End If
            Next

            ' Used only when no .ngls argument was given. File.Create followed by Dispose leaves a
            ' zero-length file, and ReadSettings treats zero length as not existing and fills in
            ' the header.
            If SettingsFile.Length = 0 Then
                SettingsFile = System.IO.Path.Combine(DataDir, sDefaultFileName & ".ngls")
                newLogEvent(LogTypes.INFO, "No settings file was passed, using default file '" & SettingsFile & "'", "")
                If Not File.Exists(SettingsFile) Then
                    newLogEvent(LogTypes.INFO, "Default settings file does not exist, creating it...", "")
                    File.Create(SettingsFile).Dispose()
                End If
            End If

            Dim sPG5GlobalFile As String = ""
            Dim sUserKeyFile As String = ""
            ' On major version 5, the parent of the common documents folder is rebuilt by joining
            ' all but the last path segment. For example, "C:\Documents and Settings\All
            ' Users\Documents" becomes "C:\Documents and Settings\All Users". Other versions use
            ' the Public environment variable.
            If System.Environment.OSVersion.Version.Major = 5 Then
                'Windows XP
                Dim sFolders() As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments).Split("\"c)
                For i As Integer = 0 To sFolders.Length - 2
                    If i > 0 Then
                        sPG5GlobalFile &= "\" & sFolders(i)
                    Else
                        sPG5GlobalFile &= sFolders(i)
                    End If
                Next
            Else
                sPG5GlobalFile = System.Environment.GetEnvironmentVariable("Public")
            End If
            ' The version decides the base folder. Below 21266 one folder name is used. From 21266
            ' up to 22999, both of the next two branches build the same paths. From 23000 the
            ' files are looked for under the user profile. sDataIn is the folder name worked out
            ' from the PG5= argument, or its default.
            If iPG5Vers < 21266 Then
                sUserKeyFile = System.IO.Path.Combine(sPG5GlobalFile, "Saia-Burgess\" & sDataIn & "\LocalDir\USER.KEY")
                sPG5GlobalFile = System.IO.Path.Combine(sPG5GlobalFile, "Saia-Burgess\" & sDataIn & "\LocalDir\PG5Global.ini")
            ElseIf iPG5Vers < 22000 Then
                sUserKeyFile = System.IO.Path.Combine(sPG5GlobalFile, "SBC\" & sDataIn & "\LocalDir\USER.KEY")
                sPG5GlobalFile = System.IO.Path.Combine(sPG5GlobalFile, "SBC\" & sDataIn & "\LocalDir\PG5Global.ini")
            ElseIf iPG5Vers < 23000 Then
                sUserKeyFile = System.IO.Path.Combine(sPG5GlobalFile, "SBC\" & sDataIn & "\LocalDir\USER.KEY")
                sPG5GlobalFile = System.IO.Path.Combine(sPG5GlobalFile, "SBC\" & sDataIn & "\LocalDir\PG5Global.ini")
            Else
                'User-based
                Dim spgf As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile)
                sUserKeyFile = System.IO.Path.Combine(spgf, "SBC", sDataIn, "LocalDir", "USER.KEY")
                sPG5GlobalFile = System.IO.Path.Combine(spgf, "SBC", sDataIn, "LocalDir", "PG5Global.ini")
            End If

            ' The apps folder and user name are read only if the global ini file exists; otherwise
            ' both keep the empty values set above.
            If System.IO.File.Exists(sPG5GlobalFile) Then
                PG5AppsDir = ReadIniFile(sPG5GlobalFile, "Global", "AppsDir", "")
                PG5User = ReadIniFile(sUserKeyFile, "User", "UserName", "")
            End If

        Catch exErr As Exception
            newLogEvent(LogTypes.EROR, "setFiles error: " & exErr.Message, "")
        End Try

    End Sub

    ''' <summary>
    ''' Turns a "PG5=&lt;digits&gt;" argument into a folder name. It needs at least five characters
    ''' after the prefix and a numeric value. Example: "PG5=21266" is below 22000, so it gives
    ''' "PG5_" plus the first two digits, "PG5_21". "PG5=23012" gives "PG5 V2.3.0xx", built from the
    ''' first three digits. Any other input returns "PG5_21".
    ''' </summary>
    Private Function getPG5Folder(ByVal sInput As String) As String
        'Checks the PG5 version for the input data file
        Try
            Dim sPG5Fold As String = "PG5_21"
            Dim sVersion As String
            If sInput.Length >= 9 Then
                sVersion = sInput.Substring(4)
                If IsNumeric(sVersion) Then
                    If CInt(sVersion) < 22000 Then
                        If sVersion.Length < 2 Then
                            sPG5Fold = "PG5_20"
                        Else
                            sPG5Fold = "PG5_" & sVersion.Substring(0, 2)
                        End If
                    Else
                        If sVersion.Length < 3 Then
                            sPG5Fold = "PG5 V2.2.1xx"
                        Else
                            sPG5Fold = "PG5 V" & sVersion.Substring(0, 1) & "." & sVersion.Substring(1, 1) & "." & sVersion.Substring(2, 1) & "xx"
                        End If
                    End If
                End If
            End If
            Return sPG5Fold

        Catch exErr As Exception
            ' This also covers values too large for CInt, which throw here instead of returning a
            ' folder name.
            Return "PG5_21"
        End Try
    End Function

    ''' <summary>
    ''' Returns the digits after "PG5=" as an integer, for example 21266 for "PG5=21266". It returns
    ''' 0 when the argument is shorter than nine characters, is not numeric, or overflows.
    ''' </summary>
    Private Function getiPG5Vers(ByVal sInput As String) As Integer
        'Checks the PG5 version for the input data file
        Try
            Dim sPG5Vers As String
            Dim iPG5Vers As Integer = 0
            If sInput.Length >= 9 Then
                sPG5Vers = sInput.Substring(4)
                If IsNumeric(sPG5Vers) Then
                    iPG5Vers = CInt(sPG5Vers)
                End If
            End If
            Return iPG5Vers

        Catch exErr As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Pairs each supported Modbus function with its display text, which includes the standard
    ''' function code. The list order is the order in which the functions will be offered wherever
    ''' FunctionList is shown.
    ''' </summary>
    Private Function defineModFunctions() As List(Of ModFunctions)
        Dim FunctionList As New List(Of ModFunctions)
        Try
            FunctionList.Add(New ModFunctions(ModbusFunctions.RdCoil, "RdCoil (1)"))
            FunctionList.Add(New ModFunctions(ModbusFunctions.RdDiscInput, "RdDiscInput (2)"))
            FunctionList.Add(New ModFunctions(ModbusFunctions.RdHoldingR, "RdHoldingR (3)"))
            FunctionList.Add(New ModFunctions(ModbusFunctions.RdInputR, "RdInputR (4)"))
            FunctionList.Add(New ModFunctions(ModbusFunctions.WrSingleCoil, "WrSingleCoil (5)"))
            FunctionList.Add(New ModFunctions(ModbusFunctions.WrSingleHR, "WrSingleHR (6)"))
            FunctionList.Add(New ModFunctions(ModbusFunctions.WrMultiCoil, "WrMultiCoil (15)"))
            FunctionList.Add(New ModFunctions(ModbusFunctions.WrMultiHR, "WrMultiHR (16)"))

            Return FunctionList
        Catch exErr As Exception
            Return New List(Of ModFunctions)
        End Try
    End Function

    ''' <summary>
    ''' The two address offsets, 0 and -1, are the only values ReadSettings ever gives MediaOffset.
    ''' </summary>
    Private Function defineModOffsets() As List(Of ModOffsets)
        Dim OffsetList As New List(Of ModOffsets)
        Try
            OffsetList.Add(New ModOffsets(0))
            OffsetList.Add(New ModOffsets(-1))

            Return OffsetList
        Catch exErr As Exception
            Return New List(Of ModOffsets)
        End Try
    End Function

    ''' <summary>
    ''' Decides whether requests must carry an IP address. A direct Modbus connection needs one only
    ''' for TCP or UDP. Any other connection type defers to the gateway connector's channel type.
    ''' </summary>
    Private Function RequestsNeedIP() As Boolean
        'Checks the request configuration for IP-addresses
        Try

            ' For direct connections only TCP and UDP need an IP address. Otherwise the gateway
            ' channel type decides.
            If Settings.Connection.Type = ConnTypes.DirectModbus Then
                If Settings.Connection.Protocol = ModProtocol.TCP Or
                   Settings.Connection.Protocol = ModProtocol.UDP Then
                    Return True

                End If
            Else
                If Gateway.Connector.ChannelType = ModLink_ChannelTypes.IP Then
                    Return True
                End If
            End If

            Return False

        Catch exErr As Exception
            newLogEvent(LogTypes.EROR, "RequestsNeedIP error:" & exErr.Message, "")
            ' On error it answers True, so the caller treats IP addresses as required.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Loads the settings file into Settings, Requests and blValues, and returns True on success. A
    ''' file that exists but is empty counts as absent. An absent file whose folder exists is
    ''' replaced by a header-only file, which also returns True. If the folder is missing, or an
    ''' exception occurs, it returns False.
    ''' </summary>
    Private Function ReadSettings() As Boolean
        Try
            Dim bReturn As Boolean = False
            Dim bFileExists As Boolean = False
            If File.Exists(SettingsFile) Then
                Dim fiIn As New System.IO.FileInfo(SettingsFile)
                If fiIn.Exists Then
                    If fiIn.Length > 0 Then
                        bFileExists = True
                    End If
                End If
            End If
            If bFileExists Then
                ' The result of readCommSettings only controls the log message. The defaults and
                ' the value-view settings are read either way.
                If readCommSettings() Then
                    newLogEvent(LogTypes.INFO, "Read communication settings: Type is " & Settings.Connection.Type.ToString(), "")
                End If

                readDefaults()
                readValueViewSettings()

                ' RequestCount becomes the last index. A count of 3 reads sections Req000, Req001
                ' and Req002. A missing count gives -1, so the loop does not run.
                Dim iReqCount As Integer = CInt(Val(ReadIniFile(SettingsFile, "Requests", "RequestCount", 0))) - 1
                Dim sValues() As String
                Dim sReqLabel As String
                Dim ClMRequest As ClassModbusRequest
                Dim blValue As ModbusValue
                Dim iFunc As ModbusFunctions
                Dim iMediaAddress As Integer
                For iRequestIndex As Integer = 0 To iReqCount
                    ClMRequest = New ClassModbusRequest(iRequestIndex)
                    ' "D3" zero-pads the index to three digits, matching the section names in the
                    ' file.
                    sReqLabel = "Req" & iRequestIndex.ToString("D3")
                    ' A request is active only when the stored value is exactly 1; any other
                    ' value, or none, leaves it inactive.
                    If CInt(Val(ReadIniFile(SettingsFile, sReqLabel, "Active", 0))) = 1 Then
                        ClMRequest.Active = True
                    Else
                        ClMRequest.Active = False
                    End If
                    ClMRequest.IPAddress = ReadIniFile(SettingsFile, sReqLabel, "IPAddress", "")
                    ClMRequest.DeviceID = Val(ReadIniFile(SettingsFile, sReqLabel, "DeviceAddress", ""))
                    iFunc = Val(ReadIniFile(SettingsFile, sReqLabel, "Function", ""))
                    ClMRequest.ModFunction = iFunc
                    iMediaAddress = Val(ReadIniFile(SettingsFile, sReqLabel, "MediaAddress", ""))
                    ClMRequest.MediaAddress = iMediaAddress
                    ' A stored offset of 0, or a missing one, keeps 0; any other number becomes
                    ' -1. This matches the two entries of defineModOffsets.
                    If CInt(Val(ReadIniFile(SettingsFile, sReqLabel, "MediaOffset", ""))) = 0 Then
                        ClMRequest.MediaOffset = 0
                    Else
                        ClMRequest.MediaOffset = -1
                    End If
                    ClMRequest.MediaRange = Val(ReadIniFile(SettingsFile, sReqLabel, "MediaCount", ""))
                    ClMRequest.Comment = ReadIniFile(SettingsFile, sReqLabel, "Comment", "")
                    ' Write requests take their values from the semicolon-separated EditValues
                    ' key. Only slots that already exist in EditValues and have a matching entry
                    ' are overwritten; the rest keep their values.
                    If ClMRequest.ModFunction = ModbusFunctions.WrSingleCoil Or ClMRequest.ModFunction = ModbusFunctions.WrMultiCoil Or
                        ClMRequest.ModFunction = ModbusFunctions.WrSingleHR Or ClMRequest.ModFunction = ModbusFunctions.WrMultiHR Then
                        sValues = ReadIniFile(SettingsFile, sReqLabel, "EditValues", "").Trim.Split(";"c)
                        For iValueIndex As Integer = 0 To ClMRequest.MediaRange - 1
                            If ClMRequest.EditValues.ContainsKey(iValueIndex) Then
                                If sValues.Count > iValueIndex Then
                                    ClMRequest.EditValues(iValueIndex) = Val(sValues(iValueIndex))
                                End If
                            End If
                        Next
                    End If
                    ' A read request gets one ModbusValue per address in its range, tagged with
                    ' the request index, device and slot. Each value gets its own stored entry and
                    ' also the entry after it. Example: Values "10;20;30" with range 3 gives slot
                    ' 0 raw "10" and next "20"; slot 2 gets raw "30" and no next. An empty entry
                    ' skips setValueRaw, but the following entry is still passed.
                    If ClMRequest.isReadFunction Then
                        sValues = ReadIniFile(SettingsFile, sReqLabel, "Values", "").Trim.Split(";"c)
                        For iValueIndex As Integer = 0 To ClMRequest.MediaRange - 1
                            blValue = New ModbusValue(iRequestIndex, ClMRequest.DeviceID, iValueIndex)
                            blValue.IPAddress = ClMRequest.IPAddress
                            blValue.MediaBaseAddress = ClMRequest.MediaAddress
                            blValue.MediaAddressOffset = ClMRequest.MediaOffset
                            blValue.setFunction(ClMRequest.ModFunction)
                            If sValues.Count > iValueIndex Then
                                If sValues(iValueIndex).Length > 0 Then
                                    blValue.setValueRaw(sValues(iValueIndex))
                                End If
                                If sValues.Count > (iValueIndex + 1) Then
                                    blValue.setNextValueRaw(sValues(iValueIndex + 1))
                                End If
                            End If
                            ' Values and requests are appended to the shared collections without
                            ' clearing them first.
                            blValues.Add(blValue)
                        Next
                    End If
                    Requests.Add(ClMRequest)
                Next
                bReturn = True

            ElseIf SettingsFile.Length > 0 Then
                If Directory.Exists(System.IO.Path.GetDirectoryName(SettingsFile)) Then
                    'setup a new ModLink settings file
                    Dim sw1 As New StreamWriter(SettingsFile, False, System.Text.Encoding.Default)
                    sw1.WriteLine(";;NG-ModLink settings file")
                    sw1.WriteLine("[NG-ModLink]")
                    sw1.WriteLine("")
                    sw1.Close()
                    bReturn = True
                End If
            End If
            Return bReturn
        Catch exErr As Exception
            newLogEvent(LogTypes.EROR, "ReadSettings error: " & exErr.Message, "")
            Return False
        End Try
    End Function

#End Region

End Class
