' Stand-in for the maker's logging library (Valtatia.Logging): a listener that appends dated lines
' to one file a day in its folder.

Public Class FileLogListener
	Implements ILogListener

	Private ReadOnly m_llLevel As LogLevel
	Private ReadOnly m_strFolder As String
	Private ReadOnly m_strPrefix As String
	Private ReadOnly m_objSyncRoot As New Object

	Public Sub New(ByVal llLevel As LogLevel, ByVal strFolder As String, ByVal strPrefix As String)
		m_llLevel = llLevel
		m_strFolder = strFolder
		m_strPrefix = strPrefix
	End Sub

	''' <summary>
	''' Tags are not used: every tag has the listener's level.
	''' </summary>
	Public Property LogLevelForTag(ByVal tag As String) As LogLevel Implements ILogListener.LogLevelForTag
		Get
			Return m_llLevel
		End Get
		Set(value As LogLevel)
		End Set
	End Property

	Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel
		Get
			Return m_llLevel
		End Get
	End Property

	Public Sub WriteLog(ByVal leEntry As LogEntry) Implements ILogListener.WriteLog
		Dim dtNow As DateTime = DateTime.Now
		SyncLock m_objSyncRoot
			IO.Directory.CreateDirectory(m_strFolder)
			IO.File.AppendAllText(IO.Path.Combine(m_strFolder, m_strPrefix & dtNow.ToString("yyyyMMdd") & ".txt"), dtNow.ToString("yyyy-MM-dd HH:mm:ss.fff") & " [" & leEntry.Level.ToString() & "] " & leEntry.Text & Environment.NewLine)
		End SyncLock
	End Sub
End Class
