' Pairs a Modbus function code with a display name, and turns an integer into one of two register
' address offset choices.
Imports System
Imports System.ComponentModel

Public Class ModFunctions
    Public Property ModFunction As ModbusFunctions
    Public Property Name As String

    Public ReadOnly Property DisplayName As String
        Get
            ' A code of 3 named X shows as "03 X"; D2 pads single-digit codes to two digits.
            Return CInt(Me.ModFunction).ToString("D2") & " " & Me.Name
        End Get
    End Property

    Public Sub New(iCode As ModbusFunctions, ByVal sName As String)
        Me.ModFunction = iCode
        Me.Name = sName
    End Sub

End Class

Public Class ModOffsets
    Public Property Offset As Integer
    Public Property Name As String

    Public Sub New(iValue As Integer)
        ' Only zero means no offset; any other value, even 5, gives -1.
        If iValue = 0 Then
            Me.Offset = 0
            Me.Name = "No offset"
        Else
            Me.Offset = -1
            Me.Name = "-1 (Modicon)"
        End If

    End Sub
End Class
