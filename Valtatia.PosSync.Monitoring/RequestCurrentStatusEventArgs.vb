' Event data handed to handlers empty so that they can fill in the current operator and terminal
' statuses. Both lists are created with the object and exposed read-only, so handlers add to them
' rather than replace them.
Option Strict On
Option Explicit On

'
' Summary:
'       Class for holding our event specific data
'
Public Class RequestCurrentStatusEventArgs
    Inherits EventArgs

#Region " Private Member Declarations "
    Private _OperatorStatuses As New List(Of OperatorStatus)
    Private _TerminalStatuses As New List(Of TerminalStatus)

#End Region

#Region " Public Properties "
    ''' <summary>
    ''' Returns the same list on each call, so items one handler adds are seen by later handlers and
    ''' by any code holding this object.
    ''' </summary>
    Public ReadOnly Property OperatorStatuses() As List(Of OperatorStatus)
        Get
            Return _OperatorStatuses
        End Get
    End Property

    Public ReadOnly Property TerminalStatuses() As List(Of TerminalStatus)
        Get
            Return _TerminalStatuses
        End Get
    End Property

#End Region

#Region " Constructor "

    '
    ' Summary:
    '       Constructor for initializing the EventArgs
    '
    Friend Sub New()


    End Sub

#End Region

End Class
