Option Strict On
Option Explicit On
Imports System.IO

''' <summary>
''' First-in first-out byte store shared between threads. Every member locks on the instance itself,
''' so any outside code that locks this object waits on the same lock.
''' </summary>
Friend Class ByteBuffer

    'Buffer management
    Private Const BUFFER_GROW_SIZE As Integer = 32
    ''' <summary>
    ''' Capacity is usually larger than the content. Only the first m_intBufferLevel bytes hold
    ''' data, and they always start at index 0.
    ''' </summary>
    Private m_abytBuffer() As Byte
    Private m_intBufferLevel As Integer

#Region " Constructor / Destructor "
    '
    ' Summary:
    '   Initializes a new instance of ByteBuffer.
    '
    Public Sub New()

        'Create the buffer array
        ReDim m_abytBuffer(BUFFER_GROW_SIZE - 1)
    End Sub
#End Region

#Region " Public properties "
    '
    ' Summary:
    '   Gets the size of the ByteBuffer.
    '
    Public ReadOnly Property BufferLevel() As Integer
        Get

            'Return the buffer level
            SyncLock Me : Return m_intBufferLevel : End SyncLock
        End Get
    End Property
#End Region

#Region " Public methods "

    '
    ' Summary:
    '   Fills the ByteBuffer with the incoming byte array
    '
    ' Parameters:
    '   abytData:
    '       Byte buffer to fill copy from
    '
    Public Sub Fill(ByVal abytData() As Byte)

        'Get an exclusive lock
        SyncLock Me

            'Buffer management
            If ((m_abytBuffer.Length) < (m_intBufferLevel + abytData.Length)) Then
                ' Grows only when the new bytes would not fit. ReDim takes an upper bound, so the
                ' new length is level + incoming + 33. With 30 bytes held, a capacity of 32 and 10
                ' incoming, the array becomes 73 long.
                ReDim Preserve m_abytBuffer(m_intBufferLevel + abytData.Length + BUFFER_GROW_SIZE)
            End If

            'Fill the passed byte buffer with our data
            Array.Copy(abytData, 0, m_abytBuffer, m_intBufferLevel, abytData.Length)
            ' The level moves only after the copy succeeds, so a failing copy adds no bytes.
            m_intBufferLevel += abytData.Length
        End SyncLock
    End Sub

    '
    ' Summary:
    '   Fills the ByteBuffer with the incoming byte array given the Offset and Length
    '
    ' Parameters:
    '   abytData:
    '       Byte buffer to fill copy from
    '   intOffset:
    '       Offset of the buffer to start at
    '   intLength:
    '       Number of bytes to copy
    '
    Public Sub Fill(ByVal abytData() As Byte, ByVal intOffset As Integer, ByVal intLength As Integer)

        'Get an exclusive lock
        SyncLock Me

            'Buffer management
            If ((m_abytBuffer.Length) < (m_intBufferLevel + intLength)) Then
                ' Array.Copy throws when intOffset and intLength fall outside abytData. The array
                ' may have grown by then, but no bytes are added.
                ReDim Preserve m_abytBuffer(m_intBufferLevel + intLength + BUFFER_GROW_SIZE)
            End If

            'Fill the passed byte buffer with our data
            Array.Copy(abytData, intOffset, m_abytBuffer, m_intBufferLevel, intLength)
            m_intBufferLevel += intLength
        End SyncLock
    End Sub

    '
    ' Summary:
    '   Drains the requested number of bytes from the ByteBuffer.
    '   Throws if the number of bytes requested is higher than
    '   the ByteBuffer size.
    '
    ' Parameters:
    '   intLength:
    '       Number of bytes to drain.
    '
    Public Function ReadBytes(ByVal intLength As Integer) As Byte()

        'Create a new buffer-sized output buffer
        Dim abytOutput(intLength - 1) As Byte

        'Attempt to fill our output buffer with intLength bytes
        SyncLock Me

            'Check if we have the enough data
            If (intLength > m_intBufferLevel) Then
                ' The lock is released as the exception leaves, and nothing has been removed. A
                ' length of zero returns an empty array and changes nothing.
                Throw New IndexOutOfRangeException("Not enough bytes in buffer to fulfill drain request.")
            End If

            'Copy the required number of bytes to the output buffer
            Array.Copy(m_abytBuffer, abytOutput, intLength)

            'Move everything still in the buffer back to byte 0, from intLength on
            Array.Copy(m_abytBuffer, intLength, m_abytBuffer, 0, m_intBufferLevel - intLength)
            ' Shifting the rest to index 0 keeps the oldest byte first, and Array.Copy handles the
            ' overlap. With 10 bytes held and 4 read, bytes 4 to 9 become 0 to 5 and the level is
            ' 6.
            m_intBufferLevel -= intLength
        End SyncLock

        'Return the output array
        Return abytOutput
    End Function

    '
    ' Summary:
    '   Peeks into the requested number of bytes in the ByteBuffer.
    '   Throws if the number of bytes requested is higher than
    '   the ByteBuffer size.
    '
    ' Parameters:
    '   intLength:
    '       Number of bytes to peek.
    '
    Public Function PeekBytes(ByVal intLength As Integer) As Byte()

        'Create a new buffer-sized output buffer
        Dim abytOutput(intLength - 1) As Byte

        'Attempt to fill our output buffer with intLength bytes
        SyncLock Me

            'Check if we have the enough data
            If (intLength > m_intBufferLevel) Then
                ' Unlike ReadBytes, the level is left alone, so the same bytes come back until
                ' they are read or discarded.
                Throw New IndexOutOfRangeException("Not enough bytes in buffer to fulfill drain request.")
            End If

            'Copy the required number of bytes to the output buffer
            Array.Copy(m_abytBuffer, abytOutput, intLength)
        End SyncLock

        'Return the output array
        Return abytOutput
    End Function

    '
    ' Summary:
    '   Returns the value of the ByteBuffer as a MemoryStream
    '
    ' Returns:
    '   MemoryStream() of the contents of the ByteBuffer
    '
    Public Function ToMemoryStream() As MemoryStream

        'Fill the temp array with our buffer
        SyncLock Me

            'Create a temp array
            Dim abytTemp(m_intBufferLevel - 1) As Byte
            ' The stream wraps a copy of only the held bytes, so its length equals BufferLevel and
            ' later fills or drains do not change it. An empty buffer gives an empty stream.
            Array.Copy(m_abytBuffer, abytTemp, m_intBufferLevel)

            'Create the memory stream
            Return New MemoryStream(abytTemp)
        End SyncLock
    End Function

    '
    ' Summary:
    '   Discards the requested number of bytes from the ByteBuffer.
    '   Throws if the number of bytes requested is higher than
    '   the ByteBuffer size.
    '
    ' Parameters:
    '   intLength:
    '       Number of bytes to discard.
    '
    Public Sub Discard(ByVal intLength As Integer)

        'Get an exclusive lock
        SyncLock Me

            'Check if we have the enough data
            If (intLength > m_intBufferLevel) Then
                Throw New IndexOutOfRangeException("Not enough bytes in buffer to fulfill drain request.")
            End If

            'Move everything still in the buffer back to byte 0, from intLength on
            Array.Copy(m_abytBuffer, intLength, m_abytBuffer, 0, m_intBufferLevel - intLength)
            ' This is the same shift as ReadBytes, without copying the removed bytes out.
            m_intBufferLevel -= intLength
        End SyncLock
    End Sub

#End Region

End Class
