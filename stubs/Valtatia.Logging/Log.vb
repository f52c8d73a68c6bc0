' Stand-in for the maker's logging library (Valtatia.Logging): the log levels, the log entry, the
' listener interface and the shared Log that hands each entry to its listeners.

''' <summary>
''' Log levels, least to most severe.
''' </summary>
Public Enum LogLevel
	Trace
	Debug
	Info
	Warning
	[Error]
	Fatal
End Enum

''' <summary>
''' One log line and its level.
''' </summary>
Public Class LogEntry
	Public Property Level As LogLevel
	Public Property Text As String

	Public Sub New(ByVal llLevel As LogLevel, ByVal strText As String)
		Level = llLevel
		Text = strText
	End Sub
End Class

''' <summary>
''' Receives the entries at or above its MinLogLevel.
''' </summary>
Public Interface ILogListener
	Property LogLevelForTag(ByVal tag As String) As LogLevel
	ReadOnly Property MinLogLevel As LogLevel
	Sub WriteLog(ByVal leEntry As LogEntry)
End Interface

''' <summary>
''' Hands every entry to each listener whose minimum level it reaches.
''' </summary>
Public NotInheritable Class Log
	Private Shared ReadOnly ms_lstListeners As New List(Of ILogListener)

	Private Sub New()
	End Sub

	Public Shared Sub AddListener(ByVal illListener As ILogListener)
		SyncLock ms_lstListeners
			If Not ms_lstListeners.Contains(illListener) Then ms_lstListeners.Add(illListener)
		End SyncLock
	End Sub

	Public Shared Sub RemoveListener(ByVal illListener As ILogListener)
		SyncLock ms_lstListeners
			ms_lstListeners.Remove(illListener)
		End SyncLock
	End Sub

	Public Shared Sub LogDebug(ByVal strText As String, Optional ByVal exError As Exception = Nothing)
		Write(LogLevel.Debug, strText, exError)
	End Sub

	Public Shared Sub LogInfo(ByVal strText As String, Optional ByVal exError As Exception = Nothing)
		Write(LogLevel.Info, strText, exError)
	End Sub

	Public Shared Sub LogWarning(ByVal strText As String, Optional ByVal exError As Exception = Nothing)
		Write(LogLevel.Warning, strText, exError)
	End Sub

	Public Shared Sub LogError(ByVal strText As String, Optional ByVal exError As Exception = Nothing)
		Write(LogLevel.Error, strText, exError)
	End Sub

	Public Shared Sub LogFatal(ByVal strText As String, Optional ByVal exError As Exception = Nothing)
		Write(LogLevel.Fatal, strText, exError)
	End Sub

	''' <summary>
	''' The exception, when given, is appended to the text. A listener that throws does not stop
	''' the others.
	''' </summary>
	Private Shared Sub Write(ByVal llLevel As LogLevel, ByVal strText As String, ByVal exError As Exception)
		Dim leEntry As New LogEntry(llLevel, If(exError Is Nothing, strText, strText & " " & exError.ToString()))
		Dim lstListeners As List(Of ILogListener)
		SyncLock ms_lstListeners
			lstListeners = New List(Of ILogListener)(ms_lstListeners)
		End SyncLock
		For Each illListener As ILogListener In lstListeners
			If llLevel >= illListener.MinLogLevel Then
				Try
					illListener.WriteLog(leEntry)
				Catch
				End Try
			End If
		Next
	End Sub
End Class
