Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' A real Modbus slave (stubs/modbus/slave.py on Debian's pymodbus) on this machine, and for RTU a
''' serial line made of a socat pseudo-terminal pair. Disposing ends them.
''' </summary>
Public Class ModbusSlave
    Implements IDisposable

    ''' <summary>
    ''' Five directories above the folder holding the test binaries; the slave script and the
    ''' gateway project files are looked up from here.
    ''' </summary>
    Public Shared ReadOnly RepoDir As String = Path.GetFullPath(Path.Combine(BinDir, "..", "..", "..", "..", ".."))
    Private ReadOnly _processes As New List(Of Process)
    ''' <summary>
    ''' For RTU: the pseudo-terminal the program opens as its COM port.
    ''' </summary>
    Public ReadOnly Property ProgramPort As String

    Public Sub New(sProtocol As String, iPort As Integer)
        Dim sArgs As String = sProtocol & " 127.0.0.1 " & iPort
        If sProtocol = "rtu" Then
            ' socat links two pseudo-terminals, and with -d -d it reports the name of each one on
            ' stderr in a "PTY is ..." line. That is the only place the names can be read from.
            Dim socat As Process = Start("socat", "-d -d pty,raw,echo=0 pty,raw,echo=0")
            Dim ptys As New List(Of String)
            ' Stderr lines that do not match are skipped until both names are known. The first
            ' name goes to the program and the second to the slave.
            Do While ptys.Count < 2
                Dim m As Match = Regex.Match(socat.StandardError.ReadLine(), "PTY is (\S+)")
                If m.Success Then ptys.Add(m.Groups(1).Value)
            Loop
            ProgramPort = ptys(0)
            ' For RTU the slave gets its own terminal at 9600 baud in place of a host and port.
            sArgs = "rtu " & ptys(1) & " 9600"
        End If
        Start("/usr/bin/python3", Path.Combine(RepoDir, "stubs", "modbus", "slave.py") & " " & sArgs)
        If sProtocol = "tcp" Then
            ' The test polls with a throwaway TCP connect every 100 ms. After ten seconds the
            ' filter stops catching, so the last SocketException leaves the constructor.
            Dim limit As Date = Now.AddSeconds(10)
            Do
                Try
                    Using probe As New TcpClient("127.0.0.1", iPort)
                    End Using
                    Exit Do
                Catch ex As SocketException When Now < limit
                    Threading.Thread.Sleep(100)
                End Try
            Loop
        Else
            ' UDP and a serial line take no connection that could show the slave is ready, so
            ' there is only a fixed wait.
            Threading.Thread.Sleep(1500)
        End If
    End Sub

    Private Function Start(sFile As String, sArgs As String) As Process
        Dim info As New ProcessStartInfo(sFile, sArgs) With {.UseShellExecute = False, .RedirectStandardError = True}
        ' Removing LD_PRELOAD keeps the test host's preload out of socat and the slave.
        info.EnvironmentVariables.Remove("LD_PRELOAD")
        Dim p As Process = Process.Start(info)
        ' Every process is recorded here, socat before the slave, so that Dispose can end them.
        _processes.Add(p)
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In _processes
            ' WaitForExit is called even after Kill, so each process is gone before Dispose
            ' returns.
            If Not p.HasExited Then p.Kill()
            p.WaitForExit()
        Next
    End Sub
End Class
