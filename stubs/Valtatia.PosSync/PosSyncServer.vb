' Stand-in for the maker's terminal-sync library (Valtatia.PosSync): the server end. It accepts
' terminals on the sync port, raises an event for each of their messages and answers with what
' the handlers decided.

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Listens on the given port on every address and accepts connections on a background thread,
''' keeping one Terminal per connection in a locked list. A terminal counts as online once a Connect
''' is not denied by the PosNotifyClientOnline handlers. Until then, any other message from it gets
''' a denied reply and raises no event. Each message raises its event, and the reply carries the
''' handler's RequestDenied plus any sale ID or status list it set. A connection that closes while
''' online raises PosDeviceLost unless the server was disposed. Requests to a terminal wait five
''' seconds and count silence as refusal.
''' </summary>
Public Class PosSyncServer
	Implements IDisposable

	''' <summary>
	''' How long a terminal has to answer the server's request; no answer counts as a refusal.
	''' </summary>
	Private Const REQUEST_TIMEOUT As Integer = 5000

	Public Event PosNotifyClientOnline(ByVal sender As Object, ByVal e As PosNotifyClientOnlineEventArgs)
	Public Event PosNotifyClientOffline(ByVal sender As Object, ByVal e As PosNotifyClientOfflineEventArgs)
	Public Event PosDeviceLost(ByVal sender As Object, ByVal e As PosDeviceLostEventArgs)
	Public Event PosRequestOperatorLogOn(ByVal sender As Object, ByVal e As PosRequestOperatorLogOnEventArgs)
	Public Event PosNotifyOperatorLoggedOff(ByVal sender As Object, ByVal e As PosNotifyOperatorLoggedOffEventArgs)
	Public Event PosNotifyOperatorUpdated(ByVal sender As Object, ByVal e As PosNotifyOperatorUpdatedEventArgs)
	Public Event PosRequestOperatorStatuses(ByVal sender As Object, ByVal e As PosRequestOperatorStatusesEventArgs)
	Public Event PosRequestSaleOwnership(ByVal sender As Object, ByVal e As PosRequestSaleOwnershipEventArgs)
	Public Event PosNotifySaleCreated(ByVal sender As Object, ByVal e As PosNotifySaleCreatedEventArgs)
	Public Event PosNotifySaleUnloaded(ByVal sender As Object, ByVal e As PosNotifySaleUnloadedEventArgs)
	Public Event PosNotifySaleInTender(ByVal sender As Object, ByVal e As PosNotifySaleInTenderEventArgs)
	Public Event PosNotifySaleCompleted(ByVal sender As Object, ByVal e As PosNotifySaleCompletedEventArgs)
	Public Event PosNotifySaleDeleted(ByVal sender As Object, ByVal e As PosNotifySaleDeletedEventArgs)

	''' <summary>
	''' One connection; Device is set while the terminal is online.
	''' </summary>
	Private Class Terminal
		Public Connection As PosConnection
		Public Device As PosDevice
	End Class

	Private ReadOnly m_tlListener As TcpListener
	Private ReadOnly m_lstTerminals As New List(Of Terminal)
	Private m_blnDisposed As Boolean

	Public Sub New(ByVal intPort As Integer)
		m_tlListener = New TcpListener(IPAddress.Any, intPort)
		m_tlListener.Start()
		Dim thrAccept As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "PosSync accept"}
		thrAccept.Start()
	End Sub

	''' <summary>
	''' Asks the terminal to unload the sale; False when it refuses, does not answer or is gone.
	''' </summary>
	Public Function RequestUnloadSale(ByVal gClientID As Guid, ByVal lngSaleID As Long) As Boolean
		Return AskTerminal(gClientID, New PosMessage(PosMessageType.ServerRequestUnloadSale) With {.SaleID = lngSaleID})
	End Function

	''' <summary>
	''' Asks the terminal to log the operator out; False when it refuses, does not answer or is gone.
	''' </summary>
	Public Function RequestLogOutOperator(ByVal gClientID As Guid, ByVal intOperatorCode As Integer) As Boolean
		Return AskTerminal(gClientID, New PosMessage(PosMessageType.ServerRequestLogOutOperator) With {.OperatorCode = intOperatorCode})
	End Function

	''' <summary>
	''' Sends the operator's state to every online terminal.
	''' </summary>
	Public Sub BroadcastOperatorUpdated(ByVal intOperatorCode As Integer, ByVal strTerminal As String, ByVal lngSaleID As Long?, ByVal decTotal As Decimal?, ByVal blnInTender As Boolean?)
		Dim pmMessage As New PosMessage(PosMessageType.ServerBroadcastOperatorUpdated) With {.OperatorCode = intOperatorCode, .Name = strTerminal, .SaleID = lngSaleID, .Total = decTotal, .InTender = blnInTender}
		For Each tTerminal As Terminal In GetOnlineTerminals()
			Try
				tTerminal.Connection.Send(pmMessage)
			Catch
			End Try
		Next
	End Sub

	Private Function AskTerminal(ByVal gClientID As Guid, ByVal pmMessage As PosMessage) As Boolean
		Dim tTerminal As Terminal = GetOnlineTerminals().FirstOrDefault(Function(t) t.Device.ClientID = gClientID)
		If tTerminal Is Nothing Then Return False
		Dim pmReply As PosMessage = tTerminal.Connection.Request(pmMessage, REQUEST_TIMEOUT)
		Return pmReply IsNot Nothing AndAlso Not pmReply.Denied
	End Function

	Private Function GetOnlineTerminals() As List(Of Terminal)
		SyncLock m_lstTerminals
			Return m_lstTerminals.Where(Function(t) t.Device IsNot Nothing).ToList()
		End SyncLock
	End Function

	Private Sub AcceptLoop()
		Do
			Dim tcClient As TcpClient
			Try
				tcClient = m_tlListener.AcceptTcpClient()
			Catch
				Return
			End Try
			Dim tTerminal As New Terminal With {.Connection = New PosConnection(tcClient)}
			tTerminal.Connection.Handler = Sub(pmMessage) HandleMessage(tTerminal, pmMessage)
			tTerminal.Connection.Closed = Sub() ConnectionClosed(tTerminal)
			SyncLock m_lstTerminals
				m_lstTerminals.Add(tTerminal)
			End SyncLock
			tTerminal.Connection.Start()
		Loop
	End Sub

	''' <summary>
	''' A connection that ends while its terminal is online, without Disconnect, is a lost device.
	''' </summary>
	Private Sub ConnectionClosed(ByVal tTerminal As Terminal)
		Dim pdDevice As PosDevice
		SyncLock m_lstTerminals
			m_lstTerminals.Remove(tTerminal)
			pdDevice = tTerminal.Device
			tTerminal.Device = Nothing
		End SyncLock
		If pdDevice IsNot Nothing AndAlso Not m_blnDisposed Then
			RaiseEvent PosDeviceLost(Me, New PosDeviceLostEventArgs With {.PosDevice = pdDevice})
		End If
	End Sub

	''' <summary>
	''' Raises the event for one terminal message and answers it. Only Connect is taken from a
	''' terminal that is not online; anything else from one is refused.
	''' </summary>
	Private Sub HandleMessage(ByVal tTerminal As Terminal, ByVal pmRequest As PosMessage)
		Dim pmReply As New PosMessage(PosMessageType.Reply)
		Dim pdDevice As PosDevice = tTerminal.Device
		Dim eArgs As PosDeviceEventArgs = Nothing

		If pmRequest.MessageType = PosMessageType.Connect Then
			pdDevice = New PosDevice With {.ClientID = pmRequest.ClientID, .ClientName = pmRequest.Name, .ClientVersion = pmRequest.Version}
			Dim eOnline As New PosNotifyClientOnlineEventArgs With {.PosDevice = pdDevice}
			RaiseEvent PosNotifyClientOnline(Me, eOnline)
			If Not eOnline.RequestDenied AndAlso tTerminal.Device Is Nothing Then tTerminal.Device = pdDevice
			eArgs = eOnline
		ElseIf pdDevice Is Nothing Then
			pmReply.Denied = True
		Else
			Select Case pmRequest.MessageType
				Case PosMessageType.Disconnect
					tTerminal.Device = Nothing
					Dim e As New PosNotifyClientOfflineEventArgs With {.PosDevice = pdDevice}
					RaiseEvent PosNotifyClientOffline(Me, e)
					eArgs = e
				Case PosMessageType.RequestOperatorLogOn
					Dim e As New PosRequestOperatorLogOnEventArgs With {.PosDevice = pdDevice, .OperatorCode = pmRequest.OperatorCode.Value}
					RaiseEvent PosRequestOperatorLogOn(Me, e)
					pmReply.SaleID = e.SaleID
					eArgs = e
				Case PosMessageType.NotifyOperatorLoggedOff
					Dim e As New PosNotifyOperatorLoggedOffEventArgs With {.PosDevice = pdDevice, .OperatorCode = pmRequest.OperatorCode.Value}
					RaiseEvent PosNotifyOperatorLoggedOff(Me, e)
					eArgs = e
				Case PosMessageType.NotifyOperatorUpdated
					Dim e As New PosNotifyOperatorUpdatedEventArgs With {.PosDevice = pdDevice, .OperatorCode = pmRequest.OperatorCode, .SaleID = pmRequest.SaleID, .Total = pmRequest.Total, .InTender = pmRequest.InTender}
					RaiseEvent PosNotifyOperatorUpdated(Me, e)
					eArgs = e
				Case PosMessageType.RequestOperatorStatuses
					Dim e As New PosRequestOperatorStatusesEventArgs With {.PosDevice = pdDevice}
					RaiseEvent PosRequestOperatorStatuses(Me, e)
					pmReply.OperatorStatuses = If(e.OperatorStatuses, New List(Of OperatorStatus))
					eArgs = e
				Case PosMessageType.RequestSaleOwnership
					Dim e As New PosRequestSaleOwnershipEventArgs With {.PosDevice = pdDevice, .SaleID = pmRequest.SaleID.Value}
					RaiseEvent PosRequestSaleOwnership(Me, e)
					eArgs = e
				Case PosMessageType.NotifySaleCreated
					Dim e As New PosNotifySaleCreatedEventArgs With {.PosDevice = pdDevice, .SaleID = pmRequest.SaleID.Value}
					RaiseEvent PosNotifySaleCreated(Me, e)
					eArgs = e
				Case PosMessageType.NotifySaleUnloaded
					Dim e As New PosNotifySaleUnloadedEventArgs With {.PosDevice = pdDevice, .SaleID = pmRequest.SaleID.Value}
					RaiseEvent PosNotifySaleUnloaded(Me, e)
					eArgs = e
				Case PosMessageType.NotifySaleInTender
					Dim e As New PosNotifySaleInTenderEventArgs With {.PosDevice = pdDevice, .SaleID = pmRequest.SaleID.Value, .TenderState = pmRequest.InTender.Value}
					RaiseEvent PosNotifySaleInTender(Me, e)
					eArgs = e
				Case PosMessageType.NotifySaleCompleted
					Dim e As New PosNotifySaleCompletedEventArgs With {.PosDevice = pdDevice, .SaleID = pmRequest.SaleID.Value}
					RaiseEvent PosNotifySaleCompleted(Me, e)
					eArgs = e
				Case PosMessageType.NotifySaleDeleted
					Dim e As New PosNotifySaleDeletedEventArgs With {.PosDevice = pdDevice, .SaleID = pmRequest.SaleID.Value}
					RaiseEvent PosNotifySaleDeleted(Me, e)
					eArgs = e
			End Select
		End If

		If eArgs IsNot Nothing Then pmReply.Denied = eArgs.RequestDenied
		tTerminal.Connection.Reply(pmRequest, pmReply)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		m_blnDisposed = True
		m_tlListener.Stop()
		SyncLock m_lstTerminals
			For Each tTerminal As Terminal In m_lstTerminals
				tTerminal.Connection.Close()
			Next
		End SyncLock
	End Sub
End Class
