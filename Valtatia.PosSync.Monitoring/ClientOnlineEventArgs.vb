Option Strict On
Option Explicit On

'
' Summary:
'       Class for holding our event specific data
'
Public Class ClientOnlineEventArgs
    Inherits EventArgs

#Region " Private Member Declarations "
    Private _ClientID As Guid
    ''' <summary>
    ''' The name and version are stored as given and may be Nothing. Version is a reference type, so
    ''' a missing version shows as Nothing rather than as a zero version.
    ''' </summary>
    Private _TerminalName As String
    Private _TerminalVersion As Version

#End Region

#Region " Public Properties "
    '
    ' Summary:
    '   ClientID that connected to the server and may have not completed a successful login
    '
    Public ReadOnly Property ClientID() As Guid
        Get
            Return Me._ClientID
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
    '   Version of the Terminal software and components
    '
    Public ReadOnly Property TerminalVersion() As Version
        Get
            Return Me._TerminalVersion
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
    '   strTerminalName:
    '       Name of the Terminal
    '   vTerminalVersion:
    '       Version of the Terminal software and components
    '
    Friend Sub New(ByVal gClientID As Guid, ByVal strTerminalName As String, ByVal vTerminalVersion As Version)
        ' These three values match, in order, the parameters of the three-argument TerminalStatus
        ' constructor.
        Me._ClientID = gClientID
        Me._TerminalName = strTerminalName
        Me._TerminalVersion = vTerminalVersion
    End Sub

#End Region

End Class
