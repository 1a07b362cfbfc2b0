' Holds one Modbus coil or register reading, identified by a request number and an index within
' that request, and renders it in many display formats: hex, signed and unsigned 16-bit, ASCII,
' bit strings, and 32-bit integer or float. Every formatter reads Value, and the 32-bit ones also
' read NextValue, the raw value of the following register, which only even-indexed entries decode
' as the first half of a pair. Text input enters through setValueRaw and setNextValueRaw.
' setFunction picks the Modbus function, which decides IsBinary, AllowEdit and the media names.
' Only a changed Value raises PropertyChanged, with an empty name so bound views refresh every
' formatted property at once; setting any other property raises nothing.
Imports System.ComponentModel

Public Class ModbusValue
    Implements INotifyPropertyChanged

    Private m_Value As Int64
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private _RequestID As Integer
    Private _Index As Integer
    Private _IPAddress As String
    Private _DeviceAddress As Integer
    Private _ModbusFnc As ModbusFunctions
    Private _ModbusMedia As String
    Private _ModbusMediaShort As String
    Private _MediaBaseAddress As Integer
    Private _MediaAddressOffset As Integer
    ''' <summary>
    ''' Raw value of the next register in the same request. The constructor sets -1 to mark that
    ''' there is none, and while it is negative the paired conversions on an even index return "-".
    ''' </summary>
    Private _NextValue As Int64

    Public ReadOnly Property ValueKey As String
        Get
            ' RequestID 5 and Index 12 give "D-005-012". D3 pads to at least three digits but
            ' never truncates, so 1234 keeps all four.
            Return "D-" & RequestID.ToString("D3") & "-" & Index.ToString("D3")
        End Get
    End Property
    Public ReadOnly Property RequestID As Integer
        Get
            Return _RequestID
        End Get
    End Property
    Public ReadOnly Property RequestName As String
        Get
            ' The constructor sets IPAddress to an empty string, so this check takes the shorter
            ' form until an address is assigned.
            If IPAddress.Length > 0 Then
                Return RequestID & " from Station " & DeviceAddress & " (" & IPAddress & "): " & ModbusMedia & " " & MediaBaseAddress
            Else
                Return RequestID & " from Station " & DeviceAddress & ": " & ModbusMedia & " " & MediaBaseAddress
            End If
        End Get
    End Property
    Public Property Index As Integer
        Get
            Return _Index
        End Get
        Set(value As Integer)
            _Index = value
        End Set
    End Property
    Public Property IPAddress As String
        Get
            Return _IPAddress
        End Get
        Set(value As String)
            _IPAddress = value
        End Set
    End Property
    Public Property DeviceAddress As Integer
        Get
            Return _DeviceAddress
        End Get
        Set(value As Integer)
            _DeviceAddress = value
        End Set
    End Property
    Public Property ModbusFnc As ModbusFunctions
        Get
            Return _ModbusFnc
        End Get
        Set(value As ModbusFunctions)
            _ModbusFnc = value
        End Set
    End Property
    ''' <summary>
    ''' Set only by the constructor and setFunction; there is no setter.
    ''' </summary>
    Public ReadOnly Property ModbusMedia As String
        Get
            Return _ModbusMedia
        End Get
    End Property
    ''' <summary>
    ''' Only the Integer overload of setFunction sets this, so it stays Nothing until then, and VB
    ''' concatenation treats Nothing as empty text.
    ''' </summary>
    Public ReadOnly Property ModbusMediaShort As String
        Get
            Return _ModbusMediaShort
        End Get
    End Property
    Public Property MediaBaseAddress As Integer
        Get
            Return _MediaBaseAddress
        End Get
        Set(value As Integer)
            _MediaBaseAddress = value
        End Set
    End Property
    Public Property MediaAddressOffset As Integer
        Get
            Return _MediaAddressOffset
        End Get
        Set(value As Integer)
            _MediaAddressOffset = value
        End Set
    End Property
    Public ReadOnly Property MediaAddress As Integer
        Get
            ' Base 100, Index 3 and offset 1 give 104. MediaBaseAddress is -1 until a caller
            ' assigns it.
            Return MediaBaseAddress + Index + MediaAddressOffset
        End Get
    End Property
    Public ReadOnly Property MediaFull As String
        Get
            Return ModbusMediaShort & " " & MediaAddress
        End Get
    End Property
    Public ReadOnly Property MediaAddressFullNO As String
        Get
            ' In VB, + binds tighter than &, so the sum is computed before concatenation. Base 100
            ' and Index 3 give "HR 103", with the offset left out.
            Return ModbusMediaShort & " " & MediaBaseAddress + Index
        End Get
    End Property
    Public ReadOnly Property AllowEdit As Boolean
        Get
            ' Only the four write functions allow editing; every read or diagnostic function
            ' returns False.
            If ModbusFnc = ModbusFunctions.WrSingleCoil Or ModbusFnc = ModbusFunctions.WrMultiCoil Or ModbusFnc = ModbusFunctions.WrSingleHR Or ModbusFnc = ModbusFunctions.WrMultiHR Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property IsBinary As Boolean
        Get
            ' Coil and discrete input functions hold single bits. The formatters use this to
            ' choose between bit and word rendering.
            If ModbusFnc = ModbusFunctions.RdCoil Or ModbusFnc = ModbusFunctions.RdDiscInput Or ModbusFnc = ModbusFunctions.WrSingleCoil Or ModbusFnc = ModbusFunctions.WrMultiCoil Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public Property Value As Int64
        Get
            Return m_Value
        End Get
        Set(value As Int64)
            ' Assigning the same value raises no event.
            If m_Value <> value Then
                m_Value = value
                ' An empty property name tells listeners that all properties changed, which
                ' refreshes every Val_ view derived from Value.
                NotifyPropertyChanged("")
            End If
        End Set
    End Property
    Public Property NextValue As Int64
        Get
            Return _NextValue
        End Get
        Set(value As Int64)
            _NextValue = value
        End Set
    End Property
    Public ReadOnly Property Val_Raw As String
        Get
            Dim i As String
            If IsBinary Then
                ' A bit value is expected to be 0 or 1; anything else shows "?".
                If Value = 0 Then
                    Return "0h"
                ElseIf Value = 1 Then
                    Return "1h"
                Else
                    'error during conversion
                    Return "?"
                End If
            Else
                ' Convert.ToString on a negative Int64 gives 16 two's-complement hex digits, and
                ' keeping the last four leaves the low word: -1 gives "FFFFh" and 70000 (11170h)
                ' gives "1170h". 1Ah pads to "001Ah".
                i = Convert.ToString(Value, 16).PadLeft(4, "0"c).ToUpper
                If i.Length > 4 Then
                    i = i.Substring(i.Length - 4)
                End If
                Return i & "h"
            End If
        End Get
    End Property
    Public ReadOnly Property Val_Int16_S As String
        Get
            Dim i As String
            Dim ii As Int16
            If Value <= 65535 And Value >= 0 Then
                ' Convert.ToInt16 with base 16 reads four hex digits as two's complement, so 65535
                ' ("FFFF") gives -1, 32768 gives -32768 and 100 stays 100.
                ii = Convert.ToInt16(Value.ToString("X"), 16)
                Return ii.ToString
            ElseIf Value < 0 And Value > -65535 Then
                i = Value.ToString("X")
                If i.Length > 4 Then
                    i = i.Substring(i.Length - 4)
                End If
                ii = Convert.ToInt16(i, 16)
                Return ii.ToString
            Else
                Return "Overflow"
            End If
        End Get
    End Property
    Public ReadOnly Property Val_Int16_US As String
        Get
            ' Negative values are also at most 65535, so they pass through unchanged.
            If Value <= 65535 Then
                Return Value.ToString
            Else
                Return "Overflow"
            End If
        End Get
    End Property
    Public ReadOnly Property Val_Hex As String
        Get
            Dim i As String
            If IsBinary Then
                If Value = 0 Then
                    Return "0"
                ElseIf Value = 1 Then
                    Return "1"
                Else
                    'error during conversion
                    Return "?"
                End If
            Else
                ' Same as Val_Raw without the "h" suffix.
                i = Convert.ToString(Value, 16).PadLeft(4, "0"c).ToUpper
                If i.Length > 4 Then
                    i = i.Substring(i.Length - 4)
                End If
                Return i
            End If
        End Get
    End Property
    Public ReadOnly Property Val_ASCII As String
        Get
            If IsBinary Then
                Return ""
            Else
                Dim iLowByte, iHighByte As Integer
                Dim chrL, chrH As Char
                ' 4142h gives low byte 42h and high byte 41h, shown as "'AB'". Chr maps codes 128
                ' to 255 through the current ANSI code page.
                iLowByte = CInt(Value And 255)
                iHighByte = CInt(Value And 65280) >> 8
                chrL = Chr(iLowByte)
                chrH = Chr(iHighByte)
                Return "'" & chrH & chrL & "'"
            End If
        End Get
    End Property
    Public ReadOnly Property Val_2Byte As String
        Get
            Dim iLowByte, iHighByte As Integer
            If IsBinary Then
                Return ""
            Else
                iLowByte = CInt(Value And 255)
                iHighByte = CInt(Value And 65280) >> 8
                ' 0102h gives "1-2", with both bytes in decimal.
                Return iHighByte & "-" & iLowByte
            End If
        End Get
    End Property
    Public ReadOnly Property Val_IEEE_LE As String
        Get
            Dim res As Single
            Dim b(3) As Byte
            If IsBinary Then
                Return "-"
            Else
                ' An even index starts a pair; an odd index is the second half of the previous
                ' pair, so it shows nothing.
                If Index Mod 2 = 0 Then
                    'float point
                    If NextValue >= 0 Then
                        ' BitConverter.ToSingle reads the bytes in the machine's order. On a
                        ' little-endian machine the float's bits are NextValue shifted up 16 bits
                        ' Or Value, so Value 0 with NextValue 3F80h gives 1.
                        b(0) = 0
                        b(1) = CByte(((Value) And 65280) >> 8)
                        b(2) = 0
                        b(3) = 0
                        b(0) = CByte(Value And 255)
                        b(3) = CByte(((NextValue) And 65280) >> 8)
                        b(2) = CByte((NextValue) And 255)
                        res = BitConverter.ToSingle(b, 0)
                        Return res.ToString
                    Else
                        Return "-"
                    End If
                Else
                    'not a float point value - no need to convert
                    Return ""
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property Val_IEEE_BE As String
        Get
            Dim res As Single
            Dim b(3) As Byte
            If IsBinary Then
                Return "-"
            Else
                If Index Mod 2 = 0 Then
                    'float point
                    If NextValue >= 0 Then
                        ' Word order is swapped from Val_IEEE_LE: the bits are Value shifted up 16
                        ' bits Or NextValue, so Value 3F80h with NextValue 0 gives 1.
                        b(0) = 0
                        b(1) = 0
                        b(2) = 0
                        b(3) = CByte(((Value) And 65280) >> 8)
                        b(2) = CByte(Value And 255)
                        b(1) = CByte(((NextValue) And 65280) >> 8)
                        b(0) = CByte((NextValue) And 255)
                        res = BitConverter.ToSingle(b, 0)
                        Return res.ToString
                    Else
                        Return "-"
                    End If
                Else
                    'not a float point value - no need to convert
                    Return ""
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property Val_FFP_LE As String
        Get
            Dim oValueL, oValueH, oSign, oExp As Integer
            Dim FRes As Double
            ' Unlike the IEEE and Int32 conversions, there is no IsBinary check here.
            If Index Mod 2 = 0 Then
                'float point modicon format
                If Value = 0 And NextValue = 0 Then
                    ' Zero is handled first because its top mantissa bit is clear and the
                    ' normalisation test below would reject it.
                    Return "0.0"
                ElseIf NextValue >= 0 Then
                    ' Bit 15 of NextValue is the top mantissa bit. If it is clear, the number
                    ' isn't normalised and the result is "?.?".
                    If (NextValue >> 15 And 1) <> 1 Then
                        Return "?.?"
                    Else
                        ' The 24-bit mantissa is NextValue's 16 bits followed by the high byte of
                        ' Value.
                        oValueL = CInt((NextValue And &HFFFF) << 8)
                        oValueH = CInt(Value And &HFF00) >> 8
                        oValueL = oValueL Or oValueH
                        ' The low 7 bits of Value hold the exponent and bit 7 holds the sign.
                        oExp = CInt(Value And 127)
                        oSign = CInt((Value >> 7) And 1)
                        ' NextValue 8000h with Value 0041h gives mantissa 800000h (2^23) and
                        ' exponent 65, so the result is 2^(23+65-88) = 1. Value 00C1h sets the
                        ' sign and gives -1.
                        FRes = oValueL * (2 ^ (oExp - 88))
                        If oSign > 0 Then
                            'negative value
                            FRes = FRes * (-1)
                        End If
                        Return FRes.ToString
                    End If
                Else
                    Return "-"
                End If
            Else
                'not a float point value - no need to convert
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property Val_FFP_BE As String
        Get
            Dim oValueL, oValueH, oSign, oExp As Integer
            Dim FRes As Double
            If Index Mod 2 = 0 Then
                'float point modicon format
                If Value = 0 And NextValue = 0 Then
                    Return "0.0"
                ElseIf NextValue >= 0 Then
                    ' The roles are swapped from Val_FFP_LE: the mantissa comes from Value and the
                    ' high byte of NextValue, and the exponent and sign come from NextValue's low
                    ' byte. Value 8000h with NextValue 0041h gives 1.
                    If (Value >> 15 And 1) <> 1 Then
                        Return "?.?"
                    Else
                        oValueL = CInt((Value And &HFFFF) << 8)
                        oValueH = CInt((NextValue And &HFF00) >> 8)
                        oValueL = oValueL Or oValueH
                        oExp = CInt(NextValue And 127)
                        oSign = CInt((NextValue >> 7) And 1)
                        FRes = oValueL * (2 ^ (oExp - 88))
                        If oSign > 0 Then
                            'negative value
                            FRes = FRes * (-1)
                        End If
                        Return FRes.ToString
                    End If
                Else
                    Return "-"
                End If
            Else
                'not a float point value - no need to convert
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property Val_Int32_S_LE As String
        Get
            Dim res As Integer
            Dim i As String
            Dim ii As Int64
            If IsBinary Then
                Return "-"
            Else
                If Index Mod 2 = 0 Then
                    '32 bit integer format
                    If NextValue >= 0 Then
                        ' NextValue is the high word. Value is ORed in without masking, so any
                        ' bits above 16 overlap the high word.
                        ii = NextValue
                        ii = ii << 16
                        ii = ii Or Value
                        ' Convert.ToInt32 with base 16 reads eight hex digits as two's complement:
                        ' FFFFh and FFFFh give -1, and NextValue 1 with Value 2 gives 65538.
                        If ii <= 4294967295L And ii >= 0 Then
                            res = Convert.ToInt32(ii.ToString("X"), 16)
                            Return res.ToString
                        ElseIf ii < 0 Then
                            i = ii.ToString("X")
                            If i.Length > 8 Then
                                i = i.Substring(i.Length - 8)
                            End If
                            res = Convert.ToInt32(i, 16)
                            Return res.ToString
                        Else
                            ' Reached when the combined value needs more than 32 bits, as when
                            ' NextValue exceeds FFFFh.
                            Return "Overflow"
                        End If
                    Else
                        Return "-"
                    End If
                Else
                    'not a 32 bit integer - no need to convert
                    Return ""
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property Val_Int32_S_BE As String
        Get
            Dim res As Integer
            Dim i As String
            Dim ii As Int64
            If IsBinary Then
                Return "-"
            Else
                If Index Mod 2 = 0 Then
                    '32 bit integer format
                    If NextValue >= 0 Then
                        ' Value is the high word here, the reverse of Val_Int32_S_LE.
                        ii = Value
                        ii = ii << 16
                        ii = ii Or NextValue
                        If ii <= 4294967295L And ii >= 0 Then
                            res = Convert.ToInt32(ii.ToString("X"), 16)
                            Return res.ToString
                        ElseIf ii < 0 Then
                            i = ii.ToString("X")
                            If i.Length > 8 Then
                                i = i.Substring(i.Length - 8)
                            End If
                            res = Convert.ToInt32(i, 16)
                            Return res.ToString
                        Else
                            Return "Overflow"
                        End If
                    Else
                        Return "-"
                    End If
                Else
                    'not a 32 bit integer - no need to convert
                    Return ""
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property Val_Int32_US_LE As String
        Get
            Dim ii As Int64
            If IsBinary Then
                Return "-"
            Else
                If Index Mod 2 = 0 Then
                    '32 bit integer format
                    If NextValue >= 0 Then
                        ' No range check is made: NextValue 1 with Value 2 gives 65538, and FFFFh
                        ' in both gives 4294967295.
                        ii = NextValue
                        ii = ii << 16
                        ii = ii Or Value
                        Return ii.ToString
                    Else
                        Return "-"
                    End If
                Else
                    'not a 32 bit integer - no need to convert
                    Return ""
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property Val_Int32_US_BE As String
        Get
            Dim ii As Int64
            If IsBinary Then
                Return "-"
            Else
                If Index Mod 2 = 0 Then
                    '32 bit integer format
                    If NextValue >= 0 Then
                        ' Value is the high word, the reverse of Val_Int32_US_LE.
                        ii = Value
                        ii = ii << 16
                        ii = ii Or NextValue
                        Return ii.ToString
                    Else
                        Return "-"
                    End If
                Else
                    'not a 32 bit integer - no need to convert
                    Return ""
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property Val_Bin As String
        Get
            Dim sLowBits, sHighBits As String
            Dim iLowByte, iHighByte As Integer
            If IsBinary Then
                ' Any nonzero bit value prints "1", whereas Val_Raw and Val_Hex show "?" for
                ' values other than 0 and 1.
                If Value = 0 Then
                    Return "0"
                Else
                    Return "1"
                End If
            Else
                ' 0102h gives "00000001-00000010", high byte first.
                iLowByte = CInt(Value And 255)
                iHighByte = CInt(Value And 65280) >> 8
                sLowBits = Convert.ToString(iLowByte, 2).PadLeft(8, "0"c)
                sHighBits = Convert.ToString(iHighByte, 2).PadLeft(8, "0"c)
                Return sHighBits & "-" & sLowBits
            End If
        End Get
    End Property

    ''' <summary>
    ''' RequestID has no setter, so it can be set only here.
    ''' </summary>
    Public Sub New(ByVal iRequestID As Integer, ByVal iDeviceAddr As Integer, ByVal iIdx As Integer)
        _RequestID = iRequestID
        Index = iIdx
        IPAddress = ""
        DeviceAddress = iDeviceAddr
        ModbusFnc = ModbusFunctions.Undefined
        _ModbusMedia = "Undefined"
        ' -1 marks a base address that hasn't been assigned yet.
        MediaBaseAddress = -1
        MediaAddressOffset = 0
        ' m_Value already starts at 0, so this assignment raises no event.
        Value = 0
        ' -1 means no following register, so the paired conversions show "-" until a next value is
        ' set.
        NextValue = -1
    End Sub

    Friend Sub setFunction(ByVal iFnc As Integer)
        Try
            ' CType doesn't check that the integer is a defined member, so unknown codes fall to
            ' Case Else. Any exception is swallowed and the earlier state is kept.
            ModbusFnc = CType(iFnc, ModbusFunctions)
            Select Case ModbusFnc
                Case ModbusFunctions.RdCoil
                    _ModbusMedia = "Coil"
                    _ModbusMediaShort = "Coil"
                Case ModbusFunctions.RdDiscInput
                    _ModbusMedia = "Discrete Input"
                    _ModbusMediaShort = "DI"
                Case ModbusFunctions.RdInputR
                    _ModbusMedia = "Input Register"
                    _ModbusMediaShort = "IR"
                Case ModbusFunctions.RdHoldingR
                    _ModbusMedia = "Holding Register"
                    _ModbusMediaShort = "HR"
                Case ModbusFunctions.WrSingleCoil
                    _ModbusMedia = "Coil"
                    _ModbusMediaShort = "Coil"
                Case ModbusFunctions.WrSingleHR
                    _ModbusMedia = "Holding Register"
                    _ModbusMediaShort = "HR"
                Case ModbusFunctions.WrMultiCoil
                    _ModbusMedia = "Coil"
                    _ModbusMediaShort = "Coil"
                Case ModbusFunctions.WrMultiHR
                    _ModbusMedia = "Holding Register"
                    _ModbusMediaShort = "HR"
                Case ModbusFunctions.RdFileRecord
                    _ModbusMedia = "File Record"
                    _ModbusMediaShort = "File"
                Case ModbusFunctions.RdFIFOQueue
                    _ModbusMedia = "FIFO Queue"
                    _ModbusMediaShort = "FIFO"
                Case ModbusFunctions.RdExceptionStatus
                    _ModbusMedia = "Exception Status"
                    _ModbusMediaShort = "EX"
                Case ModbusFunctions.RdWrMultiHR
                    _ModbusMedia = "Holding Register"
                    _ModbusMediaShort = "HR"
                Case ModbusFunctions.MaskWriteHR
                    _ModbusMedia = "Holding Register Mask"
                    _ModbusMediaShort = "HR Mask"
                Case ModbusFunctions.EncapsulatedInterfaceTransport
                    _ModbusMedia = "Encapsulated Interface Transport"
                    _ModbusMediaShort = "EIT"
                Case ModbusFunctions.GetCommEventLog
                    _ModbusMedia = "Comm Event Log"
                    _ModbusMediaShort = "COM Log"
                Case ModbusFunctions.GetCommEventCounter
                    _ModbusMedia = "Comm Event Counter"
                    _ModbusMediaShort = "COM Cnt"
                Case Else
                    _ModbusMedia = "???"
                    _ModbusMediaShort = "???"
            End Select
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' This overload sets only the long media name; ModbusMediaShort keeps whatever it held before.
    ''' </summary>
    Friend Sub setFunction(ByVal sFunction As String)
        Dim iFnc As Integer
        Try
            ' Val reads leading digits, so "03 Read Holding" gives 3 and "5" gives 5. Text with no
            ' leading digit gives 0. A Nothing argument throws on Length, which is caught and
            ' leaves everything unchanged.
            If sFunction.Length > 1 Then
                'only get first 2 letters
                iFnc = CInt(Val(sFunction.Substring(0, 2)))
            Else
                iFnc = CInt(Val(sFunction))
            End If

            ModbusFnc = CType(iFnc, ModbusFunctions)
            Select Case ModbusFnc
                Case ModbusFunctions.RdCoil
                    _ModbusMedia = "Coil"
                Case ModbusFunctions.RdDiscInput
                    _ModbusMedia = "Discrete Input"
                Case ModbusFunctions.RdInputR
                    _ModbusMedia = "Input Register"
                Case ModbusFunctions.RdHoldingR
                    _ModbusMedia = "Holding Register"
                Case ModbusFunctions.WrSingleCoil
                    _ModbusMedia = "Coil"
                Case ModbusFunctions.WrSingleHR
                    _ModbusMedia = "Holding Register"
                Case ModbusFunctions.WrMultiCoil
                    _ModbusMedia = "Coil"
                Case ModbusFunctions.WrMultiHR
                    _ModbusMedia = "Holding Register"
                Case ModbusFunctions.RdFileRecord
                    _ModbusMedia = "File Record"
                Case ModbusFunctions.RdFIFOQueue
                    _ModbusMedia = "FIFO Queue"
                Case ModbusFunctions.RdExceptionStatus
                    _ModbusMedia = "Exception Status"
                Case ModbusFunctions.RdWrMultiHR
                    _ModbusMedia = "Holding Register"
                Case ModbusFunctions.MaskWriteHR
                    _ModbusMedia = "Holding Register Mask"
                Case ModbusFunctions.EncapsulatedInterfaceTransport
                    _ModbusMedia = "Encapsulated Interface Transport"
                Case ModbusFunctions.GetCommEventLog
                    _ModbusMedia = "Comm Event Log"
                Case ModbusFunctions.GetCommEventCounter
                    _ModbusMedia = "Comm Event Counter"
                Case Else
                    _ModbusMedia = "???"
            End Select
        Catch ex As Exception

        End Try
    End Sub

    Friend Sub setValueRaw(ByVal sVal As String)
        Try
            ' The pattern is unanchored and needs a leading 0, one to four hex digits and an h
            ' suffix, so "00FFh" matches and gives 255. Hex text without the leading 0 doesn't
            ' take this path.
            Dim rex As New System.Text.RegularExpressions.Regex("0[0-9a-fA-F]{1,4}[Hh]")
            Dim res As System.Text.RegularExpressions.Match = rex.Match(sVal)
            If res.Success Then
                'handle hex values
                Dim resVal As String = res.Value
                ' Drops the h suffix before parsing as base 16.
                resVal = resVal.Substring(0, resVal.Length - 1)
                Value = Convert.ToInt64(resVal, 16)
            Else
                ' For decimal text, CLng rounds any fraction, so "12.7" becomes 13.
                If IsNumeric(sVal.Trim) Then
                    'handle standard numeric value
                    Value = CLng(Val(sVal.Trim))
                Else
                    'handle invalid value
                    newLogEvent(LogTypes.WARN, "setValueRaw got invalid value: '" & sVal & "' (converting to 0)", "")
                    ' Invalid text is passed to newLogEvent as a warning and zeroes Value, which
                    ' raises PropertyChanged only if Value was nonzero.
                    Value = 0
                End If
            End If
        Catch ex As Exception
            ' Any exception, including a Nothing argument, also leaves Value at 0.
            newLogEvent(LogTypes.EROR, "setValueRaw error: " & ex.Message, "")
            Value = 0
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors setValueRaw, but invalid or failing input leaves NextValue unchanged. Setting
    ''' NextValue never raises PropertyChanged.
    ''' </summary>
    Friend Sub setNextValueRaw(ByVal sVal As String)
        Try
            Dim rex As New System.Text.RegularExpressions.Regex("0[0-9a-fA-F]{1,4}[Hh]")
            Dim res As System.Text.RegularExpressions.Match = rex.Match(sVal)
            If res.Success Then
                'handle hex values
                Dim resVal As String = res.Value
                resVal = resVal.Substring(0, resVal.Length - 1)
                NextValue = Convert.ToInt64(resVal, 16)
            Else
                If IsNumeric(sVal.Trim) Then
                    'handle standard numeric value
                    NextValue = CLng(Val(sVal.Trim))
                Else
                    'handle invalid value
                    newLogEvent(LogTypes.WARN, "setNextValueRaw got invalid value: '" & sVal & "' (converting to 0)", "")
                End If
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "setNextValueRaw error: " & ex.Message, "")
        End Try
    End Sub
    Friend Function getCopy() As ModbusValue
        Try
            ' Index, RequestID and DeviceAddress come through the constructor because RequestID
            ' can't be set afterwards.
            Dim newMbVal As New ModbusValue(RequestID, DeviceAddress, Index)
            newMbVal.IPAddress = IPAddress
            newMbVal.MediaBaseAddress = MediaBaseAddress
            newMbVal.MediaAddressOffset = MediaAddressOffset
            ' setFunction rebuilds the media names from the function code instead of copying the
            ' fields.
            newMbVal.setFunction(ModbusFnc)
            ' Event subscribers aren't copied, so setting Value on the fresh object notifies no
            ' one.
            newMbVal.NextValue = NextValue
            newMbVal.Value = Value
            Return newMbVal
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "getCopy error: " & ex.Message, "")
            ' After logging, a placeholder with RequestID -1 is returned, so callers always
            ' receive an object.
            Return New ModbusValue(-1, 0, 0)
        End Try
    End Function
End Class
