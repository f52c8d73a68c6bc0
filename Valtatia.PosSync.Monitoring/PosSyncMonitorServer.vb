Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports Valtatia.Logging

''' <summary>
''' Accepts monitoring connections on a TCP port, gives each newcomer a full status snapshot, then
''' broadcasts every terminal, sale and operator event and every log entry to all connected monitors
''' as length-prefixed packets.
''' </summary>
Public Class PosSyncMonitorServer
    Implements ILogListener
    Implements IDisposable

    ''' <summary>
    ''' Raised on the accept callback's thread for each new connection; handlers fill the args,
    ''' which become the FullStatusUpdate packet.
    ''' </summary>
    Public Event RequestCurrentStatus(ByVal sender As Object, ByVal e As RequestCurrentStatusEventArgs)

    Private m_intListenPort As Integer
    Private m_tlListener As TcpListener

    ''' <summary>
    ''' Per-tag overrides set through LogLevelForTag; tags without an entry fall back to
    ''' MinLogLevel.
    ''' </summary>
    Private ReadOnly _tagLogLevels As New ConcurrentDictionary(Of String, LogLevel)

    Private m_blnDisposed As Boolean

    Public Property LogLevelForTag(ByVal tag As String) As LogLevel Implements ILogListener.LogLevelForTag
        Get
            Dim eTagLevel As LogLevel
            ' An unknown tag such as one never set returns MinLogLevel, currently Trace.
            If Not _tagLogLevels.TryGetValue(tag, eTagLevel) Then
                eTagLevel = MinLogLevel
            End If
            Return eTagLevel
        End Get
        Set(value As LogLevel)
            _tagLogLevels(tag) = value
        End Set
    End Property


    Public ReadOnly Property MinLogLevel() As LogLevel Implements ILogListener.MinLogLevel
        Get
            ' Normally, we have a configurable Global Level and Tag level.
            ' but at the moment, this will log everything
            Return LogLevel.Trace
        End Get
    End Property

    Public Sub New(intListenPort As Integer)
        m_intListenPort = intListenPort

        ' Listens on all local interfaces; Start throws if the port cannot be bound, so
        ' construction fails.
        m_tlListener = New TcpListener(IPAddress.Any, m_intListenPort)
        m_tlListener.Start()
        ' Starts the accept loop; ConnectionHandler re-arms it after each accepted or failed
        ' connection.
        m_tlListener.BeginAcceptTcpClient(New AsyncCallback(AddressOf ConnectionHandler), Nothing)

        ' From here on every log entry reaches WriteLog and is broadcast to monitors.
        Log.AddListener(Me)
    End Sub

    ''' <summary>
    ''' Each On method wraps its type and arguments, in order, in a Packet and broadcasts it without
    ''' waiting for delivery.
    ''' </summary>
    Public Sub OnClientOnline(gClientID As Guid, strTerminalName As String, vTerminalVersion As Version)
        Broadcast(New Packet(PacketTypeEnum.ClientOnline, gClientID, strTerminalName, vTerminalVersion))
    End Sub
    Public Sub OnClientOffline(gClientID As Guid)
        Broadcast(New Packet(PacketTypeEnum.ClientOffline, gClientID))
    End Sub
    Public Sub OnClientTimeout(gClientID As Guid)
        Broadcast(New Packet(PacketTypeEnum.ClientTimeout, gClientID))
    End Sub
    Public Sub OnOperatorChanged(gClientID As Guid, intOperatorCode As Integer?)
        Broadcast(New Packet(PacketTypeEnum.OperatorChanged, gClientID, intOperatorCode))
    End Sub
    Public Sub OnSaleCreated(gClientID As Guid, lngSaleID As Long)
        Broadcast(New Packet(PacketTypeEnum.SaleCreated, gClientID, lngSaleID))
    End Sub
    Public Sub OnSaleLoaded(gClientID As Guid, lngSaleID As Long)
        Broadcast(New Packet(PacketTypeEnum.SaleLoaded, gClientID, lngSaleID))
    End Sub
    Public Sub OnSaleCancelled(gClientID As Guid, lngSaleID As Long)
        Broadcast(New Packet(PacketTypeEnum.SaleCancelled, gClientID, lngSaleID))
    End Sub
    Public Sub OnSaleUnloaded(gClientID As Guid, lngSaleID As Long)
        Broadcast(New Packet(PacketTypeEnum.SaleUnloaded, gClientID, lngSaleID))
    End Sub
    Public Sub OnSaleUpdated(gClientID As Guid, lngSaleID As Long, decTotal As Decimal, blnInTender As Boolean)
        Broadcast(New Packet(PacketTypeEnum.SaleUpdated, gClientID, lngSaleID, decTotal, blnInTender))
    End Sub
    Public Sub OnSaleCompleted(gClientID As Guid, lngSaleID As Long)
        Broadcast(New Packet(PacketTypeEnum.SaleCompleted, gClientID, lngSaleID))
    End Sub
    Public Sub OnSaleEnterTenderMode(gClientID As Guid, lngSaleID As Long)
        Broadcast(New Packet(PacketTypeEnum.EnterTenderMode, gClientID, lngSaleID))
    End Sub
    Public Sub OnSaleLeaveTenderMode(gClientID As Guid, lngSaleID As Long)
        Broadcast(New Packet(PacketTypeEnum.LeaveTenderMode, gClientID, lngSaleID))
    End Sub
    Public Sub OnOperatorUpdated(intOperatorCode As Integer, strTerminalName As String, lngSaleID As Long?, decTotal As Decimal?, blnInTender As Boolean?)
        ' Unlike the other events this is keyed by operator code, with nullable sale fields for an
        ' operator who has no sale open.
        Broadcast(New Packet(PacketTypeEnum.OperatorUpdated, intOperatorCode, strTerminalName, lngSaleID, decTotal, blnInTender))
    End Sub
    Public Sub WriteLog(leEntry As LogEntry) Implements ILogListener.WriteLog
        ' Only the entry's level and text are sent.
        Broadcast(New Packet(PacketTypeEnum.Log, leEntry.Level, leEntry.Text))
    End Sub

    Private Sub ConnectionHandler(ar As IAsyncResult)
        Dim tcClient As TcpClient = Nothing
        Dim ccClient As ClientConnection
        Try
            ' Throws once the listener is stopped, leaving tcClient as Nothing so nothing is set
            ' up.
            tcClient = m_tlListener.EndAcceptTcpClient(ar)
        Catch ex As Exception
        End Try
        If tcClient IsNot Nothing Then
            ' A connection that fails to start is dropped silently so accepting continues.
            Try
                ccClient = New ClientConnection(tcClient)
                HandleNewClient(ccClient)
            Catch
            End Try
        End If
        Try
            ' Re-arms only while not disposed, which ends the loop after Dispose.
            If Not m_blnDisposed Then
                m_tlListener.BeginAcceptTcpClient(New AsyncCallback(AddressOf ConnectionHandler), Nothing)
            End If
        Catch
        End Try
    End Sub

    Private Sub HandleNewClient(ccClient As ClientConnection)
        Dim rcsea As New RequestCurrentStatusEventArgs()
        Try
            ' With no handler attached, the args keep their default lists.
            RaiseEvent RequestCurrentStatus(Me, rcsea)
            ' The snapshot is sent before the client joins the broadcast list, so it is the first
            ' frame that client receives.
            Dim bytFullStatusUpdate() As Byte = New Packet(PacketTypeEnum.FullStatusUpdate, rcsea.TerminalStatuses, rcsea.OperatorStatuses).Compile()
            ccClient.SendPacket(bytFullStatusUpdate)
        Catch
        End Try
        ' The client is listed even if building or sending the snapshot threw.
        ClientConnection.AddClient(ccClient)
    End Sub

    Private Sub Broadcast(pPacket As Packet)
        ' The packet is compiled once and the same bytes go to every client.
        ClientConnection.Send(pPacket.Compile())
    End Sub
#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not m_blnDisposed Then
            ' Set before tearing down so an accept callback completing during Stop does not
            ' re-arm, and repeat calls do nothing.
            m_blnDisposed = True
            If disposing Then
                ' Unregistered first, so log entries written during shutdown are no longer
                ' broadcast.
                Log.RemoveListener(Me)

                If (m_tlListener IsNot Nothing) Then
                    ' Stopping completes the pending accept, whose EndAcceptTcpClient then throws
                    ' inside ConnectionHandler.
                    m_tlListener.Stop()
                    m_tlListener = Nothing
                End If

                ' Closes every connected monitor and empties the shared list.
                ClientConnection.CloseAll()
            End If
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region

End Class
