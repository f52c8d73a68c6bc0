' Carries a snapshot of terminal and operator statuses as event data. The assembly builds it from
' two lists, and handlers read them back through read-only properties.
Option Strict On
Option Explicit On
Imports System

Public Class FullStatusUpdateEventArgs
    Inherits EventArgs

#Region " Private Member Declarations "
    Private _TerminalStatuses As List(Of TerminalStatus)
    Private _OperatorStatuses As List(Of OperatorStatus)
#End Region

#Region " Public Properties "
    Public ReadOnly Property TerminalStatuses() As List(Of TerminalStatus)
        Get
            Return _TerminalStatuses
        End Get
    End Property

    Public ReadOnly Property OperatorStatuses() As List(Of OperatorStatus)
        Get
            Return _OperatorStatuses
        End Get
    End Property
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Keeps references to the lists passed in, not copies, so later changes to those lists show
    ''' through the properties; a Nothing argument is stored as is.
    ''' </summary>
    Friend Sub New(ByVal lstTerminalStatuses As List(Of TerminalStatus), ByVal lstOperatorStatuses As List(Of OperatorStatus))
        Me._OperatorStatuses = lstOperatorStatuses
        Me._TerminalStatuses = lstTerminalStatuses
    End Sub
#End Region

End Class
