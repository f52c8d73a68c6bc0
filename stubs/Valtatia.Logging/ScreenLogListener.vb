' Stand-in for the maker's logging library (Valtatia.Logging): a list control that shows the log
' entries at or above its LogLevel, on its own UI thread.

Public Class ScreenLogListener
	Inherits ListBox
	Implements ILogListener

	''' <summary>
	''' The entries shown from now on are those at or above this level.
	''' </summary>
	Public Property LogLevel As LogLevel = LogLevel.Info

	Public Sub New()
		IntegralHeight = False
		HorizontalScrollbar = True
		Log.AddListener(Me)
	End Sub

	''' <summary>
	''' Tags are not used: every tag has the control's level.
	''' </summary>
	Public Property LogLevelForTag(ByVal tag As String) As LogLevel Implements ILogListener.LogLevelForTag
		Get
			Return LogLevel
		End Get
		Set(value As LogLevel)
		End Set
	End Property

	Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel
		Get
			Return LogLevel
		End Get
	End Property

	Public Sub WriteLog(ByVal leEntry As LogEntry) Implements ILogListener.WriteLog
		Dim strLine As String = DateTime.Now.ToString("HH:mm:ss") & " [" & leEntry.Level.ToString() & "] " & leEntry.Text
		If InvokeRequired Then
			BeginInvoke(Sub() AddLine(strLine))
		Else
			AddLine(strLine)
		End If
	End Sub

	Private Sub AddLine(ByVal strLine As String)
		If IsDisposed Then Return
		Items.Add(strLine)
		TopIndex = Items.Count - 1
	End Sub

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Log.RemoveListener(Me)
		MyBase.Dispose(disposing)
	End Sub
End Class
