' Appends timestamped entries to a size-limited log file and wraps the Win32 ANSI profile
' functions for INI access. setLogFile must run before newLogEvent, because it stores the paths
' and creates the one-slot semaphore that serialises writers. The INI helpers do not use the log.
' They signal failure with an empty string or a zero result.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Module modLogFile

    Private LogFileName As String
    Private LogFileBack As String
    Private LogSemaphore As Semaphore

    ''' <summary>
    ''' Measured in thousands of bytes, so rollover happens past 5,000,000 bytes.
    ''' </summary>
    Private LogFileSize As Integer = 5000

    'declaration des fonctions API Win32 pour la gestion des fichiers ini
    Private Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias _
    "GetPrivateProfileStringA" (ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedBuffer As IntPtr, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer

    Private Declare Function WritePrivateProfileString Lib "kernel32.dll" Alias _
    "WritePrivateProfileStringA" (ByVal lpAppName As String, _
    ByVal lpKeyName As String, _
    ByVal lpString As String, _
    ByVal lplFilename As String) As Integer

    Private Declare Function WritePrivateProfileSection Lib "kernel32.dll" Alias _
    "WritePrivateProfileSectionA" (ByVal lpAppName As String, _
    ByVal lpString As String, _
    ByVal lpFileName As String) As Integer


    Sub setLogFile(ByVal logFile As String, ByVal logBack As String)
        LogFileName = logFile
        LogFileBack = logBack
        ' A count of 1 with a maximum of 1 admits one writer at a time.
        LogSemaphore = New Semaphore(1, 1)
    End Sub

    Sub newLogEvent(ByVal LogType As LogTypes, ByVal LogText As String, Optional ByVal sTime As String = "")
        Dim sFile As StreamWriter
        Dim FullText As String
        Dim NewFile As Boolean

        LogSemaphore.WaitOne()
        Try
            If sTime.Length = 0 Then
                FullText = Format(DateTime.Now, "dd.MM.yy HH:mm:ss.fff")
            Else
                FullText = sTime
            End If
            If LogFileName.Length = 0 Then
                LogFileName = "UnknownLogFile.txt"
            End If
            If Not File.Exists(LogFileName) Then
                NewFile = True
            Else
                Dim fi As New FileInfo(LogFileName)
                ' The log overwrites the backup and is then deleted, so only one older generation
                ' is kept.
                If fi.Length > LogFileSize * 1000 Then
                    fi.CopyTo(LogFileBack, True)
                    fi.Delete()
                    NewFile = True
                End If
            End If
            sFile = New StreamWriter(LogFileName, True)
            If NewFile Then
                sFile.WriteLine("* * * * * * * * * * * * * * * * * * * *")
                sFile.WriteLine("* Belrarex " & Application.ProductName & " version " & DisplayVersion & " Log File")
                sFile.WriteLine("* * * * * * * * * * * * * * * * * * * *")
                ' With empty text, a fresh file gets only the header. Exit Sub still runs Finally,
                ' so the semaphore is released.
                If LogText.Length = 0 Then
                    sFile.Close()
                    Exit Sub
                End If
            End If
            Dim sTmp As String
            sTmp = FullText & " " & LogType.ToString & " " & LogText
            ' Continuation lines of multi-line text are indented by 20 spaces beneath the first
            ' line.
            sTmp = sTmp.Replace(vbCrLf, vbCrLf & "                    ")
            sFile.WriteLine(sTmp)
            sFile.Close()

        Catch ex As Exception

        Finally
            Try
                ' Write errors are swallowed. A release beyond the count of 1 raises
                ' SemaphoreFullException, which is ignored.
                LogSemaphore.Release()
            Catch ex2 As SemaphoreFullException
            End Try
        End Try
    End Sub

    Friend Function ReadIniFile(ByVal strIniFile As String, ByVal SectionName As String, ByVal KeyName As String, Optional ByVal sDefValue As String = "") As String
        Dim sRet As String = ""
        Dim lRet As Integer
        Dim strDefault As String
        Dim lReturnString As IntPtr

        Try
            ' Allocates an unmanaged ANSI buffer of 1024 characters plus a terminator for the API
            ' to fill.
            lReturnString = Marshal.StringToHGlobalAnsi(New String(vbNullChar, 1024))
            strDefault = ""
            lRet = GetPrivateProfileString(SectionName, KeyName, strDefault, lReturnString, 1024, strIniFile)
            ' The API returns the number of characters copied, so a nonzero result reads back
            ' exactly that many. Both branches free the buffer.
            If lRet Then
                sRet = Marshal.PtrToStringAnsi(lReturnString, lRet)
                Marshal.FreeHGlobal(lReturnString)
            Else
                Marshal.FreeHGlobal(lReturnString)
                ' A missing or empty value falls back to the default, which is written to the file
                ' when non-empty so that later reads find it.
                sRet = sDefValue
                If sDefValue.Length Then
                    WritePrivateProfileString(SectionName, KeyName, sDefValue, strIniFile)
                End If
            End If
        Catch ex As Exception
            sRet = ""
        End Try
        Return sRet

    End Function

    Friend Function WriteIniFile(ByVal strIniFile As String, ByVal strSection As String, ByVal strKey As String, ByVal strValue As String) As Integer
        Dim lRet As Integer

        Try
            ' Returns the API result, nonzero on success, or 0 if the call throws.
            lRet = WritePrivateProfileString(strSection, strKey, strValue, strIniFile)
        Catch ex As Exception
            lRet = 0
        End Try
        Return lRet
    End Function

    Friend Function WriteIniSection(ByVal strIniFile As String, ByVal strSection As String, Optional ByVal strValue As String = "") As Integer
        Dim lRet As Integer

        Try
            ' Replaces every key in the section with the contents of strValue.
            lRet = WritePrivateProfileSection(strSection, strValue, strIniFile)
        Catch ex As Exception
            lRet = 0
        End Try
        Return lRet
    End Function


End Module
