' Builds and shows an information box for the value selected in the dgvValues grid, listing its
' Modbus type and address plus the FBox parameters needed to read it. showValueInfo reads the
' selected row and splits its media text into type and address. It then derives an endianness flag
' from the driver version and asks four lookup helpers for text keyed by the selected value column
' (Me._SelectedValueColumn). Each helper catches its own errors, logs them through newLogEvent and
' returns a fallback string, so one bad lookup does not stop the box from appearing.
#Region " Imports "

Imports System.IO.Ports
Imports System.Text
Imports System.Net.Sockets
Imports System.ComponentModel

#End Region

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Help methods for the Value info form "

#Region " Help functions "

    ''' <summary>
    ''' iBaseAddress and iMediaCount come from the caller and are printed as the base address and
    ''' array size; iBaseAddress is also subtracted from the parsed address to give the index in the
    ''' array.
    ''' </summary>
    Private Sub showValueInfo(iBaseAddress As Integer, iMediaCount As Integer)
        ' These placeholder texts stay in the message when the media text has no space to split
        ' on, and the numeric address then stays 0.
        Dim sModbusType As String = "Type"
        Dim sModbusAddress As String = "Address"
        Dim iModbusAddressNumeric As Integer = 0
        Dim bCorrectEndianness As Boolean = True

        ' Any failure while reading the grid aborts the whole box and is only logged. Examples are
        ' no selected row, which makes SelectedRows(0) throw, or a cell value that cannot be
        ' treated as a string.
        Try
            ' Remove (\0) null characters
            Dim sVal As String = dgvValues.SelectedRows(0).Cells(Me._SelectedValueColumn).Value.replace(ControlChars.NullChar, "")

            Dim sMediaFull As String = dgvValues.SelectedRows(0).Cells("MediaFull").Value
            Dim sMediaAddress As String = dgvValues.SelectedRows(0).Cells("MediaAddressFullNO").Value
            Dim sValueKey As String = dgvValues.SelectedRows(0).Cells("ValueKey").Value

            ' Only the first two space-separated parts are used. For example, "HR 1005" gives type
            ' "HR" and address "1005". Val reads the leading digits, so the numeric address
            ' becomes 1005, and text with no leading number gives 0.
            Dim aMediaTypeAddress As String() = sMediaFull.Split(New Char() {CChar(" ")})

            If aMediaTypeAddress.Length > 1 Then
                sModbusType = aMediaTypeAddress(0)
                sModbusAddress = aMediaTypeAddress(1)
                iModbusAddressNumeric = CInt(Val(sModbusAddress))
            End If

            ' Drivers reporting a VersionInt below 2008100 clear the flag. The Int32 and float
            ' format helpers then give their alternate byte-order wording, and the library remark
            ' changes.
            If Gateway.Driver.VersionInt < 2008100 Then
                bCorrectEndianness = False
            End If

            Dim sRepresentation As String = getRepresentation(Me._SelectedValueColumn)
            Dim sInt32FBox As String = Me.getInt32FBoxFormat(bCorrectEndianness, Me._SelectedValueColumn)
            Dim sFloatFBox As String = Me.getFloatFBoxFormat(bCorrectEndianness, Me._SelectedValueColumn)
            Dim sLibVersionInfo As String = getFBoxLibVersionRemark(bCorrectEndianness)
            Dim sFunction As String = ""
            ' "Integer" is kept for HR, IR and unrecognised types; only Coil and DI switch the RCV
            ' line to "Bits".
            Dim sReadFormatConversion As String = "Integer"

            ' Matching is by prefix only, and the first match wins. A type matching none of the
            ' four leaves sFunction empty, so the Function line shows nothing.
            If sModbusType.StartsWith("HR") Then
                sFunction = "Function 3 (HR)"
            ElseIf sModbusType.StartsWith("IR") Then
                sFunction = "Function 4 (IR)"
            ElseIf sModbusType.StartsWith("Coil") Then
                sReadFormatConversion = "Bits"
                sFunction = "Function 1 (Coil)"
            ElseIf sModbusType.StartsWith("DI") Then
                sReadFormatConversion = "Bits"
                sFunction = "Function 2 (DI)"
            End If

            Dim sFBoxConversion As String = getFBoxFormatConversion(bCorrectEndianness, Me._SelectedValueColumn)

            ' Master Link offset, byte order and file number are fixed texts. Index in array is
            ' address minus base; with address 1005 and base 1000 it shows 5. When parsing failed
            ' it shows the negated base address.
            MessageBox.Show("Value :" & ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & sVal &
                ControlChars.NewLine & "Modbus type: " & ControlChars.Tab & ControlChars.Tab & sModbusType &
                ControlChars.NewLine & "Modbus address: " & ControlChars.Tab & ControlChars.Tab & sModbusAddress &
                ControlChars.NewLine & "Value representation: " & ControlChars.Tab & sRepresentation &
                ControlChars.NewLine & ControlChars.NewLine & "FBox parameters ------------------------------------ " &
                ControlChars.NewLine & "(Apply to library " & sLibVersionInfo & ")" &
                ControlChars.NewLine & ControlChars.NewLine & "  Master Link:" &
                ControlChars.NewLine & "    Address offset:" & ControlChars.Tab & ControlChars.Tab & "0" &
                ControlChars.NewLine & ControlChars.NewLine & "  Station:" &
                ControlChars.NewLine & "    Int 32bit format:" & ControlChars.Tab & ControlChars.Tab & sInt32FBox &
                ControlChars.NewLine & "    Float format:" & ControlChars.Tab & ControlChars.Tab & sFloatFBox &
                ControlChars.NewLine & "    Byte order:" & ControlChars.Tab & ControlChars.Tab & "Default" &
                ControlChars.NewLine & ControlChars.NewLine & "  RCV " & sReadFormatConversion & " direct " &
                ControlChars.NewLine & "    Function: " & ControlChars.Tab & ControlChars.Tab & sFunction &
                ControlChars.NewLine & "    Format conversion: " & ControlChars.Tab & sFBoxConversion &
                ControlChars.NewLine & "    Base address: " & ControlChars.Tab & ControlChars.Tab & iBaseAddress &
                ControlChars.NewLine & "    Array size: " & ControlChars.Tab & ControlChars.Tab & iMediaCount &
                ControlChars.NewLine & "    Index in array: " & ControlChars.Tab & ControlChars.Tab & CStr(iModbusAddressNumeric - iBaseAddress) &
                ControlChars.NewLine & "    File number: " & ControlChars.Tab & ControlChars.Tab & "0" &
                "", DisplayName, MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            ' On error no box is shown; the problem is only recorded in the log.
            newLogEvent(LogTypes.EROR, "showValRequestInfo error: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Maps a value column name to a readable description for the "Value representation" line. Any
    ''' name outside the fourteen listed columns yields "undefined", and an exception yields
    ''' "error".
    ''' </summary>
    Private Function getRepresentation(sColName As String) As String
        Dim sBack As String

        Try
            Select Case sColName
                Case "Val_Raw"
                    sBack = "16 bit raw"
                Case "Val_Int16_S"
                    sBack = "Integer 16bit signed"
                Case "Val_Int16_US"
                    sBack = "Integer 16bit unsigned"
                Case "Val_Hex"
                    sBack = "Integer 16bit hex"
                Case "Val_Bin"
                    sBack = "16bit binary"
                Case "Val_ASCII"
                    sBack = "16bit ASCII"
                Case "Val_2Byte"
                    sBack = "16bit in 2 bytes"

                Case "Val_Int32_S_LE"
                    sBack = "Integer 32bit signed, little endian"
                Case "Val_Int32_S_BE"
                    sBack = "Integer 32bit signed, big endian"
                Case "Val_Int32_US_LE"
                    sBack = "Integer 32bit unsigned, little endian"
                Case "Val_Int32_US_BE"
                    sBack = "Integer 32bit unsigned, big endian"

                Case "Val_IEEE_LE"
                    sBack = "32bit IEEE float, little endian"
                Case "Val_IEEE_BE"
                    sBack = "32bit IEEE float, big endian"
                Case "Val_FFP_LE"
                    sBack = "32bit FFP float, little endian"
                Case "Val_FFP_BE"
                    sBack = "32bit FFP float, big endian"
                Case Else
                    sBack = "undefined"
            End Select
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "getRepresentation error: " & ex.Message, "")
            sBack = "error"
        End Try

        Return sBack
    End Function

    ''' <summary>
    ''' The returned text depends only on the column name. 16-bit columns give "16 -&gt; 32", except
    ''' unsigned, which gives "16US -&gt; 32". Int32 and FFP columns give a 32 -&gt; 32 text, and
    ''' IEEE columns give "Fp*x -&gt; Int 32".
    ''' </summary>
    Private Function getFBoxFormatConversion(bCorrectEndianness As Boolean, sColName As String) As String
        Dim sBack As String

        Try
            Select Case sColName
                Case "Val_Raw"
                    sBack = "16 -> 32"
                Case "Val_Int16_S"
                    sBack = "16 -> 32"
                Case "Val_Int16_US"
                    sBack = "16US -> 32"
                Case "Val_Hex"
                    sBack = "16 -> 32"
                Case "Val_Bin"
                    sBack = "16 -> 32"
                Case "Val_ASCII"
                    sBack = "16 -> 32"
                Case "Val_2Byte"
                    sBack = "16 -> 32"

                Case "Val_Int32_S_LE"
                    sBack = "32 -> 32"
                Case "Val_Int32_S_BE"
                    sBack = "32 -> 32"
                Case "Val_Int32_US_LE"
                    sBack = "32 -> 32"
                Case "Val_Int32_US_BE"
                    sBack = "32 -> 32"

                Case "Val_IEEE_LE"
                    sBack = "Fp*x -> Int 32"
                Case "Val_IEEE_BE"
                    sBack = "Fp*x -> Int 32"
                Case "Val_FFP_LE"
                    sBack = "32 -> 32, then convert to FFP"
                Case "Val_FFP_BE"
                    sBack = "32 -> 32, then convert to FFP"
                Case Else
                    sBack = "undefined"
            End Select
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "getFBoxFormatConversion error: " & ex.Message, "")
            sBack = "error"
        End Try

        Return sBack
    End Function

    ''' <summary>
    ''' Only the four Int32 columns get an endianness text; all 16-bit and float columns report "Not
    ''' relevant". The wording depends on bCorrectEndianness from showValueInfo.
    ''' </summary>
    Private Function getInt32FBoxFormat(bCorrectEndianness As Boolean, sColName As String) As String
        Dim sBack As String

        Try
            Select Case sColName
                Case "Val_Raw", "Val_Int16_S", "Val_Int16_US", "Val_Hex", "Val_Bin", "Val_ASCII", "Val_2Byte"
                    sBack = "Not relevant"

                ' With the flag False, a little-endian column is reported as "Big endian". For
                ' example, Val_Int32_S_LE on a driver below the version threshold shows "Big
                ' endian".
                Case "Val_Int32_S_LE", "Val_Int32_US_LE"
                    If bCorrectEndianness = True Then
                        sBack = "Little endian"
                    Else
                        sBack = "Big endian"
                    End If

                ' With the flag False, a big-endian column is reported as the default
                ' little-endian setting rather than as big endian.
                Case "Val_Int32_S_BE", "Val_Int32_US_BE"
                    If bCorrectEndianness = True Then
                        sBack = "Big endian"
                    Else
                        sBack = "Default (Little endian)"
                    End If

                Case "Val_IEEE_LE", "Val_IEEE_BE", "Val_FFP_LE", "Val_FFP_BE"
                    sBack = "Not relevant"
                Case Else
                    sBack = "undefined"
            End Select
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "getRepresentation error: " & ex.Message, "")
            sBack = "error"
        End Try

        Return sBack
    End Function

    ''' <summary>
    ''' Gives the FBox float format text for the two IEEE columns, mirroring the Int32 helper.
    ''' 16-bit and Int32 columns report "Not relevant", and the FFP columns report "Not supported".
    ''' </summary>
    Private Function getFloatFBoxFormat(bCorrectEndianness As Boolean, sColName As String) As String
        Dim sBack As String

        Try
            Select Case sColName
                Case "Val_Raw", "Val_Int16_S", "Val_Int16_US", "Val_Hex", "Val_Bin", "Val_ASCII", "Val_2Byte"
                    sBack = "Not relevant"

                Case "Val_Int32_S_LE", "Val_Int32_US_LE", "Val_Int32_S_BE", "Val_Int32_US_BE"
                    sBack = "Not relevant"

                Case "Val_IEEE_LE"
                    If bCorrectEndianness = True Then
                        sBack = "Little endian"
                    Else
                        sBack = "Big endian"
                    End If

                ' With the flag False, Val_IEEE_BE shows "Little endian (Default)", and
                ' Val_IEEE_LE above shows "Big endian", following the same swap as the Int32
                ' helper.
                Case "Val_IEEE_BE"
                    If bCorrectEndianness = True Then
                        sBack = "Big endian"
                    Else
                        sBack = "Little endian (Default)"
                    End If

                Case "Val_FFP_LE"
                    sBack = "Not supported"
                Case "Val_FFP_BE"
                    sBack = "Not supported"

                Case Else
                    sBack = "undefined"
            End Select
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "getRepresentation error: " & ex.Message, "")
            sBack = "error"
        End Try

        Return sBack
    End Function

    ''' <summary>
    ''' Supplies the library text inserted into "(Apply to library ...)". It picks one of two
    ''' version patterns from the same flag that drives the format helpers, so the remark and the
    ''' byte-order texts always describe the same case.
    ''' </summary>
    Private Function getFBoxLibVersionRemark(bCorrectEndianness As Boolean) As String
        Dim sBack As String

        Try
            If bCorrectEndianness = True Then
                sBack = "2.8.1xx"
            Else
                sBack = "2.8.0xx"
            End If
        Catch ex As Exception
            newLogEvent(LogTypes.EROR, "getFBoxLibVersionRemark error: " & ex.Message, "")
            sBack = "2.8.???"
        End Try

        Return sBack
    End Function

#End Region

#End Region

    ''' <summary>
    ''' The attribute makes the debugger step over this method by default.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally guarantees the base form's Dispose runs even if disposing the components
        ' container throws.
        Try
            ' components is released only on an explicit dispose, not during finalization, and
            ' only when the container was created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
