' Stand-in for the maker's terminal-sync library (Valtatia.PosSync): one message of the protocol
' between terminals and the sync server, and the connection that carries them.

Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Friend Enum PosMessageType As Byte
	Reply
	Connect
	Disconnect
	RequestOperatorLogOn
	NotifyOperatorLoggedOff
	NotifyOperatorUpdated
	RequestOperatorStatuses
	RequestSaleOwnership
	NotifySaleCreated
	NotifySaleUnloaded
	NotifySaleInTender
	NotifySaleCompleted
	NotifySaleDeleted
	ServerRequestUnloadSale
	ServerRequestLogOutOperator
	ServerBroadcastOperatorUpdated
End Enum

''' <summary>
''' Every message carries the same fields; each type fills those it needs. A reply has the
''' RequestID of the message it answers.
''' </summary>
Friend Class PosMessage
	Public MessageType As PosMessageType
	Public RequestID As Integer
	Public ClientID As Guid
	Public Name As String
	Public Version As Version
	Public OperatorCode As Integer?
	Public SaleID As Long?
	Public Total As Decimal?
	Public InTender As Boolean?
	Public Denied As Boolean
	Public OperatorStatuses As List(Of OperatorStatus)

	Public Sub New(ByVal pmtType As PosMessageType)
		MessageType = pmtType
	End Sub

	Public Function ToBytes() As Byte()
		Using msStream As New MemoryStream()
			Dim bwWriter As New BinaryWriter(msStream)
			bwWriter.Write(CByte(MessageType))
			bwWriter.Write(RequestID)
			bwWriter.Write(ClientID.ToByteArray())
			WriteString(bwWriter, Name)
			WriteString(bwWriter, If(Version Is Nothing, Nothing, Version.ToString()))
			WriteStatus(bwWriter, New OperatorStatus(OperatorCode.GetValueOrDefault(), Nothing, SaleID, Total, InTender))
			bwWriter.Write(OperatorCode.HasValue)
			bwWriter.Write(Denied)
			bwWriter.Write(If(OperatorStatuses Is Nothing, -1, OperatorStatuses.Count))
			If OperatorStatuses IsNot Nothing Then
				For Each osStatus As OperatorStatus In OperatorStatuses
					WriteStatus(bwWriter, osStatus)
				Next
			End If
			bwWriter.Flush()
			Return msStream.ToArray()
		End Using
	End Function

	Public Shared Function FromBytes(ByVal abytData() As Byte) As PosMessage
		Using brReader As New BinaryReader(New MemoryStream(abytData))
			Dim pmMessage As New PosMessage(CType(brReader.ReadByte(), PosMessageType))
			pmMessage.RequestID = brReader.ReadInt32()
			pmMessage.ClientID = New Guid(brReader.ReadBytes(16))
			pmMessage.Name = ReadString(brReader)
			Dim strVersion As String = ReadString(brReader)
			If strVersion IsNot Nothing Then pmMessage.Version = New Version(strVersion)
			Dim osFields As OperatorStatus = ReadStatus(brReader)
			If brReader.ReadBoolean() Then pmMessage.OperatorCode = osFields.OperatorCode
			pmMessage.SaleID = osFields.SaleID
			pmMessage.Total = osFields.Total
			pmMessage.InTender = osFields.InTender
			pmMessage.Denied = brReader.ReadBoolean()
			Dim intCount As Integer = brReader.ReadInt32()
			If intCount >= 0 Then
				pmMessage.OperatorStatuses = New List(Of OperatorStatus)
				For intIndex As Integer = 1 To intCount
					pmMessage.OperatorStatuses.Add(ReadStatus(brReader))
				Next
			End If
			Return pmMessage
		End Using
	End Function

	Private Shared Sub WriteString(ByVal bwWriter As BinaryWriter, ByVal strValue As String)
		bwWriter.Write(strValue IsNot Nothing)
		If strValue IsNot Nothing Then bwWriter.Write(strValue)
	End Sub

	Private Shared Function ReadString(ByVal brReader As BinaryReader) As String
		Return If(brReader.ReadBoolean(), brReader.ReadString(), Nothing)
	End Function

	Private Shared Sub WriteStatus(ByVal bwWriter As BinaryWriter, ByVal osStatus As OperatorStatus)
		bwWriter.Write(osStatus.OperatorCode)
		WriteString(bwWriter, osStatus.TerminalName)
		bwWriter.Write(osStatus.SaleID.HasValue)
		bwWriter.Write(osStatus.SaleID.GetValueOrDefault())
		bwWriter.Write(osStatus.Total.HasValue)
		bwWriter.Write(osStatus.Total.GetValueOrDefault())
		bwWriter.Write(osStatus.InTender.HasValue)
		bwWriter.Write(osStatus.InTender.GetValueOrDefault())
	End Sub

	Private Shared Function ReadStatus(ByVal brReader As BinaryReader) As OperatorStatus
		Dim osStatus As New OperatorStatus(brReader.ReadInt32())
		osStatus.TerminalName = ReadString(brReader)
		If brReader.ReadBoolean() Then osStatus.SaleID = brReader.ReadInt64() Else brReader.ReadInt64()
		If brReader.ReadBoolean() Then osStatus.Total = brReader.ReadDecimal() Else brReader.ReadDecimal()
		If brReader.ReadBoolean() Then osStatus.InTender = brReader.ReadBoolean() Else brReader.ReadBoolean()
		Return osStatus
	End Function
