Option Strict On
Option Explicit On

'
' Summary:
'       Class for holding our event specific data
'
Public Class SaleCreatedEventArgs
    Inherits EventArgs

#Region " Private Member Declarations "
    Private _ClientID As Guid
    ''' <summary>
    ''' SaleID is a plain Long, so every created sale is identified.
    ''' </summary>
    Private _SaleID As Long
#End Region

#Region " Public Properties "
    '
    ' Summary:
    '   ClientID that created the sale
    '
    Public ReadOnly Property ClientID() As Guid
        Get
            Return Me._ClientID
        End Get
    End Property

    '
    ' Summary:
    '    SaleID of the sale being created
    '
    Public ReadOnly Property SaleID() As Long
        Get
            Return Me._SaleID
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
    '       SaleID of the sale being created
    '
    Friend Sub New(ByVal gClientID As Guid, ByVal lngSaleID As Long)
        ' The constructor is Friend, so only this assembly creates these arguments, and both
        ' values are fixed once set.
        Me._ClientID = gClientID
        Me._SaleID = lngSaleID
    End Sub

#End Region

End Class
