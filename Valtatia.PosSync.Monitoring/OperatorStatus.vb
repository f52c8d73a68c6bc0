' Holds one operator's status as public fields that callers read and set directly. The nullable
' sale fields stay without a value unless a constructor or caller sets them.
Option Strict On
Option Explicit On

'
' Summary:
'       Class for holding the status of an operator
'
Public Class OperatorStatus

#Region " Public Member Declarations "
    Public OperatorCode As Integer
    Public TerminalName As String
    Public SaleID As Long?
    Public Total As Decimal?
    Public InTender As Boolean?
#End Region

#Region " Constructor "

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sets only OperatorCode, so TerminalName stays Nothing and SaleID, Total and InTender have no
    ''' value; with the parameterless constructor OperatorCode is zero.
    ''' </summary>
    Public Sub New(ByVal intOperatorCode As Integer)
        OperatorCode = intOperatorCode
    End Sub

    Public Sub New(ByVal intOperatorCode As Integer, ByVal strTerminalName As String, ByVal lngSaleID As Long?, ByVal decTotal As Decimal?, ByVal blnInTender As Boolean?)
        OperatorCode = intOperatorCode
        TerminalName = strTerminalName
        SaleID = lngSaleID
        Total = decTotal
        InTender = blnInTender
    End Sub

#End Region

End Class
