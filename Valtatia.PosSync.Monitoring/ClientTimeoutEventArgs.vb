Option Strict On
Option Explicit On

'
' Summary:
'       Class for holding our event specific data
'
Public Class ClientTimeoutEventArgs
    Inherits EventArgs

#Region " Private Member Declarations "
    Private _ClientID As Guid
#End Region

#Region " Public Properties "
    '
    ' Summary:
    '       ClientID that connected to the server and may have not completed a successful login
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
        ' Carries only the client ID, like ClientOfflineEventArgs. The Friend constructor means
        ' only this assembly creates it.
        Me._ClientID = gClientID
    End Sub

#End Region

End Class
