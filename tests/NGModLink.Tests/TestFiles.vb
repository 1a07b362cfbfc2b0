''' <summary>
''' Files the tests hand to the program, made fresh in a folder of their own.
''' </summary>
Public Module TestFiles
    Public ReadOnly WorkDir As String = Path.Combine(Path.GetTempPath(), "ngmodlink-tests")

    ''' <summary>
    ''' Writes a settings file as the program writes them, with the given sections, and returns
    ''' its path.
    ''' </summary>
    Public Function WriteSettings(sName As String, ParamArray sSections() As String) As String
        Directory.CreateDirectory(WorkDir)
        Dim sFile As String = Path.Combine(WorkDir, sName & ".ngls")
        File.WriteAllText(sFile, ";;NG-ModLink settings file" & vbLf & "[NG-ModLink]" & vbLf & String.Join(vbLf, sSections).Replace(" | ", vbLf) & vbLf)
        Return sFile
    End Function

    ''' <summary>
    ''' A request section: "Req000 | Active=1 | Function=3 | ...".
    ''' </summary>
    Public Function Req(iIndex As Integer, ParamArray sKeys() As String) As String
        Return "[Req" & iIndex.ToString("D3") & "]" & vbLf & String.Join(vbLf, sKeys)
    End Function

    Public Function Requests(iCount As Integer) As String
        Return "[Requests]" & vbLf & "RequestCount=" & iCount
    End Function

    ''' <summary>
    ''' Lays the direct Modbus marker file beside the program, or takes it away.
    ''' </summary>
    Public Sub OfferDirectModbus(bOffered As Boolean)
        Dim sMarker As String = Path.Combine(BinDir, "UseDirectModbus_X")
        If bOffered Then File.WriteAllText(sMarker, "") Else File.Delete(sMarker)
    End Sub

    Public Function Log() As String
        Return File.ReadAllText(Path.Combine(DataDir, "Log", "NGModLink.log"))
    End Function
End Module
