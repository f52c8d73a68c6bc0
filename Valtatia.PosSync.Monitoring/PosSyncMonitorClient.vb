Imports System
Imports System.Net.Sockets

Public Class PosSyncMonitorClient
#Region " Private Members "
	Private m_strHost As String
	Private m_intPort As Integer

	Private m_tcClient As TcpClient
	Private m_nsStream As NetworkStream

	''' <summary>
	''' Each BeginRead fills this 1024-byte array from the start, and ReceiveCallback copies the
	''' bytes it got into its own ByteBuffer before the next read reuses the array.
	''' </summary>
	Private m_abytReceiveBuffer(1024 - 1) As Byte
#End Region

#Region " Public Events "
	''' <summary>
	''' Every event below is raised from ReceiveCallback, so handlers run on the thread that
	''' completes the asynchronous read, not on the thread that built the client.
	''' </summary>
	Public Event ClientOnline(ByVal sender As Object, ByVal e As ClientOnlineEventArgs)
	Public Event ClientOffline(ByVal sender As Object, ByVal e As ClientOfflineEventArgs)
	Public Event ClientTimeout(ByVal sender As Object, ByVal e As ClientTimeoutEventArgs)
	Public Event OperatorChanged(ByVal sender As Object, ByVal e As OperatorChangedEventArgs)
	Public Event SaleCreated(ByVal sender As Object, ByVal e As SaleCreatedEventArgs)
	Public Event SaleLoaded(ByVal sender As Object, ByVal e As SaleLoadedEventArgs)
	Public Event SaleCancelled(ByVal sender As Object, ByVal e As SaleCancelledEventArgs)
	Public Event SaleUnloaded(ByVal sender As Object, ByVal e As SaleUnloadedEventArgs)
	Public Event SaleUpdated(ByVal sender As Object, ByVal e As SaleUpdatedEventArgs)
	Public Event SaleCompleted(ByVal sender As Object, ByVal e As SaleCompletedEventArgs)
	Public Event EnterTenderMode(ByVal sender As Object, ByVal e As EnterTenderModeEventArgs)
	Public Event LeaveTenderMode(ByVal sender As Object, ByVal e As LeaveTenderModeEventArgs)
	Public Event OperatorUpdated(ByVal sender As Object, ByVal e As OperatorUpdatedEventArgs)
	Public Event FullStatusUpdate(ByVal sender As Object, ByVal e As FullStatusUpdateEventArgs)
	Public Event ConnectionLost(ByVal sender As Object, ByVal e As System.IO.ErrorEventArgs)
