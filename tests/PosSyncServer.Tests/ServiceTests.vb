Imports System.Diagnostics

''' <summary>
''' The program's starts: the usage, the service daemon, the settings file, the config window and
''' the debug console.
''' </summary>
Public Class ServiceTests

	''' <summary>
	''' Runs the built program under mono with both output streams redirected. It returns standard
	''' output and passes standard error back through strError.
	''' </summary>
	Private Shared Function RunProgram(ByVal strArguments As String, ByRef strError As String) As String
		' The executable path is quoted so that a base directory containing spaces still gives a
		' single argument.
		Dim psiStart As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PosSyncServer.exe") & """ " & strArguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
		Using pProcess As Process = Process.Start(psiStart)
			Dim strOutput As String = pProcess.StandardOutput.ReadToEnd()
			strError = pProcess.StandardError.ReadToEnd()
			' The process is waited on only after both streams have been read to their end.
			pProcess.WaitForExit()
			Return strOutput
		End Using
	End Function

	''' <summary>
	''' "-?" prints the usage with nothing on standard error. "-loglevel" with no value prints the
	''' usage and also reports the missing argument on standard error.
	''' </summary>
	<Fact>
	Public Sub Usage_PrintedForQuestionMarkAndForLogLevelWithoutValue()
		Dim strError As String = Nothing
		Assert.Contains("Usage:", RunProgram("-?", strError))
		Assert.Equal("", strError)

		Assert.Contains("Usage:", RunProgram("-loglevel", strError))
		Assert.Contains("Missing argument to command line switch ""LogLevel"".", strError)
	End Sub

	''' <summary>
	''' The first start on an empty database upgrades the schema, seeds the config and listens on
	''' both ports. A second start must leave the schema and the config rows unchanged.
	''' </summary>
	<Fact>
	Public Sub Daemon_UpgradesSeedsAndListensOnEmptyDatabase_SecondStartChangesNothing()
		Using tdDatabase As New TestDatabase()
			Dim pssdDaemon As New PosSyncServiceDaemon()
			pssdDaemon.StartService()
			Assert.True(TestDatabase.Listening(Config.Instance.SyncPort))
			Assert.True(TestDatabase.Listening(Config.Instance.SyncMonitorPort))
			' The operator state table exists after the upgrade and starts empty.
			Assert.Equal(0L, tdDatabase.Query("SELECT COUNT(*) FROM [PosSyncOperatorState]"))
			' The seeded ports are those TestDatabase gave Config.Instance, which are free ports.
			' POSSyncServer is seeded as an empty string.
			Assert.Equal(CStr(Config.Instance.SyncPort), tdDatabase.Query("SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = @p0", "POSSyncPort"))
			Assert.Equal(CStr(Config.Instance.SyncMonitorPort), tdDatabase.Query("SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = @p0", "POSSyncMonitorPort"))
			Assert.Equal("", tdDatabase.Query("SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = @p0", "POSSyncServer"))
			pssdDaemon.StopService()
			Assert.False(TestDatabase.Listening(Config.Instance.SyncPort))

			' The backing store is SQLite, so joining every sqlite_master entry gives a snapshot
			' of the whole schema to compare after the second start.
			Dim objSchema As Object = tdDatabase.Query("SELECT group_concat([sql]) FROM [sqlite_master]")
			pssdDaemon = New PosSyncServiceDaemon()
			pssdDaemon.StartService()
			Assert.True(TestDatabase.Listening(Config.Instance.SyncPort))
			pssdDaemon.StopService()
			Assert.Equal(objSchema, tdDatabase.Query("SELECT group_concat([sql]) FROM [sqlite_master]"))
			' Still three config rows, so the second start added none.
			Assert.Equal(3L, tdDatabase.Query("SELECT COUNT(*) FROM [Config]"))
		End Using
	End Sub

	<Fact>
	Public Sub Daemon_RetriesUntilTheDatabaseIsUp()
		' False leaves the database server stopped, so StartService runs while the database is
		' down.
		Using tdDatabase As New TestDatabase(False)
			Dim pssdDaemon As New PosSyncServiceDaemon()
			pssdDaemon.StartService()
			' With no database, the service has not opened the sync port.
			Assert.False(TestDatabase.Listening(Config.Instance.SyncPort))

			tdDatabase.Start()
			' The daemon's retry needs longer than WaitFor's ten seconds, so this loop has its own
			' 25-second limit.
			Dim dtEnd As DateTime = DateTime.UtcNow.AddSeconds(25)
			Do Until TestDatabase.Listening(Config.Instance.SyncPort) OrElse DateTime.UtcNow > dtEnd
				Threading.Thread.Sleep(200)
			Loop
			Assert.True(TestDatabase.Listening(Config.Instance.SyncPort))
			pssdDaemon.StopService()
		End Using
	End Sub

	<Fact>
	Public Sub Settings_SavedAndLoaded_UnreadableFileReset()
		' The settings file is shared with the real program, so its text is kept and written back
		' at the end. If no file existed, the one saved here stays.
		Dim strSaved As String = If(IO.File.Exists(SettingsStore.SettingsFile), IO.File.ReadAllText(SettingsStore.SettingsFile), Nothing)
		Try
			Dim ssSettings As New SettingsStore With {.ConnectionString = "Data Source=127.0.0.1,1433"}
			ssSettings.SaveSettings()
			Assert.Equal("Data Source=127.0.0.1,1433", SettingsStore.LoadSettings().ConnectionString)

			' A file this account may only read is still loaded, not reset.
			Process.Start("chattr", "+i """ & SettingsStore.SettingsFile & """").WaitForExit()
			' The file is made mutable again in Finally, so the writes below and later tests can
			' still change it if the assertion fails.
			Try
				Assert.Equal("Data Source=127.0.0.1,1433", SettingsStore.LoadSettings().ConnectionString)
			Finally
				Process.Start("chattr", "-i """ & SettingsStore.SettingsFile & """").WaitForExit()
			End Try

			' An unreadable file loads as an empty connection string. The second load checks that
			' the file was reset and now reads cleanly.
			IO.File.WriteAllText(SettingsStore.SettingsFile, "not xml")
			Assert.Equal("", SettingsStore.LoadSettings().ConnectionString)
			Assert.Equal("", SettingsStore.LoadSettings().ConnectionString)
		Finally
			If strSaved IsNot Nothing Then IO.File.WriteAllText(SettingsStore.SettingsFile, strSaved)
		End Try
	End Sub

	''' <summary>
	''' The config window shows the config loaded from the database. The inserted port 31001 ends up
	''' in Config.Instance.
	''' </summary>
	<Fact>
	Public Sub ConfigWindow_ShowsTheConfigLoadedFromTheDatabase()
		Using tdDatabase As New TestDatabase()
			tdDatabase.Query("INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES (@p0, @p1)", "POSSyncPort", "31001")
			Using frmConfiguration As New frmConfig()
				frmConfiguration.Show()
				Assert.Same(Config.Instance, frmConfiguration.pgConfig.SelectedObject)
				Assert.Equal(31001, Config.Instance.SyncPort)
				Assert.True(frmConfiguration.pgConfig.Enabled)
				Assert.Equal(tdDatabase.ConnectionString, frmConfiguration.txtConnectionString.Text)
				frmConfiguration.Close()
			End Using
		End Using
	End Sub

	''' <summary>
	''' The debug console's operator list follows a terminal's log-on.
	''' </summary>
	<Fact>
	Public Sub DebugConsole_OperatorListFollowsTerminalLogOn()
		Using tdDatabase As New TestDatabase()
			' The upgrade creates the tables before the console starts, since the console serves
			' terminals on Config.Instance.SyncPort.
			DatabaseUpgrade.DoDatabaseUpgrade()
			Using frmConsole As New frmServer()
				frmConsole.Show()
				Using pscTill1 As New PosSyncClient("127.0.0.1", Config.Instance.SyncPort)
					pscTill1.Connect("Till 1", New Version(1, 0, 0, 0))
					pscTill1.RequestOperatorLogOn(7)
					' WaitFor pumps messages, so the form can update its list while the test
					' waits.
					TestDatabase.WaitFor(Function() frmConsole.lvOperators.Items.Count = 1 AndAlso frmConsole.lvOperators.Items(0).SubItems(1).Text = "Till 1")
					Assert.Equal("7", frmConsole.lvOperators.Items(0).Text)
				End Using
				frmConsole.Close()
			End Using
		End Using
	End Sub
End Class
