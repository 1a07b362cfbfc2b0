' Builds the gateway's connector list from the _System.sy5 symbol file in the same folder as
' SettingsFile. Each matching gateway line becomes one ModLink_Connector with a channel type,
' number and database address, appended to Gateway.connectors. Gateway must already exist.
' Failures set PCD.ErrMsg and return False.
Option Compare Text
Imports System.IO
Module modChannels

    Friend Function getChannelsSymbol() As Boolean
        ' Declared outside the Try so that Finally can close the reader on every exit, including
        ' the early Return False branches.
        Dim TextReader As System.IO.StreamReader = Nothing
        Try
            Dim ChannelSymbol As ModLink_Connector
            Dim ChannelType As String
            Dim ChannelNum As String

            ' The list is replaced on every call, and a failure part way through leaves the
            ' connectors added so far.
            Gateway.connectors = New List(Of ModLink_Connector)
            Dim sPG5File As String = IO.Path.GetDirectoryName(SettingsFile)

            sPG5File = Path.Combine(sPG5File, "_System.sy5")
            If File.Exists(sPG5File) Then
                Dim sLine As String
                TextReader = New System.IO.StreamReader(sPG5File, System.Text.Encoding.Default)
                Dim LineDescr() As String
                Do While TextReader.Peek > 0
                    sLine = TextReader.ReadLine
                    If sLine.StartsWith("s.NgbMod") Then
                        LineDescr = sLine.Split(" "c)
                        If LineDescr.Length >= 4 Then
                            If LineDescr(0).EndsWith(".gateway") Then
                                ' Fields are cut at fixed offsets after the 8-character prefix.
                                ' For s.NgbMod.SL1.gateway, characters 9–10 give SL, and the text
                                ' from index 11 up to the last dot gives 1.
                                ChannelType = LineDescr(0).Substring(9, 2)
                                ChannelNum = LineDescr(0).Substring(11, LineDescr(0).LastIndexOf(".") - 11)
                                ' Option Compare Text makes this Select Case ignore case. Any
                                ' other type skips the line.
                                Select Case ChannelType
                                    Case "SL"
                                        ChannelSymbol = New ModLink_Connector(ModLink_ChannelTypes.Serial)
                                    Case "IP"
                                        ChannelSymbol = New ModLink_Connector(ModLink_ChannelTypes.IP)
                                    Case Else
                                        Continue Do
                                End Select
                                If IsNumeric(ChannelNum) Then
                                    ' Channel numbers 0, 1001 and 1002 all collapse to 0.
                                    Select Case CInt(ChannelNum)
                                        Case 0, 1001, 1002
                                            ChannelSymbol.Number = 0
                                        Case Else
                                            ChannelSymbol.Number = CInt(ChannelNum)
                                    End Select
                                Else
                                    ' If the text from index 11 is not numeric, the number is
                                    ' re-read from index 13 and offset by 2000, so 3 becomes 2003.
                                    ChannelNum = LineDescr(0).Substring(13, LineDescr(0).LastIndexOf(".") - 13)
                                    If IsNumeric(ChannelNum) Then
                                        ChannelSymbol.Number = ChannelNum + 2000
                                    Else
                                        PCD.ErrMsg = "Invalid Channel symbol num (" & ChannelNum & ")  in the current PG5 project ! The used channel type is probably not implemented in NG-MScan2."
                                        Return False
                                    End If
                                End If
                                ' The fourth space-separated field must be numeric; otherwise the
                                ' exception is reported by the Catch block.
                                ChannelSymbol.DBAddress = CInt(LineDescr(3))
                                Gateway.connectors.Add(ChannelSymbol)
                            End If
                        End If
                    End If
                Loop
            Else
                PCD.ErrMsg = "Invalid _System.sy5 file : " & sPG5File
                Return False
            End If
            Return True
        Catch ex As Exception
            PCD.ErrMsg = "Get symbol Error : " & ex.Message
            Return False
        Finally
            If TextReader IsNot Nothing Then TextReader.Close()
        End Try
    End Function


End Module
