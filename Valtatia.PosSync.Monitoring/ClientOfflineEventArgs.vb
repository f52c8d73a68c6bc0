Option Strict On
Option Explicit On

'
' Summary:
'       Class for holding our event specific data
'
Public Class ClientOfflineEventArgs
    Inherits EventArgs

#Region " Private Member Declarations "
    '
    ' Summary:
    '   GUID for the client that went offline
    '
    Private _ClientID As Guid
#End Region

#Region " Public Properties "
    '
    ' Summary:
    '   ClientID that went offline
    '
    Public ReadOnly Property ClientID() As Guid
        Get
            Return Me._ClientID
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
    '
    Friend Sub New(ByVal gClientID As Guid)
        ' Only the client ID is carried. The constructor is Friend, so only this assembly creates
        ' these arguments, and the ID cannot change.
        Me._ClientID = gClientID
    End Sub

#End Region

End Class
