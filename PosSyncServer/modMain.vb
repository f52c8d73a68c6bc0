' Program entry point that parses the command line, starts file logging, loads settings and then
' runs one mode: Windows service, configuration form, debug console, or starting or stopping the
' installed service. Settings live in a module property so every mode reads the same connection
' string, and that string must be non-empty before the service or the debug console will run.
' SettingsStore serialises the string to an XML file under the common application data folder and
' recreates default settings when the file is missing or unreadable.
Imports Valtatia.PosSync
Imports System.ServiceProcess
Imports Valtatia.Logging

Module modMain
    Private m_fllFileLog As FileLogListener

    Public Property Settings As SettingsStore



	<MTAThread()>
	Public Sub Main()
		Dim clArgs As New CommandLineArgs()
		If (Not clArgs.ParseOkay OrElse
			clArgs.ShowUsage) Then

			ShowUsage()
			Return
		End If

		' Logs go to a Logs folder beside the settings file, at the level given on the command
		' line. Logging is set up first so that every startup message below is captured.
		m_fllFileLog = New FileLogListener(clArgs.LogLevel, IO.Path.Combine(SettingsStore.SettingsPath, "Logs"), "Log")
		Log.AddListener(m_fllFileLog)

		Log.LogInfo("Plant Control System POS Sync Server is starting up.")
		Log.LogInfo("Version: " & My.Application.Info.Version.ToString())
		Log.LogInfo("Command line arguments: " & String.Join(" ", Environment.GetCommandLineArgs()))

		' If loading fails, empty defaults are written back so the next start finds a readable
		' file. The connection string is then empty, so service mode refuses to start and debug
		' mode prompts for configuration.
		Try
			Settings = SettingsStore.LoadSettings()
		Catch
			Settings = New SettingsStore()
			Settings.SaveSettings()

			Log.LogWarning("Settings failed to load and have been reset")
		End Try

		Try
			Select Case clArgs.AppMode
				' Init takes the same path as Service.
				Case AppMode.Init, AppMode.Service
					If Not String.IsNullOrEmpty(Settings.ConnectionString) Then
						Log.LogInfo("Starting in Windows Service mode.")
						' ServiceBase.Run blocks until the service stops, so the shutdown message
						' is logged only after that.
						ServiceBase.Run(New ServiceBase() {New PosSyncServerService()})
					Else
						Log.LogError("Attempted to start as Windows service, but connection string has not been set. Run the configuration shortcut before attempting to start this service.")
					End If

				Case AppMode.Config
					Application.EnableVisualStyles()

					Log.LogInfo("Opening configuration form...")
					Using frmConfiguration As New frmConfig()
						Application.Run(frmConfiguration)
					End Using

				Case AppMode.Debug
					Application.EnableVisualStyles()

					' Without a connection string the user may run configuration first. Declining
					' the prompt, or closing the form without OK, leaves the Select without
					' opening the debug console.
					If String.IsNullOrEmpty(Settings.ConnectionString) Then
						Log.LogWarning("Opening in debug mode, but connection string has not been set")

						Dim dr As DialogResult = MessageBox.Show("Connection string has not been set. Do you want to run the config first?", "POS Sync Server", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
						If dr <> DialogResult.Yes Then
							Exit Select
						End If

						Using frmConfiguration As New frmConfig()

							If frmConfiguration.ShowDialog() <> DialogResult.OK Then
								Exit Select
							End If
						End Using
					End If

					Log.LogInfo("Opening debug console...")
					Using frmServer As New frmServer()
						Application.Run(frmServer)
					End Using

				Case AppMode.StartService
					Application.EnableVisualStyles()
					ServiceManager.StartService(Nothing)

				Case AppMode.StopService
					Application.EnableVisualStyles()
					ServiceManager.StopService(Nothing)
			End Select

		Catch ex As Exception
			Log.LogFatal("Fatal error caught in Main()", ex)

		End Try

		Log.LogInfo("Plant Control System POS Sync Server has shut down.")
	End Sub

	''' <summary>
	''' This runs when parsing fails or usage is requested, before any log listener exists, so it
	''' writes only to the console.
	''' </summary>
	Private Sub ShowUsage()
		Console.WriteLine("POS Sync Server version " & My.Application.Info.Version.ToString())
		Console.WriteLine("Provides synchonization and hot-cashier support to the Valtatia POS application.")
		Console.WriteLine()
		Console.WriteLine("Usage:")
		Console.WriteLine("    POSSyncServer.exe [-service|-config|-debug] [-loglevel <level>]")
		Console.WriteLine()
		Console.WriteLine("Command line options:")
		Console.WriteLine("    -service                 Start as a Windows service [default]")
		Console.WriteLine("    -config                  Show configuration dialog")
		Console.WriteLine("    -debug                   Show debug dialog")
    Console.WriteLine("    -loglevel <level>        Sets logging level (Debug/Info/Warning/Error/Fatal)")
    Console.WriteLine()
    Console.WriteLine("Executing this application without selecting a mode will start initial configuration.")
  End Sub
End Module

''' <summary>
''' The root element is named Settings, and XmlSerializer writes the public ConnectionString field
''' as a child element.
''' </summary>
<Xml.Serialization.XmlRoot("Settings")>
Public Class SettingsStore
  ''' <summary>
  '''	Folder name under Common AppData where settings are stored
  ''' </summary>
  ''' <remarks>A trailing slash must NOT be included!</remarks>
  Public Const APPDATA_FOLDER_NAME As String = "Valtatia Pty Ltd\Plant Control System POS Sync Server"

	Public ConnectionString As String = String.Empty


	''' <summary>
	''' The folder is created first so a fresh install can save. FileMode.Create truncates an
	''' existing file, so no old content is left after shorter XML.
	''' </summary>
	Public Sub SaveSettings()
		Dim ofCurrent As IO.FileInfo = New IO.FileInfo(SettingsFile)
		If Not ofCurrent.Directory.Exists Then
			ofCurrent.Directory.Create()
		End If

		Using ofsStream As IO.FileStream = New IO.FileStream(ofCurrent.FullName, IO.FileMode.Create)
			Dim xsSerialiser As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(GetType(SettingsStore))
			xsSerialiser.Serialize(ofsStream, Me)
			ofsStream.Flush()
			ofsStream.Close()
		End Using
	End Sub

	''' <summary>
	''' Errors creating the folder are ignored here because the load below also creates it, and any
	''' failure there falls back to defaults.
	''' </summary>
	Public Shared Function LoadSettings() As SettingsStore
		Try
			If Not IO.Directory.Exists(SettingsPath) Then
				IO.Directory.CreateDirectory(SettingsPath)
			End If
		Catch
		End Try

		' Any load error, such as a missing file or malformed XML, returns fresh defaults after
		' saving them over the file.
		Try
			Return LoadSettings(SettingsFile)
		Catch
			Dim ssReturn As New SettingsStore()
			ssReturn.SaveSettings()
			Return ssReturn
		End Try
	End Function

	Private Shared Function LoadSettings(ByVal strPath As String) As SettingsStore
		Dim ofCurrent As IO.FileInfo = New IO.FileInfo(strPath)
		If Not ofCurrent.Directory.Exists Then
			ofCurrent.Directory.Create()
		End If

		If ofCurrent.Exists Then
			Dim ssReturn As SettingsStore
			Using ofsStream As IO.FileStream = New IO.FileStream(ofCurrent.FullName, IO.FileMode.Open, IO.FileAccess.Read)
				Dim xsSerializer As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(GetType(SettingsStore))
				ssReturn = CType(xsSerializer.Deserialize(ofsStream), SettingsStore)
				ofsStream.Close()
			End Using
			Return ssReturn
		Else
			' A missing file is raised as an exception so the public overload turns it into saved
			' defaults.
			Throw New IO.FileNotFoundException("Settings file not found.", strPath)
		End If
	End Function

	''' <summary>
	'''	Full path to settings folder (without trailing slash)
	''' </summary>
	Public Shared ReadOnly Property SettingsPath As String
		Get
			Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), APPDATA_FOLDER_NAME)
		End Get
	End Property

	''' <summary>
	'''	Full path to settings file
	''' </summary>
	Public Shared ReadOnly Property SettingsFile As String
		Get
			Return IO.Path.Combine(SettingsPath, "settings.xml")
		End Get
	End Property
End Class
