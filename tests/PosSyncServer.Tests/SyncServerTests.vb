''' <summary>
''' Terminal synchronisation through SyncServer, with real terminals on loopback.
''' </summary>
Public Class SyncServerTests
	Implements IDisposable

	''' <summary>
	''' xUnit makes a new instance for each test, so every test gets a fresh database and fresh free
	''' ports.
	''' </summary>
	Private ReadOnly m_tdDatabase As New TestDatabase()
	''' <summary>
	''' Not ReadOnly, because one test replaces the server to act out a restart.
	''' </summary>
	Private m_ssServer As SyncServer
	''' <summary>
	''' Holds every terminal that Terminal creates, so Dispose closes them all.
	''' </summary>
	Private ReadOnly m_lstTerminals As New List(Of PosSyncClient)

	''' <summary>
	''' As the service daemon starts it: schema upgrade, config, then the server.
	''' </summary>
	Public Sub New()
		' The same order the service daemon uses: schema, then config, then server.
		DatabaseUpgrade.DoDatabaseUpgrade()
		Config.Instance.LoadConfig()
		m_ssServer = New SyncServer()
	End Sub

	''' <summary>
	''' The server goes first, then the terminals, and the database last.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		m_ssServer.Dispose()
		m_lstTerminals.ForEach(Sub(pscTerminal) pscTerminal.Dispose())
		m_tdDatabase.Dispose()
	End Sub

	''' <summary>
	''' The client is listed before Connect, so it is still disposed when Connect throws, as the
	''' first test expects.
	''' </summary>
	Private Function Terminal(ByVal strName As String) As PosSyncClient
		Dim pscTerminal As New PosSyncClient("127.0.0.1", Config.Instance.SyncPort)
		m_lstTerminals.Add(pscTerminal)
		pscTerminal.Connect(strName, New Version(1, 0, 0, 0))
		Return pscTerminal
	End Function

	''' <summary>
	''' Single throws if the operator is missing or listed twice.
	''' </summary>
	Private Shared Function OperatorState(ByVal pscTerminal As PosSyncClient, ByVal intOperatorCode As Integer) As OperatorStatus
		Return pscTerminal.RequestOperatorStatuses().Single(Function(osStatus) osStatus.OperatorCode = intOperatorCode)
	End Function

	''' <summary>
	''' Adds a row to Sales. The server reads this table, and the last test shows a sale cleared
	''' once its row is complete.
	''' </summary>
	Private Sub AddSale(ByVal lngSaleID As Long, ByVal blnComplete As Boolean)
		m_tdDatabase.Query("INSERT INTO [Sales] ([fldSaleID], [fldSaleComplete]) VALUES (@p0, @p1)", lngSaleID, blnComplete)
	End Sub

	''' <summary>
	''' A second terminal with the same name is refused with InvalidOperationException, while a
	''' different name is accepted. After the first terminal disconnects, the name can be used
	''' again.
	''' </summary>
	<Fact>
	Public Sub ClientOnline_SameClientIDRefusedUntilTheFirstGoesOffline()
		Dim pscTill1 As PosSyncClient = Terminal("Till 1")
		Assert.Throws(Of InvalidOperationException)(Sub() Terminal("Till 1"))
		Terminal("Till 2")

		pscTill1.Disconnect()
		Terminal("Till 1")
	End Sub

	<Fact>
	Public Sub OperatorLogOn_TakenOverRefusedWhileTenderingOrDeclined()
		' Sale 100 stays incomplete, so it is the sale handed over with the operator at the end of
		' the test.
		AddSale(100, False)
		Dim pscTill1 As PosSyncClient = Terminal("Till 1")
		Dim pscTill2 As PosSyncClient = Terminal("Till 2")
		Dim blnDecline As Boolean = False
		Dim intLogOutRequests As Integer = 0
		AddHandler pscTill1.ServerRequestLogOutOperator, Sub(sender, e)
															 intLogOutRequests += 1
															 e.RequestDenied = blnDecline
														 End Sub
		Assert.True(pscTill1.RequestOperatorLogOn(7).Success)
		pscTill1.NotifySaleCreated(100)
		pscTill1.NotifySaleInTender(100, True)

		' While Till 1 is tendering, the log-on is refused without asking Till 1 at all, so the
		' request count stays 0.
		Assert.False(pscTill2.RequestOperatorLogOn(7).Success)
		Assert.Equal(0, intLogOutRequests)

		pscTill1.NotifySaleInTender(100, False)
		blnDecline = True
		' Till 1 declines, so the log-on fails and operator 7 stays on Till 1.
		Assert.False(pscTill2.RequestOperatorLogOn(7).Success)
		Assert.Equal("Till 1", OperatorState(pscTill2, 7).TerminalName)

		blnDecline = False
		' This time Till 1 agrees, so operator 7 and sale 100 move to Till 2. The count is 2: the
		' declined request and this one.
		Dim polrResult As PosOperatorLogOnResult = pscTill2.RequestOperatorLogOn(7)
		Assert.True(polrResult.Success)
		Assert.Equal(100L, polrResult.SaleID)
		Assert.Equal(2, intLogOutRequests)
		Assert.Equal("Till 2", OperatorState(pscTill1, 7).TerminalName)
	End Sub

	<Fact>
	Public Sub OperatorLoggedOff_ClearsTerminalForEveryTerminal()
		Dim pscTill1 As PosSyncClient = Terminal("Till 1")
		Dim pscTill2 As PosSyncClient = Terminal("Till 2")
		Dim lstBroadcasts As New Concurrent.ConcurrentQueue(Of ServerBroadcastUserUpdatedEventArgs)
		AddHandler pscTill2.ServerBroadcastUserUpdated, Sub(sender, e) lstBroadcasts.Enqueue(e)
		pscTill1.RequestOperatorLogOn(7)
		' Waiting for the log-on broadcast first means the last broadcast checked below can only
		' come from the log-off.
		TestDatabase.WaitFor(Function() lstBroadcasts.Any(Function(e) e.OperatorCode = 7 AndAlso e.Terminal = "Till 1"))

		pscTill1.NotifyOperatorLoggedOff(7)

		TestDatabase.WaitFor(Function() lstBroadcasts.Last().Terminal Is Nothing)
		Assert.Null(OperatorState(pscTill2, 7).TerminalName)
	End Sub

	''' <summary>
	''' An operator update is broadcast to other terminals, saved to PosSyncOperatorState, and
	''' loaded again by a new server.
	''' </summary>
	<Fact>
	Public Sub OperatorUpdated_BroadcastSavedAndReloadedAtNextStart()
		AddSale(200, False)
		Dim pscTill1 As PosSyncClient = Terminal("Till 1")
		Dim pscTill2 As PosSyncClient = Terminal("Till 2")
		Dim lstBroadcasts As New Concurrent.ConcurrentQueue(Of ServerBroadcastUserUpdatedEventArgs)
		AddHandler pscTill2.ServerBroadcastUserUpdated, Sub(sender, e) lstBroadcasts.Enqueue(e)
		pscTill1.RequestOperatorLogOn(7)

		pscTill1.NotifyOperatorUpdated(7, "Till 1", 200, 12.5D, False)

		TestDatabase.WaitFor(Function() lstBroadcasts.Any(Function(e) e.Total.GetValueOrDefault() = 12.5D AndAlso e.SaleID.GetValueOrDefault() = 200 AndAlso e.Terminal = "Till 1"))
		' The saved row must hold operator 7 with sale 200 on Till 1 and a total of 12.5.
		Assert.Equal(12.5D, m_tdDatabase.Query("SELECT [Total] FROM [PosSyncOperatorState] WHERE [OperatorCode] = @p0 AND [SaleID] = @p1 AND [TerminalName] = @p2", 7, 200L, "Till 1"))

		' Disposing the server and creating a new one acts out a restart. Till 3 can then see
		' operator 7 only through the saved row.
		m_ssServer.Dispose()
		m_ssServer = New SyncServer()
		Dim pscTill3 As PosSyncClient = Terminal("Till 3")
		Dim osReloaded As OperatorStatus = OperatorState(pscTill3, 7)
		Assert.Equal("Till 1", osReloaded.TerminalName)
		Assert.Equal(200L, osReloaded.SaleID)
		Assert.Equal(12.5D, osReloaded.Total)

		' A terminal that sends no tender flag is taken as not tendering.
		pscTill3.RequestOperatorLogOn(7)
		pscTill3.NotifyOperatorUpdated(7, "Till 3", 200, 15D, Nothing)
		Assert.Equal(15D, OperatorState(pscTill3, 7).Total)
		' The missing tender flag from the update above is stored as False, not left unset.
		Assert.False(OperatorState(pscTill3, 7).InTender)
	End Sub

	''' <summary>
	''' Sale ownership works like operator log-on. A free sale is simply granted, and taking an
	''' owned sale asks the owner to unload it. The request is refused while the owner tenders and
	''' refused when the owner declines.
	''' </summary>
	<Fact>
	Public Sub SaleOwnership_TakenOverRefusedWhileTenderingOrDeclined()
		Dim pscTill1 As PosSyncClient = Terminal("Till 1")
		Dim pscTill2 As PosSyncClient = Terminal("Till 2")
		Dim blnDecline As Boolean = False
		Dim intUnloadRequests As Integer = 0
		AddHandler pscTill1.ServerRequestUnloadSale, Sub(sender, e)
														 intUnloadRequests += 1
														 e.RequestDenied = blnDecline
													 End Sub
		Assert.True(pscTill1.RequestSaleOwnership(300))
		Assert.True(pscTill2.RequestSaleOwnership(300))
		' Only one unload request so far, because the first request found the sale without an
		' owner.
		Assert.Equal(1, intUnloadRequests)

		pscTill2.NotifySaleInTender(300, True)
		Assert.False(pscTill1.RequestSaleOwnership(300))
		pscTill2.NotifySaleInTender(300, False)

		' Till 2 has no unload handler, so the test relies on its request being accepted when
		' nothing answers it.
		Assert.True(pscTill1.RequestSaleOwnership(300))
		blnDecline = True
		Assert.False(pscTill2.RequestSaleOwnership(300))
		' Till 1's declined request is the second one it received.
		Assert.Equal(2, intUnloadRequests)
	End Sub

	<Fact>
	Public Sub SaleInTender_EnterRefusedWhileAnotherTendersThenTakenOver()
		AddSale(400, False)
		Dim pscTill1 As PosSyncClient = Terminal("Till 1")
		Dim pscTill2 As PosSyncClient = Terminal("Till 2")
		Dim blnUnloadRequested As Boolean = False
		AddHandler pscTill1.ServerRequestUnloadSale, Sub(sender, e) blnUnloadRequested = True
		pscTill1.RequestOperatorLogOn(7)
		pscTill1.RequestSaleOwnership(400)

		pscTill1.NotifySaleInTender(400, True)
		' Operator 7 on Till 1 owns sale 400, so the tender state shows in that operator's status,
		' as Till 2 sees it.
		Assert.True(OperatorState(pscTill2, 7).InTender)
		' Entering tender is refused with InvalidOperationException while another terminal tenders
		' the same sale.
		Assert.Throws(Of InvalidOperationException)(Sub() pscTill2.NotifySaleInTender(400, True))

		pscTill1.NotifySaleInTender(400, False)
		Assert.False(OperatorState(pscTill2, 7).InTender)
		' Once Till 1 has left tender, Till 2 can enter it, and that takes the sale over, so Till
		' 1 is asked to unload.
		pscTill2.NotifySaleInTender(400, True)
		Assert.True(blnUnloadRequested)
	End Sub

	<Fact>
	Public Sub SaleCreatedCompletedUnloadedDeleted_FollowedByTheOperator()
		For lngSaleID As Long = 500 To 502
			AddSale(lngSaleID, False)
		Next
		Dim pscTill1 As PosSyncClient = Terminal("Till 1")
		pscTill1.RequestOperatorLogOn(7)

		' A new sale becomes the operator's sale with a total of 0. Completing it clears both the
		' sale and the tender flag.
		pscTill1.NotifySaleCreated(500)
		Assert.Equal(500L, OperatorState(pscTill1, 7).SaleID)
		Assert.Equal(0D, OperatorState(pscTill1, 7).Total)
		pscTill1.NotifySaleInTender(500, True)
		pscTill1.NotifySaleCompleted(500)
		Assert.Null(OperatorState(pscTill1, 7).SaleID)
		Assert.False(OperatorState(pscTill1, 7).InTender)

		pscTill1.NotifySaleCreated(501)
		pscTill1.NotifySaleUnloaded(501)
		Assert.Null(OperatorState(pscTill1, 7).SaleID)

		pscTill1.NotifySaleCreated(502)
		pscTill1.NotifySaleDeleted(502)
		Assert.Null(OperatorState(pscTill1, 7).SaleID)
	End Sub

	<Fact>
	Public Sub DeviceLost_RemovesTerminalAndForcesOperatorOutOfTender()
		AddSale(600, False)
		Dim pscTill1 As PosSyncClient = Terminal("Till 1")
		Dim pscTill2 As PosSyncClient = Terminal("Till 2")
		pscTill1.RequestOperatorLogOn(7)
		pscTill1.RequestSaleOwnership(600)
		pscTill1.NotifySaleInTender(600, True)

		' The connection is dropped with no goodbye. The server must still remove Till 1, take
		' operator 7 out of tender and clear the operator's terminal.
		pscTill1.Debug_KillConnection()

		' InTender.Value also requires the flag to be set, not merely to be false.
		TestDatabase.WaitFor(Function() Not OperatorState(pscTill2, 7).InTender.Value)
		Assert.Null(OperatorState(pscTill2, 7).TerminalName)
		Assert.True(pscTill2.RequestOperatorLogOn(7).Success)
		' The name Till 1 is free again after the lost device is removed.
		Terminal("Till 1")
	End Sub

	<Fact>
	Public Sub SavedSale_ClearedAtNextLogOnOnceSalesShowsItComplete()
		AddSale(700, False)
		Dim pscTill1 As PosSyncClient = Terminal("Till 1")
		pscTill1.RequestOperatorLogOn(7)
		pscTill1.NotifyOperatorUpdated(7, "Till 1", 700, 5D, False)
		pscTill1.NotifyOperatorLoggedOff(7)
		' Logging off keeps the operator's saved sale 700.
		Assert.Equal(700L, OperatorState(pscTill1, 7).SaleID)

		' Once Sales shows sale 700 as complete, the next log-on drops it. The column then reads
		' as DBNull.Value, because ExecuteScalar returns that for a SQL NULL.
		m_tdDatabase.Query("UPDATE [Sales] SET [fldSaleComplete] = 1 WHERE [fldSaleID] = @p0", 700L)

		Dim polrResult As PosOperatorLogOnResult = Terminal("Till 2").RequestOperatorLogOn(7)
		Assert.True(polrResult.Success)
		Assert.Null(polrResult.SaleID)
		Assert.Equal(DBNull.Value, m_tdDatabase.Query("SELECT [SaleID] FROM [PosSyncOperatorState] WHERE [OperatorCode] = @p0", 7))
	End Sub
End Class
