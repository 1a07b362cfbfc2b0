' Declares the private message-severity enum and the public delegate signatures for direct and
' gateway Modbus values, communication events, connection state, log messages, port settings,
' single-shot triggers and settings changes.
Imports System.IO
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Explicit values 0 to 2 rank severities, so Error compares highest.
    ''' </summary>
    Private Enum AppMessageType
        Normal = 0
        Warning = 1
        [Error] = 2
    End Enum

    Public Delegate Sub _NewDirectValues(ByVal req As ClassModbusRequest)
    Public Delegate Sub _NewDirectCommEvent(ByVal commType As CommTypes, ByVal sMessage As String, ByVal iProg As Integer)
    Public Delegate Sub _NewDirectConnectionState(ByVal ConnState As ConnectionState, ByVal sErrMsg As String)
    Public Delegate Sub _NewDirectLogMessage(ByVal logType As LogTypes, ByVal sMsg As String, ByVal bShowStatus As Boolean)
    ''' <summary>
    ''' Same signature as the direct-values delegate; only the type name differs.
    ''' </summary>
    Public Delegate Sub _NewGatewayValues(ByVal req As ClassModbusRequest)
    Public Delegate Sub _NewGatewayCommEvent(ByVal commType As CommTypes, ByVal sMessage As String, ByVal iProg As Integer)
    Public Delegate Sub _NewGatewayLogMessage(ByVal logType As LogTypes, ByVal sMsg As String, ByVal bShowStatus As Boolean)
    Public Delegate Sub _NewGatewayModLinkPortSettings()
    ''' <summary>
    ''' Takes the request's integer ID rather than the request itself.
    ''' </summary>
    Public Delegate Sub _TriggerSingleShot(ByVal iReqID As Integer)
    Public Delegate Sub _TriggerSettingsChange()

End Class