#End Region

	''' <summary>
	''' The constructor connects synchronously and then starts the first asynchronous read, so
	''' events can begin to arrive before the caller has attached handlers.
	''' </summary>
	Public Sub New(ByVal strHost As String, ByVal intPort As Integer)
		MyBase.New()

		m_strHost = strHost
		m_intPort = intPort

		Try
			m_tcClient = New TcpClient
			m_tcClient.Connect(m_strHost, m_intPort)

			m_nsStream = m_tcClient.GetStream()
			m_nsStream.BeginRead(m_abytReceiveBuffer, 0, m_abytReceiveBuffer.Length, AddressOf ReceiveCallback, Nothing)
		Catch
			' Cleanup errors are swallowed so that the original connect or read failure is the one
			' rethrown to the caller.
			Try
				If (Not (m_nsStream) Is Nothing) Then
					m_nsStream.Close()
					m_nsStream.Dispose()
				End If
				If (Not (m_tcClient) Is Nothing) Then m_tcClient.Close()
			Catch
			End Try

			m_nsStream = Nothing
			m_tcClient = Nothing

			Throw
		End Try
	End Sub

	''' <summary>
	''' The Static locals belong to this instance and outlast each call, so a packet split across
	''' several reads is rebuilt; only one read is ever outstanding, which keeps callbacks from
	''' touching them at the same time.
	''' </summary>
	Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
		Static s_intState As Integer = 0

		Static s_bbBuffer As New ByteBuffer

		Static s_intBytesPerPacket As Integer

		Try
			Dim intBytesReceived As Integer = m_nsStream.EndRead(ar)

			If (intBytesReceived = 0) Then
				Throw New System.IO.EndOfStreamException()
			End If

			s_bbBuffer.Fill(m_abytReceiveBuffer, 0, intBytesReceived)

			Dim pPacket As Packet
			Do
				pPacket = Nothing

				' Each message is a 4-byte length from BitConverter in machine byte order, then
				' that many body bytes. Example: the prefix says 10 and only 6 bytes have arrived;
				' state 0 takes 4, state 1 sees 2 and exits; the next read adds 8, so 10 bytes are
				' parsed.
				Select Case (s_intState)
					Case 0
						' State 0 = Reading Packet Size
						If (s_bbBuffer.BufferLevel < 4) Then
							Exit Do
						End If

						s_intBytesPerPacket = BitConverter.ToInt32(s_bbBuffer.ReadBytes(4), 0)

						' A negative length can never be satisfied, so the stream is treated as
						' corrupt and the connection is dropped.
						If (s_intBytesPerPacket < 0) Then
							Throw New System.IO.InvalidDataException()
						End If

						s_intState = 1

					Case 1
						' State 1 = Reading Packets
						If (s_bbBuffer.BufferLevel < s_intBytesPerPacket) Then
							Exit Do
						End If

						pPacket = Packet.Parse(s_bbBuffer.ReadBytes(s_intBytesPerPacket))

						s_intState = 0

				End Select

				If (Not (pPacket Is Nothing)) Then
					Try
						' A fault while handling one packet, whether from a missing field or a
						' handler, is ignored so the rest of the stream keeps being read.
						HandlePacket(pPacket)
					Catch
					End Try
				End If
			Loop

			' The next read starts only after every complete packet in the buffer has been
			' handled, which keeps to one read at a time.
			m_nsStream.BeginRead(m_abytReceiveBuffer, 0, m_abytReceiveBuffer.Length, AddressOf ReceiveCallback, Nothing)
		Catch ex As Exception
			Try
				If (Not (m_nsStream) Is Nothing) Then
					m_nsStream.Close()
					m_nsStream.Dispose()
				End If
			Catch
			End Try

			m_nsStream = Nothing
			m_tcClient = Nothing

			' Reading has stopped for good: the server closed the connection or sent invalid data.
			RaiseEvent ConnectionLost(Me, New System.IO.ErrorEventArgs(ex))
		End Try
	End Sub

	''' <summary>
	''' Packet types without a case are ignored. A .Value on an absent field throws, and
	''' ReceiveCallback discards that exception.
	''' </summary>
	Private Sub HandlePacket(ByVal pPacket As Packet)
		Select Case (pPacket.PacketType)
			Case PacketTypeEnum.ClientOnline
				RaiseEvent ClientOnline(Me, New ClientOnlineEventArgs(pPacket.ClientID, pPacket.TerminalName, pPacket.TerminalVersion))

			Case PacketTypeEnum.ClientOffline
				RaiseEvent ClientOffline(Me, New ClientOfflineEventArgs(pPacket.ClientID))

			Case PacketTypeEnum.ClientTimeout
				RaiseEvent ClientTimeout(Me, New ClientTimeoutEventArgs(pPacket.ClientID))

			Case PacketTypeEnum.OperatorChanged
				RaiseEvent OperatorChanged(Me, New OperatorChangedEventArgs(pPacket.ClientID, pPacket.OperatorCode))

			Case PacketTypeEnum.SaleCreated
				RaiseEvent SaleCreated(Me, New SaleCreatedEventArgs(pPacket.ClientID, pPacket.SaleID.Value))

			Case PacketTypeEnum.SaleLoaded
				RaiseEvent SaleLoaded(Me, New SaleLoadedEventArgs(pPacket.ClientID, pPacket.SaleID.Value))

			Case PacketTypeEnum.SaleCancelled
				RaiseEvent SaleCancelled(Me, New SaleCancelledEventArgs(pPacket.ClientID, pPacket.SaleID.Value))

			Case PacketTypeEnum.SaleUnloaded
				RaiseEvent SaleUnloaded(Me, New SaleUnloadedEventArgs(pPacket.ClientID, pPacket.SaleID.Value))

			Case PacketTypeEnum.SaleUpdated
				RaiseEvent SaleUpdated(Me, New SaleUpdatedEventArgs(pPacket.ClientID, pPacket.SaleID.Value, pPacket.Total.Value))

			Case PacketTypeEnum.SaleCompleted
				RaiseEvent SaleCompleted(Me, New SaleCompletedEventArgs(pPacket.ClientID, pPacket.SaleID.Value))

			Case PacketTypeEnum.EnterTenderMode
				RaiseEvent EnterTenderMode(Me, New EnterTenderModeEventArgs(pPacket.ClientID, pPacket.SaleID.Value))

			Case PacketTypeEnum.LeaveTenderMode
				RaiseEvent LeaveTenderMode(Me, New LeaveTenderModeEventArgs(pPacket.ClientID, pPacket.SaleID.Value))

			Case PacketTypeEnum.OperatorUpdated
				RaiseEvent OperatorUpdated(Me, New OperatorUpdatedEventArgs(pPacket.OperatorCode.Value, pPacket.TerminalName, pPacket.SaleID, pPacket.Total, pPacket.InTender))

			' Log packets raise no event; they go straight into local logging.
			Case PacketTypeEnum.Log
				RecordLog(pPacket.LogLevel, pPacket.LogText)

			Case PacketTypeEnum.FullStatusUpdate
				RaiseEvent FullStatusUpdate(Me, New FullStatusUpdateEventArgs(pPacket.TerminalStatuses, pPacket.OperatorStatuses))
		End Select
	End Sub

	''' <summary>
	''' A level not matched here is dropped and nothing is logged.
	''' </summary>
	Private Sub RecordLog(ByVal llLogLevel As Logging.LogLevel, ByVal strLogText As String)
		Select Case (llLogLevel)
			Case Logging.LogLevel.Debug
				Logging.Log.LogDebug(strLogText)

			Case Logging.LogLevel.Info
				Logging.Log.LogInfo(strLogText)

			Case Logging.LogLevel.Warning
				Logging.Log.LogWarning(strLogText)

			Case Logging.LogLevel.Error
				Logging.Log.LogError(strLogText)

			Case Logging.LogLevel.Fatal
				Logging.Log.LogFatal(strLogText)
		End Select
	End Sub
End Class
