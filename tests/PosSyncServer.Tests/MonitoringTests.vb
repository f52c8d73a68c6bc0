Imports System.Collections.Concurrent
Imports System.Threading
Imports Valtatia.Logging

''' <summary>
''' The monitoring library: its server and client on loopback, and its packets.
''' </summary>
Public Class MonitoringTests
	Implements ILogListener

	''' <summary>
	''' Filled by WriteLog at the end of this class once the first test registers this instance with
	''' Log. The test thread polls it while log entries are added through the logging path, so it is
	''' a ConcurrentQueue.
	''' </summary>
	Private ReadOnly m_cqLogEntries As New ConcurrentQueue(Of LogEntry)

	''' <summary>
	''' Checks that a monitor client first gets the full status the server builds for it, and then
	''' gets the operator updates and log lines the server broadcasts.
	''' </summary>
	<Fact>
	Public Sub MonitorClient_GetsFullStatusThenEventsAndLogLines()
		' FreePort takes a port from the OS and releases it, so the server can bind to it.
		Dim intPort As Integer = TestDatabase.FreePort()
		Dim gTill As Guid = Guid.NewGuid()
		' Holds the server's status handler until all of the client's handlers are attached.
		' Without it, the full status could arrive before the FullStatusUpdate handler exists and
		' be missed. The wait gives up after 5000 ms.
		Dim mreClientReady As New ManualResetEvent(False)
		Dim exLost As Exception = Nothing
		Using psmsServer As New PosSyncMonitorServer(intPort)
			' The server's own log lines would come back through the client's Log in this process.
			Log.RemoveListener(psmsServer)
			' The server raises this to fill the full status for a newly connected client. The
			' handler adds one terminal with operator 7 and no sale, and one operator whose total
			' is 2.5. The assertions below check these values.
			AddHandler psmsServer.RequestCurrentStatus, Sub(sender, e)
															mreClientReady.WaitOne(5000)
															e.TerminalStatuses.Add(New TerminalStatus(gTill, "Till 1", New Version(1, 2, 3, 4), 7, Nothing, Nothing, Nothing))
															e.OperatorStatuses.Add(New OperatorStatus(7, "Till 1", 100, 2.5D, False))
														End Sub
			Dim fsueStatus As FullStatusUpdateEventArgs = Nothing
			Dim cqUpdates As New ConcurrentQueue(Of OperatorUpdatedEventArgs)
			' No separate connect call follows, so the test relies on the client reaching the
			' server here. The server's status handler then waits on mreClientReady.
			Dim psmcClient As New PosSyncMonitorClient("127.0.0.1", intPort)
			AddHandler psmcClient.FullStatusUpdate, Sub(sender, e) fsueStatus = e
			AddHandler psmcClient.OperatorUpdated, Sub(sender, e) cqUpdates.Enqueue(e)
			' exLost is read only after the server has been disposed, at the end of the test.
			AddHandler psmcClient.ConnectionLost, Sub(sender, e) exLost = e.GetException()
			' The client writes received log lines into Log, so registering this instance catches
			' them in m_cqLogEntries.
			Log.AddListener(Me)
			Try
				' All three client handlers are attached now, so the status handler is released.
				mreClientReady.Set()
				' WaitFor polls for up to ten seconds and pumps window messages meanwhile.
				TestDatabase.WaitFor(Function() fsueStatus IsNot Nothing)
				Assert.Equal("Till 1", fsueStatus.TerminalStatuses.Single().TerminalName)
				Assert.Equal(7, fsueStatus.TerminalStatuses.Single().OperatorCode)
				Assert.Null(fsueStatus.TerminalStatuses.Single().SaleID)
				Assert.Equal(2.5D, fsueStatus.OperatorStatuses.Single().Total)

				' The client joins the broadcast list just after its full status is sent.
				TestDatabase.WaitFor(Function()
										 ' The update and the log line are sent again on every
										 ' pass, because any sent before the client joins the
										 ' broadcast list never reach it. The 100 ms sleep gives
										 ' each pair time to arrive before the check.
										 psmsServer.OnOperatorUpdated(8, Nothing, Nothing, 4D, Nothing)
										 psmsServer.WriteLog(New LogEntry(LogLevel.Warning, "Till 1 went away"))
										 Thread.Sleep(100)
										 Return Not cqUpdates.IsEmpty AndAlso Not m_cqLogEntries.IsEmpty
									 End Function)
				' Every pass sends the same values, so the first update received matches whichever
				' pass delivered it.
				Dim oueUpdate As OperatorUpdatedEventArgs = cqUpdates.First()
				Assert.Equal(8, oueUpdate.OperatorCode)
				Assert.Null(oueUpdate.TerminalName)
				Assert.Null(oueUpdate.SaleID)
				Assert.Equal(4D, oueUpdate.Total)
				Assert.Null(oueUpdate.InTender)
				Assert.Equal(LogLevel.Warning, m_cqLogEntries.First().Level)
				Assert.Equal("Till 1 went away", m_cqLogEntries.First().Text)
			Finally
				' Removing the listener in Finally stops it from collecting entries in later
				' tests, even when an assertion fails.
				Log.RemoveListener(Me)
			End Try
		End Using
		' End Using has disposed the server, so the client must raise ConnectionLost. This wait
		' checks that disposal drops the connection.
		TestDatabase.WaitFor(Function() exLost IsNot Nothing)
	End Sub

	''' <summary>
	''' Log lines broadcast together, while the client is slow to read, each arrive as one whole
	''' frame.
	''' </summary>
	<Fact>
	Public Sub MonitorServer_WritesEachPacketWholeWhenSentTogether()
		Dim intPort As Integer = TestDatabase.FreePort()
		' The small receive buffer lets the 40 large frames below fill the socket buffers, so the
		' server's writes back up behind a slow reader.
		Using psmsServer As New PosSyncMonitorServer(intPort), tcMonitor As New Net.Sockets.TcpClient() With {.ReceiveBufferSize = 4096}
			Log.RemoveListener(psmsServer)
			tcMonitor.Connect("127.0.0.1", intPort)
			' A missing frame fails the read after ten seconds instead of hanging the test.
			tcMonitor.GetStream().ReadTimeout = 10000
			Dim brReader As New IO.BinaryReader(tcMonitor.GetStream())
			' Each frame is a 32-bit length followed by that many bytes for Packet.Parse. If two
			' writes were interleaved, the length would be read from inside another frame and
			' would almost surely fall outside 1 to 70000.
			Dim fnReadPacket As Func(Of Packet) = Function()
													   Dim intLength As Integer = brReader.ReadInt32()
													   Assert.InRange(intLength, 1, 70000)
													   Return Packet.Parse(brReader.ReadBytes(intLength))
												   End Function
			' The first frame on a new connection is the full status.
			Assert.Equal(PacketTypeEnum.FullStatusUpdate, fnReadPacket().PacketType)
			' "ready" lines are resent until bytes arrive, which shows the connection has joined
			' the broadcast list. Any extra "ready" frames are skipped while reading below.
			Do
				psmsServer.WriteLog(New LogEntry(LogLevel.Info, "ready"))
				Thread.Sleep(100)
			Loop Until tcMonitor.Available > 0

			Dim strLine As String = New String("x"c, 60000)
			' The 40 writes go out back to back, with no pause between them.
			For intLine As Integer = 1 To 40
				psmsServer.WriteLog(New LogEntry(LogLevel.Info, strLine))
			Next
			' The pause lets the writes pile up while nothing is being read.
			Thread.Sleep(500)
			Dim intLines As Integer = 0
			' Reads until 40 large lines are counted. Each must equal the whole 60000-character
			' line, so a frame that was split or mixed with another fails here.
			Do While intLines < 40
				Dim pPacket As Packet = fnReadPacket()
				If pPacket.LogText <> "ready" Then
					Assert.Equal(strLine, pPacket.LogText)
					intLines += 1
				End If
			Loop
		End Using
	End Sub

	''' <summary>
	''' Every packet type, with and without its optional fields, comes back from Parse as it was
	''' compiled. SaleUpdated carries no tender flag.
	''' </summary>
	<Fact>
	Public Sub Packet_ParseOfCompileGivesBackEveryField()
		' One terminal ID is shared by all the packets below.
		Dim gTill As Guid = Guid.NewGuid()
		' A typed Nothing gives this argument the type Long?, as the CType casts do for the other
		' entries.
		Dim lngNoSale As Long? = Nothing
		Dim lstPackets As New List(Of Packet) From {
			New Packet(PacketTypeEnum.ClientOnline, gTill, "Till 1", New Version(1, 2, 3, 4)),
			New Packet(PacketTypeEnum.ClientOffline, gTill),
			New Packet(PacketTypeEnum.ClientTimeout, gTill),
			New Packet(PacketTypeEnum.OperatorChanged, gTill, CType(7, Integer?)),
			New Packet(PacketTypeEnum.OperatorChanged, gTill, CType(Nothing, Integer?)),
			New Packet(PacketTypeEnum.SaleUpdated, gTill, 100, -12.345D, False),
			New Packet(PacketTypeEnum.OperatorUpdated, 7, "Till 1", 100, 2.5D, True),
			New Packet(PacketTypeEnum.OperatorUpdated, 7, Nothing, lngNoSale, Nothing, Nothing),
			New Packet(PacketTypeEnum.OperatorUpdated, 7, Nothing, CType(100, Long?), Nothing, False),
			New Packet(PacketTypeEnum.Log, LogLevel.Error, "Database is down"),
			New Packet(PacketTypeEnum.FullStatusUpdate,
					   New List(Of TerminalStatus) From {New TerminalStatus(gTill, "Till 1", New Version(1, 0, 0, 0), 7, 100, 2.5D, True), New TerminalStatus(Guid.NewGuid(), "Till 2", New Version(2, 0, 0, 1))},
					   New List(Of OperatorStatus) From {New OperatorStatus(7, "Till 1", 100, 2.5D, True), New OperatorStatus(8)})}
		' These seven sale-event types share the same shape: terminal ID and sale ID.
		For Each pteType As PacketTypeEnum In {PacketTypeEnum.SaleCreated, PacketTypeEnum.SaleLoaded, PacketTypeEnum.SaleCancelled, PacketTypeEnum.SaleUnloaded, PacketTypeEnum.SaleCompleted, PacketTypeEnum.EnterTenderMode, PacketTypeEnum.LeaveTenderMode}
			lstPackets.Add(New Packet(pteType, gTill, 100L))
		Next

		For Each pPacket As Packet In lstPackets
			' The parsed copy is described before the original is changed on the next line.
			Dim strParsed As String = Describe(Packet.Parse(pPacket.Compile()))
			' SaleUpdated does not carry its tender flag, so the original's flag is cleared to
			' match what Parse returns.
			If pPacket.PacketType = PacketTypeEnum.SaleUpdated Then pPacket.InTender = Nothing
			Assert.Equal(Describe(pPacket), strParsed)
		Next
	End Sub

	''' <summary>
	''' Every field and list item of a packet, as text.
	''' </summary>
	Private Shared Function Describe(ByVal objValue As Object) As String
		' "-" marks an unset optional field in the text.
		If objValue Is Nothing Then Return "-"
		' Lists of reference types, such as the status lists, match through covariance. Strings do
		' not match, because Char is a value type, so they fall through to the next line.
		If TypeOf objValue Is IEnumerable(Of Object) Then Return "[" & String.Join("; ", CType(objValue, IEnumerable(Of Object)).Select(AddressOf Describe)) & "]"
		' A boxed nullable that has a value arrives here as its underlying value, and one without
		' a value was already caught as Nothing above.
		If TypeOf objValue Is ValueType OrElse TypeOf objValue Is String OrElse TypeOf objValue Is Version Then Return objValue.ToString()
		Dim tType As Type = objValue.GetType()
		' Any other object becomes its type name followed by every public property and field, each
		' described recursively. Both sides have the same type, so the members come out in the
		' same order.
		Return tType.Name & "(" & String.Join(", ", tType.GetProperties().Select(Function(pi) pi.Name & "=" & Describe(pi.GetValue(objValue))).Concat(tType.GetFields().Select(Function(fi) fi.Name & "=" & Describe(fi.GetValue(objValue))))) & ")"
	End Function

	''' <summary>
	''' Trace for every tag, with the setter ignored, so this listener takes every level.
	''' </summary>
	Public Property LogLevelForTag(ByVal tag As String) As LogLevel Implements ILogListener.LogLevelForTag
		Get
			Return LogLevel.Trace
		End Get
		Set(value As LogLevel)
		End Set
	End Property

	Public ReadOnly Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel
		Get
			Return LogLevel.Trace
		End Get
	End Property

	''' <summary>
	''' Stores the entry for the first test to read.
	''' </summary>
	Public Sub WriteLog(ByVal leEntry As LogEntry) Implements ILogListener.WriteLog
		m_cqLogEntries.Enqueue(leEntry)
	End Sub
End Class
