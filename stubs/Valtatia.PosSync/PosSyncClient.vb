' Stand-in for the maker's terminal-sync library (Valtatia.PosSync): the terminal end. Every call
' waits for the server's answer; requests return it, and Connect and the notifications throw when
' the server refuses.

Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Opens a TCP connection to the sync server as soon as it is built and starts its reading thread.
''' Each call sends one message and waits through Ask for up to 30 seconds, throwing an IOException
''' when no reply comes. Most calls also throw when the server refuses. RequestOperatorLogOn and
''' RequestSaleOwnership instead return the refusal as their result. The server's unload and log-out
''' requests raise events, and each handler's RequestDenied is sent back as the reply. Broadcasts
''' only raise ServerBroadcastUserUpdated.
''' </summary>
Public Class PosSyncClient
	Implements IDisposable

	''' <summary>
	''' How long a call waits for the server's answer.
	''' </summary>
	Private Const REPLY_TIMEOUT As Integer = 30000

	Public Event ServerRequestLogOutOperator(ByVal sender As Object, ByVal e As ServerRequestLogOutOperatorEventArgs)
	Public Event ServerRequestUnloadSale(ByVal sender As Object, ByVal e As ServerRequestUnloadSaleEventArgs)
	Public Event ServerBroadcastUserUpdated(ByVal sender As Object, ByVal e As ServerBroadcastUserUpdatedEventArgs)

	Private ReadOnly m_pcConnection As PosConnection

	Public Sub New(ByVal strHost As String, ByVal intPort As Integer)
		m_pcConnection = New PosConnection(New TcpClient(strHost, intPort))
		m_pcConnection.Handler = AddressOf HandleMessage
		m_pcConnection.Start()
	End Sub

	''' <summary>
	''' The ClientID comes from the terminal name, so a terminal keeps its ID and a second terminal
	''' of the same name is refused while the first is online.
	''' </summary>
	Public Sub Connect(ByVal strClientName As String, ByVal vClientVersion As Version)
		Dim gClientID As Guid
		Using md5Hash As MD5 = MD5.Create()
			gClientID = New Guid(md5Hash.ComputeHash(Encoding.UTF8.GetBytes(strClientName)))
		End Using
		Ask(New PosMessage(PosMessageType.Connect) With {.ClientID = gClientID, .Name = strClientName, .Version = vClientVersion}, True)
	End Sub

	Public Sub Disconnect()
		Ask(New PosMessage(PosMessageType.Disconnect), True)
	End Sub

	Public Function RequestOperatorStatuses() As List(Of OperatorStatus)
		Return Ask(New PosMessage(PosMessageType.RequestOperatorStatuses), True).OperatorStatuses
	End Function

	Public Function RequestOperatorLogOn(ByVal intOperatorCode As Integer) As PosOperatorLogOnResult
		Dim pmReply As PosMessage = Ask(New PosMessage(PosMessageType.RequestOperatorLogOn) With {.OperatorCode = intOperatorCode}, False)
		Return New PosOperatorLogOnResult With {.Success = Not pmReply.Denied, .SaleID = pmReply.SaleID}
	End Function

	Public Sub NotifyOperatorLoggedOff(ByVal intOperatorCode As Integer)
		Ask(New PosMessage(PosMessageType.NotifyOperatorLoggedOff) With {.OperatorCode = intOperatorCode}, True)
	End Sub

	Public Sub NotifyOperatorUpdated(ByVal intOperatorCode As Integer, ByVal strTerminal As String, ByVal lngSaleID As Long?, ByVal decTotal As Decimal?, ByVal blnInTender As Boolean?)
		Ask(New PosMessage(PosMessageType.NotifyOperatorUpdated) With {.OperatorCode = intOperatorCode, .Name = strTerminal, .SaleID = lngSaleID, .Total = decTotal, .InTender = blnInTender}, True)
	End Sub

	Public Function RequestSaleOwnership(ByVal lngSaleID As Long) As Boolean
		Return Not Ask(New PosMessage(PosMessageType.RequestSaleOwnership) With {.SaleID = lngSaleID}, False).Denied
	End Function

	Public Sub NotifySaleCreated(ByVal lngSaleID As Long)
		Ask(New PosMessage(PosMessageType.NotifySaleCreated) With {.SaleID = lngSaleID}, True)
	End Sub

	Public Sub NotifySaleUnloaded(ByVal lngSaleID As Long)
		Ask(New PosMessage(PosMessageType.NotifySaleUnloaded) With {.SaleID = lngSaleID}, True)
	End Sub

	Public Sub NotifySaleInTender(ByVal lngSaleID As Long, ByVal blnTenderState As Boolean)
		Ask(New PosMessage(PosMessageType.NotifySaleInTender) With {.SaleID = lngSaleID, .InTender = blnTenderState}, True)
	End Sub

	Public Sub NotifySaleCompleted(ByVal lngSaleID As Long)
		Ask(New PosMessage(PosMessageType.NotifySaleCompleted) With {.SaleID = lngSaleID}, True)
	End Sub

	Public Sub NotifySaleDeleted(ByVal lngSaleID As Long)
		Ask(New PosMessage(PosMessageType.NotifySaleDeleted) With {.SaleID = lngSaleID}, True)
	End Sub

	''' <summary>
	''' Drops the connection without a goodbye, as a terminal that crashed or lost its network.
	''' </summary>
	Public Sub Debug_KillConnection()
		m_pcConnection.Close()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		m_pcConnection.Close()
	End Sub

	Private Function Ask(ByVal pmMessage As PosMessage, ByVal blnThrowWhenDenied As Boolean) As PosMessage
		Dim pmReply As PosMessage = m_pcConnection.Request(pmMessage, REPLY_TIMEOUT)
		If pmReply Is Nothing Then Throw New IO.IOException("The sync server did not answer " & pmMessage.MessageType.ToString() & ".")
		If blnThrowWhenDenied AndAlso pmReply.Denied Then Throw New InvalidOperationException("The sync server refused " & pmMessage.MessageType.ToString() & ".")
		Return pmReply
	End Function

	Private Sub HandleMessage(ByVal pmMessage As PosMessage)
		Select Case pmMessage.MessageType
			Case PosMessageType.ServerRequestUnloadSale
				Dim e As New ServerRequestUnloadSaleEventArgs With {.SaleID = pmMessage.SaleID.Value}
				RaiseEvent ServerRequestUnloadSale(Me, e)
				m_pcConnection.Reply(pmMessage, New PosMessage(PosMessageType.Reply) With {.Denied = e.RequestDenied})
			Case PosMessageType.ServerRequestLogOutOperator
				Dim e As New ServerRequestLogOutOperatorEventArgs With {.OperatorCode = pmMessage.OperatorCode.Value}
				RaiseEvent ServerRequestLogOutOperator(Me, e)
				m_pcConnection.Reply(pmMessage, New PosMessage(PosMessageType.Reply) With {.Denied = e.RequestDenied})
			Case PosMessageType.ServerBroadcastOperatorUpdated
				RaiseEvent ServerBroadcastUserUpdated(Me, New ServerBroadcastUserUpdatedEventArgs With {.OperatorCode = pmMessage.OperatorCode.Value, .Terminal = pmMessage.Name, .SaleID = pmMessage.SaleID, .Total = pmMessage.Total, .InTender = pmMessage.InTender})
		End Select
	End Sub
End Class
