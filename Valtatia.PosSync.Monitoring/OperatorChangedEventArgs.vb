Option Strict On
Option Explicit On

'
' Summary:
'       Class for holding our event specific data
'
Public Class OperatorChangedEventArgs
    Inherits EventArgs

#Region " Private Member Declarations "
    Private _ClientID As Guid
    ''' <summary>
    ''' Nullable, so the event can carry no operator code at all. Handlers must check HasValue
    ''' before reading Value.
    ''' </summary>
    Private _OperatorCode As Integer?
#End Region

#Region " Public Properties "
    '
    ' Summary:
    '   ClientID whose operator changed
    '
    Public ReadOnly Property ClientID() As Guid
        Get
            Return Me._ClientID
        End Get
    End Property

    '
    ' Summary:
    '    Code of the operator now on the client
    '
    Public ReadOnly Property OperatorCode() As Integer?
        Get
            Return Me._OperatorCode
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
    '   intOperatorCode:
    '       Code of the operator now on the client
    '
    Friend Sub New(ByVal gClientID As Guid, ByVal intOperatorCode As Integer?)
        ' The constructor is Friend, and both values are fixed once the arguments are created.
        Me._ClientID = gClientID
        Me._OperatorCode = intOperatorCode
    End Sub

#End Region

End Class
