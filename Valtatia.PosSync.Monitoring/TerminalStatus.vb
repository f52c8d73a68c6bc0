' Holds the status of one terminal as read-write properties over private fields: its client GUID,
' name and version, plus operator, sale, total and tender state. The operator, sale, total and
' tender fields are nullable and stay without a value until set. Three constructors fill in
' nothing, only the identity fields, or every field.
Option Strict On
Option Explicit On

'
' Summary:
'       Class for holding the status of a terminal
'
Public Class TerminalStatus

#Region " Private Member Declarations "
    Private _ClientID As Guid
    Private _TerminalName As String
    Private _TerminalVersion As Version
    ''' <summary>
    ''' Has no value unless set, which is how the parameterless and three-argument constructors
    ''' leave it, along with SaleID, Total and InTender.
    ''' </summary>
    Private _OperatorCode As Integer?
    Private _SaleID As Long?
    Private _Total As Decimal?
    Private _InTender As Boolean?
#End Region

#Region " Public Properties "
    Public Property ClientID() As Guid
        Get
            Return _ClientID
        End Get
        Set(ByVal value As Guid)
            _ClientID = value
        End Set
    End Property

    Public Property TerminalName() As String
        Get
            Return _TerminalName
        End Get
        Set(ByVal value As String)
            _TerminalName = value
        End Set
    End Property

    Public Property TerminalVersion() As Version
        Get
            Return _TerminalVersion
        End Get
        Set(ByVal value As Version)
            _TerminalVersion = value
        End Set
    End Property

    Public Property OperatorCode() As Integer?
        Get
            Return _OperatorCode
        End Get
        Set(ByVal value As Integer?)
            _OperatorCode = value
        End Set
    End Property

    Public Property SaleID() As Long?
        Get
            Return _SaleID
        End Get
        Set(ByVal value As Long?)
            _SaleID = value
        End Set
    End Property

    Public Property Total() As Decimal?
        Get
            Return _Total
        End Get
        Set(ByVal value As Decimal?)
            _Total = value
        End Set
    End Property

    Public Property InTender() As Boolean?
        Get
            Return _InTender
        End Get
        Set(ByVal value As Boolean?)
            _InTender = value
        End Set
    End Property
#End Region

#Region " Constructor "

    ''' <summary>
    ''' Leaves ClientID as Guid.Empty, TerminalName and TerminalVersion as Nothing, and the four
    ''' nullable fields without a value.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sets only the identity fields; OperatorCode, SaleID, Total and InTender keep no value until
    ''' assigned.
    ''' </summary>
    Public Sub New(ByVal gClientID As Guid, ByVal strTerminalName As String, ByVal vTerminalVersion As Version)
        ' Assigns through the properties rather than the fields; each setter only stores its
        ' value, so the outcome is the same as writing the field.
        ClientID = gClientID
        TerminalName = strTerminalName
        TerminalVersion = vTerminalVersion
    End Sub

    ''' <summary>
    ''' Passing Nothing for any nullable argument leaves that field without a value, as the shorter
    ''' constructors do.
    ''' </summary>
    Public Sub New(ByVal gClientID As Guid, ByVal strTerminalName As String, ByVal vTerminalVersion As Version, ByVal intOperatorCode As Integer?, ByVal lngSaleID As Long?, ByVal decTotal As Decimal?, ByVal blnInTender As Boolean?)
        ClientID = gClientID
        TerminalName = strTerminalName
        TerminalVersion = vTerminalVersion
        OperatorCode = intOperatorCode
        SaleID = lngSaleID
        Total = decTotal
        InTender = blnInTender
    End Sub

#End Region

End Class
