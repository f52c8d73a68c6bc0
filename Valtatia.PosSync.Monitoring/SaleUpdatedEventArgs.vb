Option Strict On
Option Explicit On

'
' Summary:
'       Class for holding our event specific data
'
Public Class SaleUpdatedEventArgs
    Inherits EventArgs

#Region " Private Member Declarations "
    Private _ClientID As Guid
    Private _SaleID As Long
    ''' <summary>
    ''' Total is a plain Decimal here and always present, while the status classes hold it as
    ''' nullable. Decimal keeps base-10 amounts exact, avoiding binary rounding.
    ''' </summary>
    Private _Total As Decimal
#End Region

#Region " Public Properties "
    '
    ' Summary:
    '   ClientID that updated the sale
    '
    Public ReadOnly Property ClientID() As Guid
        Get
            Return Me._ClientID
        End Get
    End Property

    '
    ' Summary:
    '    SaleID of the sale being updated
    '
    Public ReadOnly Property SaleID() As Long
        Get
            Return Me._SaleID
        End Get
    End Property

    '
    ' Summary:
    '    Monetary total of the sale being updated
    '
    Public ReadOnly Property Total() As Decimal
        Get
            Return Me._Total
        End Get
    End Property
#End Region

#Region " Constructor "

    '
    ' Summary:
    '       Constructor for initializing the EventArgs with specific data
    '
    ' Parameters
    '   gClientID:
    '       Guid for the client that the event is associated with
    '   lngSaleID:
    '       SaleID of the sale being updated
    '   decTotal:
    '       Monetary total of the sale being updated
    '
    Friend Sub New(ByVal gClientID As Guid, ByVal lngSaleID As Long, ByVal decTotal As Decimal)
        ' The constructor is Friend, so only this assembly creates these arguments, and all three
        ' values are fixed once set.
        Me._ClientID = gClientID
        Me._SaleID = lngSaleID
        Me._Total = decTotal
    End Sub

#End Region

End Class
