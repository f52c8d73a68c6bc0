' Tracks which point-of-sale terminals are connected to the sync server, and the operator, sale,
' running total and tender state each one holds, and keeps a saved list of operator records in
' step with them. Each handler for a sync server event looks the terminal up by ClientID under
' m_objSyncRoot, updates its ClientInformation and reports the change to the monitoring server. It
' then pushes the same values into the operator record through SetOperatorTerminal and
' SetOperatorSale. Those helpers act only when a value differs; they then broadcast to terminals,
' update the monitor, raise OperatorUpdated and save the whole operator list. Requests to tender a
' sale, take over a sale or log an operator on run in three steps: check under the lock that no
' other terminal is tendering, ask each other holder to give way without the lock, then record the
' new owner.
Imports Valtatia.PosSync
Imports Valtatia.Logging

''' <summary>
''' Builds both servers itself and releases them in Dispose. The handlers take m_objSyncRoot before
''' they read or change the client and operator lists, because the sync server and the monitor raise
''' their events independently of each other.
''' </summary>
Public Class SyncServer
	Implements IDisposable


	' Information about all clients
	Private m_lstClients As New List(Of ClientInformation)

	' Information about all operators
	Private m_lstOperators As List(Of OperatorInformation)


	' Sync for multithreading
	Private m_objSyncRoot As Object = New Object


	' Synchronization server
	Private WithEvents m_pssServer As Valtatia.PosSync.PosSyncServer

	' Monitoring server
	Private WithEvents m_psmsMonitor As Monitoring.PosSyncMonitorServer


	' Flag indicating whether object being disposed
	Private m_blnDisposed As Boolean


	' Indicates that an operator was updated
	Public Event OperatorUpdated(intOperatorCode As Integer, strTerminal As String, lngSaleID As Long?, decTotal As Decimal?, blnInTender As Boolean?)


	''' <summary>
	''' The operator list and the monitor are created before the sync server, because every sync
	''' handler uses both of them.
	''' </summary>
	Public Sub New()
		' Load operators
		m_lstOperators = DataStoreOperator.LoadOperators()

		' Construct monitoring server
		m_psmsMonitor = New Monitoring.PosSyncMonitorServer(Config.Instance.SyncMonitorPort)

		' Construct sync server
		m_pssServer = New Valtatia.PosSync.PosSyncServer(Config.Instance.SyncPort)
	End Sub

	''' <summary>
	''' Each ClientID may be online only once. Because the duplicate check comes first, CreateClient
	''' always adds a fresh record from here, with no operator, sale or tender state yet.
	''' </summary>
	Private Sub m_pssServer_PosNotifyClientOnline(ByVal sender As Object, ByVal e As Valtatia.PosSync.PosNotifyClientOnlineEventArgs) Handles m_pssServer.PosNotifyClientOnline
		SyncLock m_objSyncRoot
			' Find client
			Dim ciClient As ClientInformation

			ciClient = GetClient(e.PosDevice.ClientID)
			If (ciClient IsNot Nothing) Then
				Log.LogWarning("Terminal """ & e.PosDevice.ClientName & """ online denied - ClientID already online.")
				' Flags the refusal to the sync server and leaves the existing record for this
				' ClientID as it is.
				e.RequestDenied = True
				Return
			Else
				' Create client
				ciClient = CreateClient(e.PosDevice.ClientID, e.PosDevice.ClientName, e.PosDevice.ClientVersion)

				' Notify monitor
				m_psmsMonitor.OnClientOnline(e.PosDevice.ClientID, e.PosDevice.ClientName, e.PosDevice.ClientVersion)

				' Log
				Log.LogInfo("Terminal """ & ciClient.ClientName & """ is now online. Version " & ciClient.ClientVersion.ToString())
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' A clean disconnect clears only the operator's terminal name. The operator keeps its sale,
	''' total and tender flag, so a later logon on another terminal can pick them up. Unknown
	''' ClientIDs are ignored without logging.
	''' </summary>
	Private Sub m_pssServer_PosNotifyClientOffline(ByVal sender As Object, ByVal e As PosNotifyClientOfflineEventArgs) Handles m_pssServer.PosNotifyClientOffline
		SyncLock m_objSyncRoot
			' Find client
			Dim ciClient As ClientInformation

			ciClient = GetClient(e.PosDevice.ClientID)
			If (ciClient IsNot Nothing) Then
				' Log
				Log.LogInfo("Terminal """ & ciClient.ClientName & """ is now offline.")

				' Set operator offline
				If ciClient.OperatorCode.HasValue Then SetOperatorTerminal(ciClient.OperatorCode.Value, Nothing)

				' Remove terminal
				RemoveClient(ciClient)

				' Notify monitor
				m_psmsMonitor.OnClientOffline(e.PosDevice.ClientID)
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' The terminal is updated first and then the operator. SetOperatorTerminal runs before
	''' SetOperatorSale so that the sale broadcast carries the current terminal name. One event can
	''' therefore cause up to two broadcasts and saves.
	''' </summary>
	Private Sub m_pssServer_PosNotifySaleCreated(ByVal sender As Object, ByVal e As PosNotifySaleCreatedEventArgs) Handles m_pssServer.PosNotifySaleCreated
		SyncLock m_objSyncRoot
			' Find client
			Dim ciClient As ClientInformation

			ciClient = GetClient(e.PosDevice.ClientID)
			If (ciClient IsNot Nothing) Then
				Log.LogInfo("Terminal """ & ciClient.ClientName & """ created sale " & e.SaleID & ".")

				' Save state
				ciClient.SaleID = e.SaleID
				' A Total of 0 marks an open sale with no amount yet. The handlers that end a sale
				' set Nothing instead.
				ciClient.Total = 0
				ciClient.InTender = False

				' Notify monitor
				m_psmsMonitor.OnSaleCreated(e.PosDevice.ClientID, e.SaleID)

				' Set operator sale
				If ciClient.OperatorCode.HasValue Then
					SetOperatorTerminal(ciClient.OperatorCode.Value, ciClient.ClientName)
					SetOperatorSale(ciClient.OperatorCode.Value, ciClient.SaleID, ciClient.Total, ciClient.InTender)
				End If
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' The log line reads the terminal's SaleID before it is cleared below, while the monitor is
	''' given the SaleID from the event.
	''' </summary>
	Private Sub m_pssServer_PosNotifySaleCompleted(ByVal sender As Object, ByVal e As PosNotifySaleCompletedEventArgs) Handles m_pssServer.PosNotifySaleCompleted
		SyncLock m_objSyncRoot
			' Find client
			Dim ciClient As ClientInformation

			ciClient = GetClient(e.PosDevice.ClientID)
			If (ciClient IsNot Nothing) Then
				Log.LogInfo("Terminal """ & ciClient.ClientName & """ completed sale " & ciClient.SaleID & ".")

				' Save state
				ciClient.SaleID = Nothing
				' Clearing these three fields lets SetOperatorSale below clear the operator's sale
				' as well, so a later logon of this operator does not resume the finished sale.
				ciClient.Total = Nothing
				ciClient.InTender = False

				' Notify monitor
				m_psmsMonitor.OnSaleCompleted(e.PosDevice.ClientID, e.SaleID)

				' Set operator sale
				If ciClient.OperatorCode.HasValue Then
					SetOperatorTerminal(ciClient.OperatorCode.Value, ciClient.ClientName)
					SetOperatorSale(ciClient.OperatorCode.Value, ciClient.SaleID, ciClient.Total, ciClient.InTender)
				End If
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' Handles a sale this terminal has let go of. The state is cleared in the same way as for a
	''' completed sale, but the monitor records an unload instead.
	''' </summary>
	Private Sub m_pssServer_PosNotifySaleUnloaded(ByVal sender As Object, ByVal e As PosNotifySaleUnloadedEventArgs) Handles m_pssServer.PosNotifySaleUnloaded
		SyncLock m_objSyncRoot
			' Find client
			Dim ciClient As ClientInformation

			ciClient = GetClient(e.PosDevice.ClientID)
			If (ciClient IsNot Nothing) Then
				Log.LogInfo("Terminal """ & ciClient.ClientName & """ unloaded sale " & e.SaleID & ".")

				' Save state
				ciClient.SaleID = Nothing
				ciClient.Total = Nothing
				ciClient.InTender = False

				' Notify monitor
				m_psmsMonitor.OnSaleUnloaded(e.PosDevice.ClientID, e.SaleID)

				' Set operator sale
				If ciClient.OperatorCode.HasValue Then
					SetOperatorTerminal(ciClient.OperatorCode.Value, ciClient.ClientName)
					SetOperatorSale(ciClient.OperatorCode.Value, ciClient.SaleID, ciClient.Total, ciClient.InTender)
				End If
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' Example of a start request: terminals A and B both hold sale 42 and A asks to tender it. If
	''' B is tendering, A is denied. Otherwise B is asked to unload 42; if it agrees, B's record is
	''' cleared and A's InTender becomes True. A request to stop tendering is always accepted.
	''' </summary>
	Private Sub m_pssServer_PosNotifySaleInTender(ByVal sender As Object, ByVal e As PosNotifySaleInTenderEventArgs) Handles m_pssServer.PosNotifySaleInTender
		' Filled under the lock in step 1 and walked in step 2 after the lock is released.
		Dim lstOtherClients As New List(Of ClientInformation)

		' Find client
		Dim ciClient As ClientInformation

		' The record is looked up under the lock, but the reference is kept and used after the
		' lock is released.
		SyncLock m_objSyncRoot
			ciClient = GetClient(e.PosDevice.ClientID)
			If (ciClient Is Nothing) Then
				e.RequestDenied = True
				Log.LogWarning("Client ID " & e.PosDevice.ClientID.ToString() & " tried to tender SaleID " & e.SaleID & ", but server has no current record of client. Request denied.")
				Return
			End If
		End SyncLock

		' Switch
		Dim blnRequestGranted As Boolean
		' Affects only which log message is written when the request is granted.
		Dim blnNewOwner As Boolean


		' Is client starting to tender the sale?
		If e.TenderState Then
			' Step 1: Determine if permissible to tender sale

			' Set flags
			blnRequestGranted = True


			' Find all other clients with SaleID
			SyncLock m_objSyncRoot
				Dim lstClientsWithSale As List(Of ClientInformation)

				' The requester is excluded by reference, so a terminal that already holds the
				' sale is not asked to unload it from itself.
				lstClientsWithSale = GetClientsBySaleIDExceptMe(e.SaleID, ciClient)
				If (lstClientsWithSale.Count > 0) Then
					For Each ciClientWithSale As ClientInformation In lstClientsWithSale
						' Any other terminal already tendering this sale blocks the request. When
						' Exit For leaves lstOtherClients only partly filled, it is never used,
						' because blnRequestGranted is then False.
						If ciClientWithSale.InTender Then
							' Another client is tendering - cannot takeover - deny request
							Log.LogWarning("Terminal """ & ciClient.ClientName & """ requested to tender SaleID " & e.SaleID & ", but terminal """ & ciClientWithSale.ClientName & """ is already tendering this sale. Request denied.")
							blnRequestGranted = False
							Exit For
						End If

						lstOtherClients.Add(ciClientWithSale)
					Next
				End If
			End SyncLock


			If blnRequestGranted Then
				' Step 2: attempt to relinquish ownership from all other clients

				' Loop through all clients
				For Each ciClientWithSale As ClientInformation In lstOtherClients
					' Called without holding m_objSyncRoot, so other handlers can change the lists
					' during the round trip. The first refusal stops the loop, and terminals that
					' agreed earlier in the loop stay cleared even though the request is then
					' denied.
					If Not m_pssServer.RequestUnloadSale(ciClientWithSale.ClientID, e.SaleID) Then
						' RequestUnloadSale failed (request unloading client disconnected or declined) - deny request
						SyncLock m_objSyncRoot
							Log.LogWarning("Terminal """ & ciClient.ClientName & """ requested to tender SaleID " & e.SaleID & ", but terminal """ & ciClientWithSale.ClientName & """ declined to unload the sale. Request denied.")
						End SyncLock

						blnRequestGranted = False
						Exit For
					End If

					' Log
					SyncLock m_objSyncRoot
						Log.LogWarning("Terminal """ & ciClient.ClientName & """ requested ownership of SaleID " & e.SaleID & ", and terminal """ & ciClientWithSale.ClientName & """ agreed to relinquish.")
					End SyncLock


					' At least one client has relinquished ownership
					blnNewOwner = True

					' All clients have successfully relinquished ownership
					SyncLock m_objSyncRoot
						' These are the same instances that m_lstClients holds, so clearing them
						' here updates the shared records.
						ciClientWithSale.SaleID = Nothing
						ciClientWithSale.Total = Nothing
						ciClientWithSale.InTender = False
					End SyncLock
				Next


				If blnRequestGranted Then
					' Step 3: set new owner state

					SyncLock m_objSyncRoot
						' Only the tender flag changes. The requester's SaleID and Total stay as
						' they were, so the operator record receives whatever sale this terminal
						' already holds.
						ciClient.InTender = True

						If blnNewOwner Then
							Log.LogInfo("Terminal """ & ciClient.ClientName & """ requested to tender SaleID " & e.SaleID & ", and all other terminals relinquished ownership of this sale. Request granted.")
						Else
							Log.LogInfo("Terminal """ & ciClient.ClientName & """ entered tender mode for SaleID " & e.SaleID & ".")
						End If

						' Notify monitor
						m_psmsMonitor.OnSaleEnterTenderMode(e.PosDevice.ClientID, e.SaleID)

						' Set operator sale
						If ciClient.OperatorCode.HasValue Then
							SetOperatorTerminal(ciClient.OperatorCode.Value, ciClient.ClientName)
							SetOperatorSale(ciClient.OperatorCode.Value, ciClient.SaleID, ciClient.Total, ciClient.InTender)
						End If
					End SyncLock
				Else
					' Deny request
					e.RequestDenied = True
				End If
			Else
				' Deny request
				e.RequestDenied = True
			End If
		Else
			' Ending tender mode - assume permissible
			SyncLock m_objSyncRoot
				' Leaving tender mode is never denied and clears only the flag; the sale stays
				' with this terminal.
				Log.LogInfo("Terminal """ & ciClient.ClientName & """ left tender mode for SaleID " & e.SaleID & ".")

				' Save state
				ciClient.InTender = False

				' Notify monitor
				m_psmsMonitor.OnSaleLeaveTenderMode(e.PosDevice.ClientID, e.SaleID)

				' Set operator sale
				If ciClient.OperatorCode.HasValue Then
					SetOperatorTerminal(ciClient.OperatorCode.Value, ciClient.ClientName)
					SetOperatorSale(ciClient.OperatorCode.Value, ciClient.SaleID, ciClient.Total, ciClient.InTender)
				End If
			End SyncLock
		End If
	End Sub

	''' <summary>
	''' Follows the same three steps as a tender request. On success, though, the requester takes
	''' e.SaleID with a Total of 0 and InTender False, and the monitor records a load. Example: if B
	''' holds sale 42 and is not tendering, A's request makes B unload it, and A ends up with SaleID
	''' 42 and Total 0.
	''' </summary>
	Private Sub m_pssServer_PosRequestSaleOwnership(ByVal sender As Object, ByVal e As PosRequestSaleOwnershipEventArgs) Handles m_pssServer.PosRequestSaleOwnership
		Dim lstOtherClients As New List(Of ClientInformation)

		' Find client
		Dim ciClient As ClientInformation

		SyncLock m_objSyncRoot
			ciClient = GetClient(e.PosDevice.ClientID)
			If (ciClient Is Nothing) Then
				e.RequestDenied = True
				Log.LogWarning("Client ID " & e.PosDevice.ClientID.ToString() & " tried to obtain ownership of SaleID " & e.SaleID & ", but server has no current record of client. Request denied.")
				Return
			End If
		End SyncLock


		' Step 1: Determine if permissible to obtain ownership

		' Set flags
		Dim blnRequestGranted As Boolean = True
		Dim blnNewOwner As Boolean


		' Find all other clients with SaleID
		SyncLock m_objSyncRoot
			Dim lstClientsWithSale As List(Of ClientInformation)

			' The first other holder found in tender mode blocks the whole request, whatever the
			' remaining holders would have answered.
			lstClientsWithSale = GetClientsBySaleIDExceptMe(e.SaleID, ciClient)
			If (lstClientsWithSale.Count > 0) Then
				For Each ciClientWithSale As ClientInformation In lstClientsWithSale
					If ciClientWithSale.InTender Then
						' Another client is tendering - cannot takeover - deny request
						Log.LogWarning("Terminal """ & ciClient.ClientName & """ requested ownership of SaleID " & e.SaleID & ", but terminal """ & ciClientWithSale.ClientName & """ is already tendering this sale. Request denied.")
						blnRequestGranted = False
						Exit For
					End If

					lstOtherClients.Add(ciClientWithSale)
				Next
			End If
		End SyncLock


		If (blnRequestGranted) Then
			' Step 2: attempt to relinquish ownership from all other clients

			' Loop through all clients
			For Each ciClientWithSale As ClientInformation In lstOtherClients
				' Made outside the lock, like the unload in the tender handler. A decline or lost
				' connection denies the request, but holders already cleared earlier in the loop
				' stay cleared.
				If Not m_pssServer.RequestUnloadSale(ciClientWithSale.ClientID, e.SaleID) Then
					' RequestUnloadSale failed (request unloading client disconnected or declined) - deny request
					SyncLock m_objSyncRoot
						Log.LogWarning("Terminal """ & ciClient.ClientName & """ requested ownership of SaleID " & e.SaleID & ", but terminal """ & ciClientWithSale.ClientName & """ declined to unload the sale. Request denied.")
					End SyncLock

					blnRequestGranted = False
					Exit For
				End If

				' Log
				SyncLock m_objSyncRoot
					Log.LogInfo("Terminal """ & ciClient.ClientName & """ requested ownership of SaleID " & e.SaleID & ", and terminal """ & ciClientWithSale.ClientName & """ agreed to relinquish.")
				End SyncLock


				' At least one client has relinquished ownership
				blnNewOwner = True

				' All clients have successfully relinquished ownership
				SyncLock m_objSyncRoot
					ciClientWithSale.SaleID = Nothing
					ciClientWithSale.Total = Nothing
					ciClientWithSale.InTender = False
				End SyncLock
			Next


			If (blnRequestGranted) Then
				' Step 3: set new owner state

				SyncLock m_objSyncRoot
					If blnNewOwner Then
						Log.LogInfo("Terminal """ & ciClient.ClientName & """ requested ownership of SaleID " & e.SaleID & ", and all other terminals relinquished ownership of this sale. Request granted.")
					Else
						Log.LogInfo("Terminal """ & ciClient.ClientName & """ obtained ownership of SaleID " & e.SaleID & ".")
					End If

					' Save state
					ciClient.SaleID = e.SaleID
					' The amount stays 0 until this terminal logs an operator on or sends an
					' operator update that carries a Total.
					ciClient.Total = 0
					ciClient.InTender = False

					' Notify monitor
					m_psmsMonitor.OnSaleLoaded(e.PosDevice.ClientID, e.SaleID)

					' Set operator sale
					If ciClient.OperatorCode.HasValue Then
						SetOperatorTerminal(ciClient.OperatorCode.Value, ciClient.ClientName)
						SetOperatorSale(ciClient.OperatorCode.Value, ciClient.SaleID, ciClient.Total, ciClient.InTender)
					End If
				End SyncLock
			Else
				' Deny request
				e.RequestDenied = True
			End If
		Else
			' Deny request
			e.RequestDenied = True
		End If
	End Sub

	''' <summary>
	''' The log reads the terminal's SaleID before it is cleared, and the monitor records the sale
	''' as cancelled.
	''' </summary>
	Private Sub m_pssServer_PosNotifySaleDeleted(ByVal sender As Object, ByVal e As PosNotifySaleDeletedEventArgs) Handles m_pssServer.PosNotifySaleDeleted
		SyncLock m_objSyncRoot
			' Find client
			Dim ciClient As ClientInformation

			ciClient = GetClient(e.PosDevice.ClientID)
			If (ciClient IsNot Nothing) Then
				Log.LogInfo("Terminal """ & ciClient.ClientName & """ aborted sale " & ciClient.SaleID & ".")

				' Save state
				ciClient.SaleID = Nothing
				ciClient.Total = Nothing
				ciClient.InTender = False

				' Notify monitor
				m_psmsMonitor.OnSaleCancelled(e.PosDevice.ClientID, e.SaleID)

				' Set operator sale
				If ciClient.OperatorCode.HasValue Then
					SetOperatorTerminal(ciClient.OperatorCode.Value, ciClient.ClientName)
					SetOperatorSale(ciClient.OperatorCode.Value, ciClient.SaleID, ciClient.Total, ciClient.InTender)
				End If
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' Moves an operator to this terminal. Other terminals holding the operator are asked to log it
	''' out; step 3 then loads the operator's saved sale into this terminal and returns that SaleID.
	''' Example: operator 7 left sale 42 with total 12.50 open on A. A logon on B gives B SaleID 42
	''' and Total 12.50.
	''' </summary>
	Private Sub m_pssServer_PosRequestOperatorLogOn(ByVal sender As Object, ByVal e As PosRequestOperatorLogOnEventArgs) Handles m_pssServer.PosRequestOperatorLogOn
		Dim lstOtherClients As New List(Of ClientInformation)

		' Find client
		Dim ciClient As ClientInformation

		SyncLock m_objSyncRoot
			ciClient = GetClient(e.PosDevice.ClientID)
			If (ciClient Is Nothing) Then
				e.RequestDenied = True
				Log.LogWarning("Client ID " & e.PosDevice.ClientID.ToString() & " requested login of OperatorCode " & e.OperatorCode & ", but server has no current record of client. Request denied.")
				Return
			End If
		End SyncLock


		' Step 1: Determine if permissible to log operator on

		' Set flags
		Dim blnRequestGranted As Boolean = True
		Dim blnNewOperator As Boolean


		' Find all other clients with OperatorCode
		SyncLock m_objSyncRoot
			Dim lstClientsWithOperator As List(Of ClientInformation)

			' The requester is excluded, so logging on again at the same terminal skips step 2 and
			' goes straight to step 3.
			lstClientsWithOperator = GetClientsByOperatorCodeExceptMe(e.OperatorCode, ciClient)
			If (lstClientsWithOperator.Count > 0) Then
				For Each ciClientWithOperator As ClientInformation In lstClientsWithOperator
					If ciClientWithOperator.InTender Then
						' Another client is tendering a sale with this operator - deny request
						Log.LogWarning("Terminal """ & ciClient.ClientName & """ requested login of OperatorCode " & e.OperatorCode & ", but terminal """ & ciClientWithOperator.ClientName & """ is currently tendering a sale with this operator. Request denied.")
						blnRequestGranted = False
						Exit For
					End If

					lstOtherClients.Add(ciClientWithOperator)
				Next
			End If
		End SyncLock


		If blnRequestGranted Then
			' Step 2: attempt to log all other operators off

			' Loop through all clients
			For Each ciClientWithOperator As ClientInformation In lstOtherClients
				' Asked without the lock. The first refusal denies the logon, but terminals that
				' already logged the operator out stay cleared.
				If Not m_pssServer.RequestLogOutOperator(ciClientWithOperator.ClientID, e.OperatorCode) Then
					' RequestLogOutOperator failed - deny request
					SyncLock m_objSyncRoot
						Log.LogWarning("Terminal """ & ciClient.ClientName & """ requested login of OperatorCode " & e.OperatorCode & ", but terminal """ & ciClientWithOperator.ClientName & """ declined to log the operator out. Request denied.")
					End SyncLock

					blnRequestGranted = False
					Exit For
				End If

				' Log
				SyncLock m_objSyncRoot
					Log.LogInfo("Terminal """ & ciClient.ClientName & """ requested login of OperatorCode " & e.OperatorCode & ", and terminal """ & ciClientWithOperator.ClientName & """ agreed to log the operator out.")
				End SyncLock


				' At least one client has logged off
				blnNewOperator = True

				' All clients have successfully logged off
				SyncLock m_objSyncRoot
					' Set state
					ciClientWithOperator.SaleID = Nothing
					ciClientWithOperator.Total = Nothing
					ciClientWithOperator.InTender = False

					' Clear existing operator
					If ciClientWithOperator.OperatorCode.HasValue Then
						' Tells all terminals that this operator has no terminal or sale for the
						' moment. The stored operator record is not changed here.
						m_pssServer.BroadcastOperatorUpdated(ciClientWithOperator.OperatorCode.Value, Nothing, Nothing, Nothing, Nothing)
					End If

					' Clear client association
					ciClientWithOperator.OperatorCode = Nothing
				End SyncLock
			Next


			If blnRequestGranted Then
				' Step 3: set new operator state

				SyncLock m_objSyncRoot
					If blnNewOperator Then
						Log.LogInfo("Terminal """ & ciClient.ClientName & """ requested login of OperatorCode " & e.OperatorCode & ", and all other terminals logged this operator out. Request granted.")
					Else
						Log.LogInfo("Terminal """ & ciClient.ClientName & """ logged on OperatorCode " & e.OperatorCode & ".")
					End If

					' Get or create operator
					Dim oiOperator As OperatorInformation

					' Before the values are copied below, this may query the database and drop a
					' saved sale that is no longer open.
					oiOperator = GetOrCreateOperator(e.OperatorCode)

					' Save state
					ciClient.OperatorCode = e.OperatorCode
					' The terminal takes over the operator's stored sale, total and tender flag.
					' The tender flag can still be True when the operator's previous terminal went
					' offline cleanly, because that path keeps the flag.
					ciClient.SaleID = oiOperator.SaleID
					ciClient.Total = oiOperator.Total
					ciClient.InTender = oiOperator.InTender

					' Notify monitor
					m_psmsMonitor.OnOperatorChanged(e.PosDevice.ClientID, e.OperatorCode)
					' The monitor hears of a load only when a sale is resumed, and of an update
					' only when a total is also known.
					If ciClient.SaleID.HasValue Then
						m_psmsMonitor.OnSaleLoaded(e.PosDevice.ClientID, ciClient.SaleID.Value)
						If ciClient.Total.HasValue Then
							m_psmsMonitor.OnSaleUpdated(e.PosDevice.ClientID, ciClient.SaleID.Value, ciClient.Total.Value, ciClient.InTender)
						End If
					End If

					' Send operator info
					e.SaleID = oiOperator.SaleID
					e.RequestDenied = False

					' Set operator sale
					If ciClient.OperatorCode IsNot Nothing Then
						' OperatorCode was assigned just above, so this branch always runs.
						SetOperatorTerminal(ciClient.OperatorCode, ciClient.ClientName)
						SetOperatorSale(ciClient.OperatorCode, ciClient.SaleID, ciClient.Total, ciClient.InTender)
					End If
				End SyncLock
			Else
				' Deny request
				e.RequestDenied = True
			End If
		Else
			' Deny request
			e.RequestDenied = True
		End If
	End Sub

	''' <summary>
	''' Only the operator's terminal name is cleared. The terminal's SaleID and Total and the
	''' operator's stored sale, total and tender flag all stay as they are, ready for the next
	''' logon.
	''' </summary>
	Private Sub m_pssServer_PosNotifyOperatorLoggedOff(ByVal sender As Object, ByVal e As PosNotifyOperatorLoggedOffEventArgs) Handles m_pssServer.PosNotifyOperatorLoggedOff
		SyncLock m_objSyncRoot
			' Find client
			Dim ciClient As ClientInformation

			ciClient = GetClient(e.PosDevice.ClientID)
			If (ciClient IsNot Nothing) Then
				Log.LogInfo("Terminal """ & ciClient.ClientName & """ logged off OperatorCode " & e.OperatorCode & ".")

				' Save state
				ciClient.InTender = False

				' Notify monitor
				m_psmsMonitor.OnOperatorChanged(e.PosDevice.ClientID, Nothing)

				' Set operator sale
				If ciClient.OperatorCode.HasValue Then
					SetOperatorTerminal(ciClient.OperatorCode.Value, Nothing)
				End If

				' Remove association
				ciClient.OperatorCode = Nothing
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' The terminal reports its full state, and each field overwrites the record. That includes
	''' OperatorCode, which may arrive as Nothing and then skips the operator update. The operator
	''' record is updated before the monitor.
	''' </summary>
	Private Sub m_pssServer_PosNotifyOperatorUpdated(ByVal sender As Object, ByVal e As PosNotifyOperatorUpdatedEventArgs) Handles m_pssServer.PosNotifyOperatorUpdated
		SyncLock m_objSyncRoot
			' Find client
			Dim ciClient As ClientInformation

			ciClient = GetClient(e.PosDevice.ClientID)
			If (ciClient IsNot Nothing) Then
				' Associate operator code with client
				ciClient.OperatorCode = e.OperatorCode

				' Process state
				ciClient.SaleID = e.SaleID
				ciClient.Total = e.Total
				' A missing tender flag is stored as False.
				ciClient.InTender = e.InTender.GetValueOrDefault()


				' Update operator first
				If ciClient.OperatorCode.HasValue Then
					SetOperatorTerminal(ciClient.OperatorCode.Value, ciClient.ClientName)
					SetOperatorSale(ciClient.OperatorCode.Value, ciClient.SaleID, ciClient.Total, ciClient.InTender)
				End If

				' Notify monitor
				If e.SaleID IsNot Nothing Then
					If e.Total IsNot Nothing Then
						' Reached only when SaleID and Total are both set. A missing tender flag
						' counts as not tendering, as it does for the client above.
						m_psmsMonitor.OnSaleUpdated(e.PosDevice.ClientID, e.SaleID.Value, e.Total.Value, e.InTender.GetValueOrDefault())
					End If
				End If

				' Log
				Log.LogInfo("Terminal """ & ciClient.ClientName & """ updated OperatorCode " & e.OperatorCode & ". SaleID=" & If(e.SaleID, "N/A") & ", Total=" & If(e.Total IsNot Nothing, e.Total.Value.ToString("C2"), "N/A") & ", InTender=" & If(e.InTender, "YES", "no"))
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' Copies every operator into new OperatorStatus objects under the lock, then hands out the
	''' list after the lock is released, so later changes do not alter it. Keying by code keeps one
	''' status per code; if two records share a code, the later one in m_lstOperators wins.
	''' </summary>
	Private Sub m_pssServer_PosRequestOperatorStatuses(ByVal sender As Object, ByVal e As PosRequestOperatorStatusesEventArgs) Handles m_pssServer.PosRequestOperatorStatuses
		Dim dicOperators As New Dictionary(Of Integer, OperatorStatus)
		Dim ciClient As ClientInformation

		SyncLock m_objSyncRoot
			' Build dictionary with all operators
			For Each oiOperator As OperatorInformation In m_lstOperators
				If dicOperators.ContainsKey(oiOperator.OperatorCode) Then
					dicOperators(oiOperator.OperatorCode) = New OperatorStatus(oiOperator.OperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)
				Else
					dicOperators.Add(oiOperator.OperatorCode, New OperatorStatus(oiOperator.OperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender))
				End If
			Next

			' Find client for logging
			ciClient = GetClient(e.PosDevice.ClientID)
		End SyncLock

		' Send list to client
		e.OperatorStatuses = dicOperators.Values.ToList()

		' Log
		Log.LogInfo("Terminal """ & If(ciClient IsNot Nothing, ciClient.ClientName, e.PosDevice.ClientID.ToString()) & """ obtained operator status list.")
	End Sub


	''' <summary>
	''' Unlike a clean disconnect, a lost connection also clears the operator's tender flag, so
	''' another terminal can take the operator or sale later. The sale and total are kept.
	''' </summary>
	Private Sub m_pssServer_PosDeviceLost(ByVal sender As Object, ByVal e As PosDeviceLostEventArgs) Handles m_pssServer.PosDeviceLost
		SyncLock m_objSyncRoot
			' Find client
			Dim ciClient As ClientInformation

			ciClient = GetClient(e.PosDevice.ClientID)
			If (ciClient IsNot Nothing) Then
				' Remove operator
				If ciClient.OperatorCode.HasValue Then
					SetOperatorTerminal(ciClient.OperatorCode.Value, Nothing)
					' Changes anything, and broadcasts, only if the stored flag was True.
					SetOperatorTenderState(ciClient.OperatorCode.Value, False)
				End If

				' Remove client
				RemoveClient(ciClient)

				' Notify monitor
				m_psmsMonitor.OnClientTimeout(e.PosDevice.ClientID)

				' Log
				Log.LogInfo("Terminal """ & ciClient.ClientName & """ lost connection to server, and was removed from the client list.")
			Else
				' Unknown client
				Log.LogWarning("Client ID " & e.PosDevice.ClientID.ToString() & " lost connection to the server, but server has no current record of client.")
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' Fills the monitor's snapshot under the lock, terminals first and then operators, so both
	''' lists come from the same moment.
	''' </summary>
	Private Sub m_psmsMonitor_RequestCurrentStatus(ByVal sender As Object, ByVal e As Monitoring.RequestCurrentStatusEventArgs) Handles m_psmsMonitor.RequestCurrentStatus
		SyncLock m_objSyncRoot
			For Each ciClient As ClientInformation In m_lstClients
				e.TerminalStatuses.Add(New Valtatia.PosSync.Monitoring.TerminalStatus(ciClient.ClientID, ciClient.ClientName, ciClient.ClientVersion, ciClient.OperatorCode, ciClient.SaleID, ciClient.Total, ciClient.InTender))
			Next

			For Each oiOperator As OperatorInformation In m_lstOperators
				e.OperatorStatuses.Add(New Valtatia.PosSync.Monitoring.OperatorStatus(oiOperator.OperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender))
			Next
		End SyncLock
	End Sub


	#Region "Clients helper functions"
	' Gets client by ClientID or Nothing if not found
	Private Function GetClient(ByVal gClientID As Guid) As ClientInformation
		' Linear search returning the first match. Callers hold m_objSyncRoot while they call it.
		For Each ciClient As ClientInformation In m_lstClients
			If ciClient.ClientID = gClientID Then Return ciClient
		Next
		' Every handler tests for this Nothing before it touches the record.
		Return Nothing
	End Function

	' Gets clients by SaleID
	Private Function GetClientsBySaleID(ByVal lngSaleID As Long) As List(Of ClientInformation)
		' Builds a new list, so a caller can keep it after m_lstClients changes.
		Dim lstReturn As New List(Of ClientInformation)

		For Each ciClient As ClientInformation In m_lstClients
			If ciClient.SaleID IsNot Nothing Then
				If ciClient.SaleID.Value = lngSaleID Then lstReturn.Add(ciClient)
			End If
		Next

		Return lstReturn
	End Function

	' Get clients by SaleID except Me
	Private Function GetClientsBySaleIDExceptMe(ByVal lngSaleID As Long, ByVal ciMe As ClientInformation) As List(Of ClientInformation)
		Dim lstReturn As New List(Of ClientInformation)

		' Returns a new list so the caller can walk it after releasing the lock. Records with no
		' sale are skipped.
		For Each ciClient As ClientInformation In m_lstClients
			If ciClient.SaleID IsNot Nothing Then
				' The requester is excluded by reference, not by ClientID.
				If ciClient.SaleID.Value = lngSaleID AndAlso ciClient IsNot ciMe Then lstReturn.Add(ciClient)
			End If
		Next

		Return lstReturn
	End Function

	' Gets clients by OperatorCode
	Private Function GetClientsByOperatorCode(ByVal intOperatorCode As Integer) As List(Of ClientInformation)
		Dim lstReturn As New List(Of ClientInformation)

		For Each ciClient As ClientInformation In m_lstClients
			If ciClient.OperatorCode IsNot Nothing Then
				If ciClient.OperatorCode.Value = intOperatorCode Then lstReturn.Add(ciClient)
			End If
		Next

		Return lstReturn
	End Function

	' Get clients by OperatorCode except Me
	Private Function GetClientsByOperatorCodeExceptMe(ByVal intOperatorCode As Integer, ByVal ciMe As ClientInformation) As List(Of ClientInformation)
		Dim lstReturn As New List(Of ClientInformation)

		For Each ciClient As ClientInformation In m_lstClients
			If ciClient.OperatorCode IsNot Nothing Then
				' Same matching as the sale lookup, applied to operator codes: records with no
				' code are skipped and the requester is excluded by reference.
				If ciClient.OperatorCode.Value = intOperatorCode AndAlso ciClient IsNot ciMe Then lstReturn.Add(ciClient)
			End If
		Next

		Return lstReturn
	End Function

	' Gets or creates client
	Private Function CreateClient(ByVal gClientID As Guid, ByVal strClientName As String, vClientVersion As Version) As ClientInformation
		' An existing record with the same ClientID keeps its operator and sale state; only its
		' name and version are replaced.
		Dim ciReturn As ClientInformation

		' Check for existing
		For Each ciClient As ClientInformation In m_lstClients
			If ciClient.ClientID = gClientID Then
				' Update info
				ciClient.ClientName = strClientName
				ciClient.ClientVersion = vClientVersion

				Return ciClient
			End If
		Next

		' Create new
		ciReturn = New ClientInformation With {.ClientID = gClientID, .ClientName = strClientName, .ClientVersion = vClientVersion}
		m_lstClients.Add(ciReturn)

		' All done
		Return ciReturn
	End Function

	' Removes client by ClientID
	Private Sub RemoveClient(ByVal gClientID As Guid)
		' Matches are collected first and removed afterwards, because removing from a List while a
		' For Each walks it throws InvalidOperationException. Every record with the ClientID is
		' removed.
		Dim lstRemove As New List(Of ClientInformation)

		For Each ciClient As ClientInformation In m_lstClients
			If ciClient.ClientID = gClientID Then lstRemove.Add(ciClient)
		Next

		For Each ciClient As ClientInformation In lstRemove
			m_lstClients.Remove(ciClient)
		Next
	End Sub

	' Removes client instance
	Private Sub RemoveClient(ByVal ciClient As ClientInformation)
		' A record that is no longer in the list is ignored.
		If m_lstClients.Contains(ciClient) Then
			m_lstClients.Remove(ciClient)
		End If
	End Sub
	#End Region


	#Region "Operators helper functions"
	' Gets or creates operator
	Private Function GetOrCreateOperator(ByVal intOperatorCode As Integer) As OperatorInformation
		' On a hit, this repairs stale state before returning the record. A SaleID whose sale the
		' database no longer shows as open is cleared together with its Total, and a Total without
		' a SaleID is cleared. Any repair is saved, broadcast and sent to the monitor; InTender is
		' never touched here. On a miss, a new record is added, saved and sent to the monitor,
		' without a broadcast or an event. Every Set helper calls this, so any of them can reach
		' the database.
		Dim oiReturn As OperatorInformation

		' Check for existing
		For Each oiOperator As OperatorInformation In m_lstOperators
			If oiOperator.OperatorCode = intOperatorCode Then
				' Check if sale is still open
				If oiOperator.SaleID IsNot Nothing Then
					' Example: the operator holds SaleID 42, but row 42 in Sales has
					' fldSaleComplete set. The count is then 0, so the sale and total are dropped.
					If Not QuerySaleExistsAndIsNotComplete(oiOperator.SaleID.Value) Then
						' Sale does not exist
						oiOperator.SaleID = Nothing
						oiOperator.Total = Nothing
						DataStoreOperator.SaveOperators(m_lstOperators)
						m_pssServer.BroadcastOperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)
						m_psmsMonitor.OnOperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)
					End If
				Else
					' Check for existing sale total
					If oiOperator.Total IsNot Nothing Then
						oiOperator.Total = Nothing
						DataStoreOperator.SaveOperators(m_lstOperators)
						m_pssServer.BroadcastOperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)
						m_psmsMonitor.OnOperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)
					End If
				End If

				Return oiOperator
			End If
		Next

		' Create new
		oiReturn = New OperatorInformation With {.OperatorCode = intOperatorCode}
		' Only OperatorCode is set here.
		m_lstOperators.Add(oiReturn)

		' Save
		DataStoreOperator.SaveOperators(m_lstOperators)
		m_psmsMonitor.OnOperatorUpdated(intOperatorCode, oiReturn.TerminalName, oiReturn.SaleID, oiReturn.Total, oiReturn.InTender)

		' All done
		Return oiReturn
	End Function

	' Sets operator terminal
	Private Sub SetOperatorTerminal(ByVal intOperatorCode As Integer, ByVal strTerminal As String)
		Dim oiOperator As OperatorInformation

		oiOperator = GetOrCreateOperator(intOperatorCode)
		' True when exactly one of the two names is Nothing, or when both are set and differ. "A"
		' to Nothing updates; Nothing to Nothing and "A" to "A" do nothing.
		If ((oiOperator.TerminalName Is Nothing AndAlso strTerminal IsNot Nothing) OrElse (oiOperator.TerminalName IsNot Nothing AndAlso strTerminal Is Nothing) OrElse (oiOperator.TerminalName IsNot Nothing AndAlso oiOperator.TerminalName <> strTerminal)) Then
			' Update terminal
			oiOperator.TerminalName = strTerminal

			' Log
			Log.LogInfo("Updating OperatorCode " & intOperatorCode & " state to: " & oiOperator.ToString())

			' Send broadcast
			m_pssServer.BroadcastOperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)

			' Update monitor
			m_psmsMonitor.OnOperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)

			' Raise event
			RaiseEvent OperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)

			' Save
			DataStoreOperator.SaveOperators(m_lstOperators)
		End If
	End Sub

	' Sets terminal sale information
	Private Sub SetOperatorSale(ByVal intOperatorCode As Integer, ByVal lngSaleID As Long?, ByVal decTotal As Decimal?, ByVal blnInTender As Boolean)
		' Each of the three values is compared into one flag, so a single call causes at most one
		' broadcast, monitor update, event and save, even when all three values change. Nullable
		' Equals treats two Nothing values as equal, so a call that passes in the values already
		' stored changes nothing.
		Dim oiOperator As OperatorInformation
		Dim blnUpdate As Boolean

		' Get or create operator
		oiOperator = GetOrCreateOperator(intOperatorCode)

		' Update terminal
		If (Not oiOperator.SaleID.Equals(lngSaleID)) Then
			oiOperator.SaleID = lngSaleID
			blnUpdate = True
		End If

		If (Not oiOperator.Total.Equals(decTotal)) Then
			oiOperator.Total = decTotal
			blnUpdate = True
		End If

		If (Not oiOperator.InTender.Equals(blnInTender)) Then
			oiOperator.InTender = blnInTender
			blnUpdate = True
		End If


		' Notifications go out in this order: terminals, monitor, event. The full list is saved
		' last.
		If blnUpdate Then
			' Log
			Log.LogInfo("Updating OperatorCode " & intOperatorCode & " state to: " & oiOperator.ToString())

			' Send broadcast
			m_pssServer.BroadcastOperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)

			' Update monitor
			m_psmsMonitor.OnOperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)

			' Raise event
			RaiseEvent OperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)

			' Save
			DataStoreOperator.SaveOperators(m_lstOperators)
		End If
	End Sub

	' Sets operator sale total
	Private Sub SetOperatorTotal(ByVal intOperatorCode As Integer, ByVal decTotal As Decimal?)
		' Works like SetOperatorSale, but for the total alone.
		Dim oiOperator As OperatorInformation

		oiOperator = GetOrCreateOperator(intOperatorCode)
		If (Not oiOperator.Total.Equals(decTotal)) Then
			' Update total
			oiOperator.Total = decTotal

			' Log
			Log.LogInfo("Updating OperatorCode " & intOperatorCode & " state to: " & oiOperator.ToString())

			' Send broadcast
			m_pssServer.BroadcastOperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)

			' Update monitor
			m_psmsMonitor.OnOperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)

			' Raise event
			RaiseEvent OperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)

			' Save
			DataStoreOperator.SaveOperators(m_lstOperators)
		End If
	End Sub

	' Sets operator tender state
	Private Sub SetOperatorTenderState(ByVal intOperatorCode As Integer, ByVal blnTenderState As Boolean?)
		Dim oiOperator As OperatorInformation

		oiOperator = GetOrCreateOperator(intOperatorCode)
		' Compares the stored flag with the nullable argument, and reads its Value only after a
		' difference is found.
		If (Not oiOperator.InTender.Equals(blnTenderState)) Then
			' Update state
			oiOperator.InTender = blnTenderState.Value

			' Log
			Log.LogInfo("Updating OperatorCode " & intOperatorCode & " state to: " & oiOperator.ToString())

			' Send broadcast
			m_pssServer.BroadcastOperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)

			' Update monitor
			m_psmsMonitor.OnOperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)

			' Raise event
			RaiseEvent OperatorUpdated(intOperatorCode, oiOperator.TerminalName, oiOperator.SaleID, oiOperator.Total, oiOperator.InTender)

			' Save
			DataStoreOperator.SaveOperators(m_lstOperators)
		End If
	End Sub
	#End Region


	' Queries whether a sale exists and is not yet complete
	Private Function QuerySaleExistsAndIsNotComplete(ByVal lngSaleID As Long) As Boolean
		' Opens a new connection on each call. Callers reach this through GetOrCreateOperator
		' while holding m_objSyncRoot, so other handlers wait on the database. The sale ID is
		' passed as a BigInt parameter.
		Using sqlConnection As New SqlClient.SqlConnection(Settings.ConnectionString)
			Dim strSQLQuery As String

			sqlConnection.Open()
			strSQLQuery = "SELECT COUNT(*) FROM [Sales] WHERE [fldSaleComplete] = 0 AND [fldSaleID] = @SaleID"
			Using sqlCommand As New SqlClient.SqlCommand(strSQLQuery, sqlConnection)
				' Add parameters
				sqlCommand.Parameters.Add("@SaleID", SqlDbType.BigInt).Value = lngSaleID

				Using sdrReader As SqlClient.SqlDataReader = sqlCommand.ExecuteReader()
					Try
						' COUNT(*) always returns one row. The result is True only when an
						' incomplete row with this ID exists, so a missing sale and a completed
						' sale both give False.
						Return sdrReader.Read() AndAlso sdrReader(0) > 0
					Finally
						sdrReader.Close()
					End Try
				End Using
			End Using
		End Using
	End Function


	''' <summary>
	''' The sync and monitor servers are disposed here. The flag is set on every call, so repeated
	''' calls do nothing.
	''' </summary>
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		' Check for already disposed
		If Not m_blnDisposed Then
			' Only the two servers are released, and only when disposing is True. This class
			' declares no finalizer.
			If disposing Then
				If m_pssServer IsNot Nothing Then
					m_pssServer.Dispose()
					' Setting a WithEvents field to Nothing also detaches its Handles methods, so
					' this server raises no more events into this object.
					m_pssServer = Nothing
				End If
				m_psmsMonitor.Dispose()
			End If
		End If

		' Flag object as disposed
		m_blnDisposed = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
	End Sub
End Class
