Imports System.Data.SqlClient
Imports Valtatia.DatabaseUpgrade
Imports Valtatia.Logging

''' <summary>
''' Starting/stopping service
''' </summary>
Public Class PosSyncServiceDaemon
	''' <summary>
	''' Object used as a sync root
	''' </summary>
	Private m_objSyncRoot As New Object
	''' <summary>
	''' Whether the service has started
	''' </summary>
	Private m_blnStarted As Boolean = False
	''' <summary>
	''' Whether a start attempt is in progress
	''' </summary>
	Private m_blnStartAttemptInProgress As Boolean = False
	''' <summary>
	''' Whether the service has been stopped
	''' </summary>
	Private m_blnStopped As Boolean = False
	''' <summary>
	''' Startup timer
	''' </summary>
	Private WithEvents m_tStartupTimer As System.Timers.Timer
	''' <summary>
	''' Sync server
	''' </summary>
	Private m_ssServer As SyncServer
	''' <summary>
	''' Attempts to start the service
	''' </summary>
	Public Sub StartService()
		Log.LogInfo("Attempting immediate start of service daemon")
		' TryStart returns False only when the database cannot be reached or the sync server
		' fails to construct. A failed structure check does not stop startup.
		If Not TryStart() Then
			Log.LogWarning("Unable to start service daemon. Database may not be contactable yet. Service will retry periodically before starting daemon.")
			SyncLock m_objSyncRoot
				' The 10000 ms timer repeats until it is stopped. It is created under the sync
				' root because StopService disposes it under the same lock.
				m_tStartupTimer = New System.Timers.Timer(10000) ' Check every 10 seconds.
				m_tStartupTimer.Start()
			End SyncLock
		End If
	End Sub

	''' <summary>
	''' Stops the service
	''' </summary>
	Public Sub StopService()
		Log.LogInfo("Stopping service")
		SyncLock m_objSyncRoot
			m_blnStopped = True
			If m_tStartupTimer IsNot Nothing Then
				m_tStartupTimer.Stop()
				m_tStartupTimer.Dispose()
				m_tStartupTimer = Nothing
			End If
			If m_ssServer IsNot Nothing Then
				m_ssServer.Dispose()
				m_ssServer = Nothing
			End If
		End SyncLock

	End Sub

	''' <summary>
	''' Handles the attempt to start
	''' </summary>
	Private Sub m_tStartupTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_tStartupTimer.Elapsed
		' Ensure only one thread is allowed to try to start at a time
		SyncLock m_objSyncRoot
			' Elapsed runs on pool threads, and one attempt (5 s probe plus upgrade) can
			' outlast the 10 s interval. A tick arriving mid-attempt is dropped, not queued.
			If m_blnStartAttemptInProgress Then
				Return
			Else
				m_blnStartAttemptInProgress = True
			End If
		End SyncLock

		Try
			If TryStart() Then
				SyncLock m_objSyncRoot
					' StopService may already have cleared the timer, hence the null check.
					If m_tStartupTimer IsNot Nothing Then
						m_tStartupTimer.Stop()
						m_tStartupTimer.Dispose()
						m_tStartupTimer = Nothing
					End If
					' A stop that came while this attempt ran found no server yet: release it here.
					If m_blnStopped AndAlso m_ssServer IsNot Nothing Then
						m_ssServer.Dispose()
						m_ssServer = Nothing
					End If
				End SyncLock
			End If
		Catch
			' Ignore any exceptions in case we accidentally let them kill the thread.
		Finally
			' This is cleared in Finally so a failed attempt cannot block every later tick.
			SyncLock m_objSyncRoot
				m_blnStartAttemptInProgress = False
			End SyncLock
		End Try
	End Sub

	''' <summary>
	''' Tries to start the service
	''' </summary>
	Private Function TryStart() As Boolean
		' Once started, later calls return at once, so a tick already in flight cannot create
		' a second SyncServer.
		If m_blnStarted Then Return True

		If TestDatabaseConnection() Then
			Log.LogInfo("Connected to database, starting service daemon")
			Try
				Log.LogInfo("Checking database structure")
				DatabaseUpgrade.DoDatabaseUpgrade()
				Log.LogInfo("Database structure is good")
			Catch x As Exception
				Log.LogWarning($"Failed to check/upgrade database; will continue without database check. {x.GetType().Name}: {x.Message}")
			End Try

			Log.LogInfo("Loading config from database")
			' This call is outside any Try. A failure propagates: from a timer tick it is
			' swallowed and retried; from StartService it reaches the caller.
			Config.Instance.LoadConfig()
			Try
				' If construction fails, m_blnStarted stays False so a later tick retries the
				' whole sequence.
				m_ssServer = New SyncServer()
			Catch x As Exception
				Log.LogWarning($"Failed to start service daemon. {x.GetType().Name}: {x.Message}")
				Return False
			End Try

			Log.LogInfo("Service daemon started, startup complete")
			m_blnStarted = True
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' Tests whether the database can be contacted
	''' </summary>
	Private Function TestDatabaseConnection() As Boolean
		Try
			Dim scsb As New SqlConnectionStringBuilder(modMain.Settings.ConnectionString)
			' Five-second connect and command timeouts keep one probe well inside the
			' 10-second retry interval.
			scsb.ConnectTimeout = 5
			Using scConnection As New SqlConnection(scsb.ConnectionString)
				scConnection.Open()
				Using scCommand As New SqlCommand("SELECT 1;", scConnection)
					scCommand.CommandTimeout = 5
					scCommand.ExecuteNonQuery()
				End Using
				scConnection.Close()
			End Using
			Return True
		Catch x As Exception
			' Any failure, including an unparseable connection string, counts as unreachable.
			Return False
		End Try
	End Function
End Class