End Class

''' <summary>
''' One TCP connection: a reading thread, length-prefixed messages, and requests that wait for
''' their reply. A message that asks for a reply goes to the handler on a pool thread, so a handler
''' that waits never holds up the replies this connection reads; one that asks for none (a
''' broadcast) is handled on the reading thread, in the order it came.
''' </summary>
Friend Class PosConnection
	Private ReadOnly m_tcClient As TcpClient
	Private ReadOnly m_nsStream As NetworkStream
	Private ReadOnly m_objWriteLock As New Object
	Private ReadOnly m_dctPending As New Dictionary(Of Integer, PosMessage)
	Private m_intNextRequestID As Integer
	Private m_blnClosed As Boolean

	''' <summary>
	''' Called with each message that is not a reply.
	''' </summary>
	Public Handler As Action(Of PosMessage)

	''' <summary>
	''' Called once when the connection ends, whoever ended it.
	''' </summary>
	Public Closed As Action

	Public Sub New(ByVal tcClient As TcpClient)
		m_tcClient = tcClient
		m_tcClient.NoDelay = True
		m_nsStream = tcClient.GetStream()
	End Sub

	Public Sub Start()
		Dim thrReader As New Thread(AddressOf ReadLoop) With {.IsBackground = True, .Name = "PosSync reader"}
		thrReader.Start()
	End Sub

	Public Sub Send(ByVal pmMessage As PosMessage)
		Dim abytData() As Byte = pmMessage.ToBytes()
		SyncLock m_objWriteLock
			m_nsStream.Write(BitConverter.GetBytes(abytData.Length), 0, 4)
			m_nsStream.Write(abytData, 0, abytData.Length)
		End SyncLock
	End Sub

	''' <summary>
	''' Sends the message and waits for its reply. Returns Nothing when no reply comes within the
	''' timeout or the connection ends first.
	''' </summary>
	Public Function Request(ByVal pmMessage As PosMessage, ByVal intTimeoutMilliseconds As Integer) As PosMessage
		SyncLock m_dctPending
			If m_blnClosed Then Return Nothing
			m_intNextRequestID += 1
			pmMessage.RequestID = m_intNextRequestID
			m_dctPending.Add(pmMessage.RequestID, Nothing)
		End SyncLock
		Try
			Send(pmMessage)
			Dim dtEnd As DateTime = DateTime.UtcNow.AddMilliseconds(intTimeoutMilliseconds)
			SyncLock m_dctPending
				Do While m_dctPending(pmMessage.RequestID) Is Nothing AndAlso Not m_blnClosed
					Dim intLeft As Integer = CInt((dtEnd - DateTime.UtcNow).TotalMilliseconds)
					If intLeft <= 0 Then Exit Do
					Monitor.Wait(m_dctPending, intLeft)
				Loop
				Return m_dctPending(pmMessage.RequestID)
			End SyncLock
		Catch
			Return Nothing
		Finally
			SyncLock m_dctPending
				m_dctPending.Remove(pmMessage.RequestID)
			End SyncLock
		End Try
	End Function

	''' <summary>
	''' Answers a message with a reply carrying the given fields.
	''' </summary>
	Public Sub Reply(ByVal pmRequest As PosMessage, ByVal pmReply As PosMessage)
		pmReply.RequestID = pmRequest.RequestID
		Try
			Send(pmReply)
		Catch
		End Try
	End Sub

	''' <summary>
	''' Closes the socket without a goodbye.
	''' </summary>
	Public Sub Close()
		Try
			m_tcClient.Client.Close()
		Catch
		End Try
		m_tcClient.Close()
	End Sub

	Private Sub Dispatch(ByVal pmMessage As PosMessage)
		Try
			Handler(pmMessage)
		Catch
		End Try
	End Sub

	Private Sub ReadLoop()
		Try
			Using brReader As New BinaryReader(m_nsStream)
				Do
					Dim pmMessage As PosMessage = PosMessage.FromBytes(brReader.ReadBytes(brReader.ReadInt32()))
					If pmMessage.MessageType = PosMessageType.Reply Then
						SyncLock m_dctPending
							If m_dctPending.ContainsKey(pmMessage.RequestID) Then m_dctPending(pmMessage.RequestID) = pmMessage
							Monitor.PulseAll(m_dctPending)
						End SyncLock
					ElseIf pmMessage.RequestID = 0 Then
						Dispatch(pmMessage)
					Else
						ThreadPool.QueueUserWorkItem(Sub() Dispatch(pmMessage))
					End If
				Loop
			End Using
		Catch
		End Try
		SyncLock m_dctPending
			m_blnClosed = True
			Monitor.PulseAll(m_dctPending)
		End SyncLock
		Close()
		Try
			If Closed IsNot Nothing Then Closed()
		Catch
		End Try
	End Sub
End Class
