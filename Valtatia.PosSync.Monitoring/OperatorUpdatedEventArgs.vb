Option Strict On
Option Explicit On

'
' Summary:
'       Class for holding our event specific data
'
Public Class OperatorUpdatedEventArgs
    Inherits EventArgs

#Region " Private Member Declarations "
    ''' <summary>
    ''' Keyed by operator code rather than ClientID, and not nullable, unlike
    ''' OperatorChangedEventArgs.OperatorCode.
    ''' </summary>
    Private _OperatorCode As Integer
    ''' <summary>
    ''' The remaining fields match the five-argument OperatorStatus constructor in order, and each
    ''' may be Nothing. Check HasValue on the nullable ones before use.
    ''' </summary>
    Private _TerminalName As String
    Private _SaleID As Long?
    Private _Total As Decimal?
    Private _InTender As Boolean?

#End Region

#Region " Public Properties "

    Public ReadOnly Property OperatorCode() As Integer
        Get
            Return Me._OperatorCode
        End Get
    End Property

    '
    ' Summary:
    '   Name of the Terminal
    '
    Public ReadOnly Property TerminalName() As String
        Get
            Return Me._TerminalName
        End Get
    End Property

    '
    ' Summary:
    '    SaleID of the sale being loaded
    '
    Public ReadOnly Property SaleID() As Long?
        Get
            Return Me._SaleID
        End Get
    End Property

    '
    ' Summary:
    '    Monetary total of the sale being loaded
    '
    Public ReadOnly Property Total() As Decimal?
        Get
            Return Me._Total
        End Get
    End Property

    '
    ' Summary:
    '       Terminal will be in tender mode
    '
    Public ReadOnly Property InTender() As Boolean?
        Get
            Return Me._InTender
        End Get
    End Property
#End Region

#Region " Constructor "

    '
    ' Summary:
    '       Constructor for initializing the EventArgs with specific data
    '
    ' Parameters
    '   intOperatorCode:
    '       Code of the operator that the event is associated with
    '   strTerminalName:
    '       Name of the Terminal
    '   lngSaleID:
    '       SaleID of the sale being loaded
    '   decTotal:
    '       Monetary total of the sale being loaded
    '   blnInTender:
    '       Terminal will be in tender mode
    '
    Friend Sub New(ByVal intOperatorCode As Integer, ByVal strTerminalName As String, ByVal lngSaleID As Long?, ByVal decTotal As Decimal?, ByVal blnInTender As Boolean?)
        ' The constructor is Friend, so only this assembly creates these arguments, and the values
        ' are fixed once set.
        Me._OperatorCode = intOperatorCode
        Me._TerminalName = strTerminalName
        Me._SaleID = lngSaleID
        Me._Total = decTotal
        Me._InTender = blnInTender
    End Sub

#End Region

End Class
