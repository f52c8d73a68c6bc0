Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Wraps one accepted monitoring socket, and keeps a shared list of live connections that
''' broadcasts go to; a connection drops itself from that list when a write or read fails.
''' </summary>
Friend Class ClientConnection
    Private m_tcClient As TcpClient
    Private m_nsStream As NetworkStream

    ''' <summary>
    ''' Incoming bytes land here but are never examined; reads only run to notice when the client
    ''' disconnects.
    ''' </summary>
    Private m_abytReceiveBuffer(1023) As Byte
    ''' <summary>
    ''' Per-connection lock, separate from the shared list lock, so a slow write to one client does
    ''' not hold up the others.
    ''' </summary>
    Private m_objSyncRoot As Object = New Object()

    Private Shared ReadOnly ms_SyncRoot As Object = New Object()
    Private Shared ReadOnly ms_lstClients As List(Of ClientConnection) = New List(Of ClientConnection)()

    Public Shared Sub Send(abytPacket() As Byte)
        ' The list is copied under the lock so sending happens outside it, and clients can join or
        ' leave meanwhile without disturbing the loop.
        Dim lstClients As New List(Of ClientConnection)
        SyncLock ClientConnection.ms_SyncRoot
            lstClients.AddRange(ms_lstClients)
        End SyncLock
        ' Returns at once and sends on a pool thread, so callers never wait on the network; every
        ' client gets the same byte array.
        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    Parallel.ForEach(lstClients,
                    Sub(ccClient)
                        ' One failed client does not stop the others; SendPacket has already
                        ' closed and removed it.
                        Try
                            ccClient.SendPacket(abytPacket)
                        Catch
                        End Try
                    End Sub)
                Catch
                End Try
            End Sub)
    End Sub

    Public Shared Sub AddClient(ccClient As ClientConnection)
        SyncLock ClientConnection.ms_SyncRoot
            ' Adding a client that is already listed is ignored.
            If Not ms_lstClients.Contains(ccClient) Then
                ms_lstClients.Add(ccClient)
            End If
        End SyncLock
    End Sub

    Private Shared Sub RemoveClient(ccClient As ClientConnection)
        SyncLock ClientConnection.ms_SyncRoot
            If ms_lstClients.Contains(ccClient) Then
                ms_lstClients.Remove(ccClient)
            End If
        End SyncLock
    End Sub

    Public Shared Sub CloseAll()
        SyncLock ms_SyncRoot
            ' Iterates the live list under the lock; RemoveClient calls from other threads wait on
            ' that lock until the list is cleared.
            For Each ccClient As ClientConnection In ms_lstClients
                Try
                    ccClient.m_nsStream.Close()
                Catch
                End Try
                Try
                    ccClient.m_nsStream.Dispose()
                Catch
                End Try
                ccClient.m_tcClient = Nothing
            Next
            ms_lstClients.Clear()
        End SyncLock
    End Sub

    Friend Sub New(tcClient As TcpClient)
        m_tcClient = tcClient
        m_nsStream = m_tcClient.GetStream()
        ' Reading starts here, but the connection only receives broadcasts once the caller passes
        ' it to AddClient.
        m_nsStream.BeginRead(m_abytReceiveBuffer, 0, m_abytReceiveBuffer.Length, New AsyncCallback(AddressOf ReceiveCallback), Nothing)
    End Sub

    Public Sub SendPacket(abytPacket() As Byte)
        Try
            ' Frame is a 4-byte length prefix in BitConverter byte order plus the payload, so a
            ' 10-byte packet becomes a 14-byte array.
            Dim abytData(0 To 3 + abytPacket.Length) As Byte
            Array.Copy(BitConverter.GetBytes(abytPacket.Length), 0, abytData, 0, 4)
            Array.Copy(abytPacket, 0, abytData, 4, abytPacket.Length)
            ' Broadcasts run on separate pool threads: one frame is written whole before the next.
            SyncLock m_objSyncRoot
                m_nsStream.Write(abytData, 0, abytData.Length)
            End SyncLock
        Catch ex As Exception
            Try
                m_nsStream.Close()
            Catch
            End Try

            Try
                m_nsStream.Dispose()
            Catch
            End Try

            m_tcClient = Nothing
            RemoveClient(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Each completed read starts the next, keeping one read pending per connection until the
    ''' stream ends or fails.
    ''' </summary>
    Private Sub ReceiveCallback(ar As IAsyncResult)
        Try
            ' A read of zero bytes means the client has closed its side.
            If m_nsStream.EndRead(ar) = 0 Then Throw New IO.EndOfStreamException()
            m_nsStream.BeginRead(m_abytReceiveBuffer, 0, m_abytReceiveBuffer.Length, New AsyncCallback(AddressOf ReceiveCallback), Nothing)
        Catch ex As Exception
            Try
                m_nsStream.Close()
            Catch
            End Try

            Try
                m_nsStream.Dispose()
            Catch
            End Try

            m_tcClient = Nothing
            RemoveClient(Me)
        End Try
    End Sub


End Class
