Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A SQL Server stand-in on a free port with a new database file. The program's settings point at
''' it, and its config gets free sync and monitor ports.
''' </summary>
Friend Class TestDatabase
	Implements IDisposable

	Public ReadOnly Port As Integer = FreePort()
	Public ReadOnly ConnectionString As String = "Data Source=127.0.0.1," & Port & ";Initial Catalog=POS;User ID=pos;Password=pos"
	Private ReadOnly m_tsServer As New SqlServer.TdsServer(Port, IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db"))

	Public Sub New(Optional ByVal blnStart As Boolean = True)
		modMain.Settings = New SettingsStore With {.ConnectionString = ConnectionString}
		Config.Instance.SyncPort = FreePort()
		Config.Instance.SyncMonitorPort = FreePort()
		If blnStart Then Start()
	End Sub

	Public Sub Start()
		m_tsServer.Start()
	End Sub

	''' <summary>
	''' Runs the SQL with the values as @p0, @p1, ... and returns the first column of the first row.
	''' </summary>
	Public Function Query(ByVal strSql As String, ParamArray aobjValues() As Object) As Object
		Using scConnection As New SqlConnection(ConnectionString)
			scConnection.Open()
			Using scCommand As New SqlCommand(strSql, scConnection)
				For intIndex As Integer = 0 To aobjValues.Length - 1
					scCommand.Parameters.AddWithValue("@p" & intIndex, aobjValues(intIndex))
				Next
				Return scCommand.ExecuteScalar()
			End Using
		End Using
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		m_tsServer.Stop()
	End Sub

	Public Shared Function FreePort() As Integer
		Dim tlListener As New TcpListener(IPAddress.Loopback, 0)
		tlListener.Start()
		FreePort = CType(tlListener.LocalEndpoint, IPEndPoint).Port
		tlListener.Stop()
	End Function

	''' <summary>
	''' Waits up to ten seconds for the condition, pumping window messages meanwhile.
	''' </summary>
	Public Shared Sub WaitFor(ByVal fnCondition As Func(Of Boolean))
		Dim dtEnd As DateTime = DateTime.UtcNow.AddSeconds(10)
		Do Until fnCondition()
			If DateTime.UtcNow > dtEnd Then Throw New TimeoutException("The condition was not met in time.")
			Windows.Forms.Application.DoEvents()
			Thread.Sleep(20)
		Loop
	End Sub

	Public Shared Function Listening(ByVal intPort As Integer) As Boolean
		Try
			Using tcClient As New TcpClient("127.0.0.1", intPort)
				Return True
			End Using
		Catch
			Return False
		End Try
	End Function
End Class
