' Exposes the dceEditor control's connection string as a form property for callers.
Option Explicit On
Option Strict On

Public Class frmConnection

    Public Property ConnectionString() As String
        Get
            Return dceEditor.ConnectionString
        End Get
        Set(ByVal value As String)
            dceEditor.ConnectionString = value
        End Set
    End Property
End Class
