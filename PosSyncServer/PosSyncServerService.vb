''' <summary>
''' Windows service entry that passes service start and stop requests to a single daemon instance.
''' </summary>
Public Class PosSyncServerService
	Private m_pssdDaemon As New PosSyncServiceDaemon()

	Protected Overrides Sub OnStart(ByVal args() As String)
		m_pssdDaemon.StartService()
	End Sub

	Protected Overrides Sub OnStop()
		m_pssdDaemon.StopService()
	End Sub
End Class
