' Reads and writes numbers, GUIDs, decimals, versions, strings and byte arrays as raw bytes on a
' wrapped Stream. Every public reader goes through ReadBytes and every writer through WriteBytes.
' Numbers go through BitConverter, so their byte order is the host's
' (BitConverter.IsLittleEndian), and both ends must match. Nothing is tagged or framed: a reader
' must call the Read methods in exactly the order the writer called the matching Write methods.
' Variable-size values carry a length prefix, 2 bytes for strings and 4 for byte arrays.
Imports System.IO
Imports System.Text

Public Class NetworkStreamBinary

    ''' <summary>
    ''' The class never opens or disposes this stream, and each read or write moves its position.
    ''' </summary>
    Private m_sStream As Stream

#Region "  Constructors  "

    Public Sub New(sStream As Stream)
        m_sStream = sStream
    End Sub

#End Region

#Region "  Methods  "

    Public Function ReadByte() As Byte
        Dim abytData() As Byte = ReadBytes(1)
        Return abytData(0)
    End Function

    Public Sub WriteByte(bytData As Byte)
        WriteBytes(New Byte() {bytData})
    End Sub

    Public Function ReadBoolean() As Boolean
        Dim abytData() As Byte = ReadBytes(1)
        ' Any non-zero byte counts as True, so a peer that writes 1 instead of the 255 that
        ' WriteBoolean uses still decodes correctly.
        Return (abytData(0) <> 0)
    End Function

    Public Sub WriteBoolean(blnData As Boolean)
        WriteBytes(New Byte() {CByte(If(blnData, 255, 0))})
    End Sub

    Public Function ReadShort() As Int16
        Dim abytData() As Byte = ReadBytes(2)
        Return BitConverter.ToInt16(abytData, 0)
    End Function

    Public Sub WriteShort(shtData As Int16)
        WriteBytes(BitConverter.GetBytes(shtData))
    End Sub

    Public Function ReadUShort() As UInt16
        Dim abytData() As Byte = ReadBytes(2)
        Return BitConverter.ToUInt16(abytData, 0)
    End Function

    Public Sub WriteUShort(shtData As UInt16)
        WriteBytes(BitConverter.GetBytes(shtData))
    End Sub

    Public Function ReadInteger() As Int32
        Dim abytData() As Byte = ReadBytes(4)
        Return BitConverter.ToInt32(abytData, 0)
    End Function

    Public Sub WriteInteger(intData As Int32)
        WriteBytes(BitConverter.GetBytes(intData))
    End Sub

    Public Function ReadUInteger() As UInt32
        Dim abytData() As Byte = ReadBytes(4)
        Return BitConverter.ToUInt32(abytData, 0)
    End Function

    Public Sub WriteUInteger(intData As UInt32)
        WriteBytes(BitConverter.GetBytes(intData))
    End Sub

    Public Function ReadLong() As Int64
        Dim abytData() As Byte = ReadBytes(8)
        Return BitConverter.ToInt64(abytData, 0)
    End Function

    Public Sub WriteLong(lngData As Int64)
        WriteBytes(BitConverter.GetBytes(lngData))
    End Sub

    Public Function ReadULong() As UInt64
        Dim abytData() As Byte = ReadBytes(8)
        Return BitConverter.ToUInt64(abytData, 0)
    End Function

    Public Sub WriteULong(lngData As UInt64)
        WriteBytes(BitConverter.GetBytes(lngData))
    End Sub

    Public Function ReadSingle() As Single
        Dim abytData() As Byte = ReadBytes(4)
        Return BitConverter.ToSingle(abytData, 0)
    End Function

    Public Sub WriteSingle(sngData As Single)
        WriteBytes(BitConverter.GetBytes(sngData))
    End Sub

    Public Function ReadDouble() As Double
        Dim abytData() As Byte = ReadBytes(8)
        Return BitConverter.ToDouble(abytData, 0)
    End Function

    Public Sub WriteDouble(dblData As Double)
        WriteBytes(BitConverter.GetBytes(dblData))
    End Sub

    Public Function ReadGuid() As System.Guid
        Dim abytData() As Byte = ReadBytes(16)
        Return New System.Guid(abytData)
    End Function

    Public Sub WriteGuid(gData As System.Guid)
        WriteBytes(gData.ToByteArray())
    End Sub

    Public Function ReadDecimal() As [Decimal]
        ' In order, the four ints are the low, middle and high 32 bits of the 96-bit integer, then
        ' the flags word holding scale and sign, as Decimal.GetBits returns them. The Decimal
        ' constructor rejects a flags word with unused bits set.
        Dim aintData(3) As Int32

        aintData(0) = BitConverter.ToInt32(ReadBytes(4), 0)
        aintData(1) = BitConverter.ToInt32(ReadBytes(4), 0)
        aintData(2) = BitConverter.ToInt32(ReadBytes(4), 0)
        aintData(3) = BitConverter.ToInt32(ReadBytes(4), 0)

        Return New [Decimal](aintData)
    End Function

    Public Sub WriteDecimal(decData As [Decimal])
        ' Writes 16 bytes in all. For 1.5, GetBits gives {15, 0, 0, 65536}: scale 1 sits in bits
        ' 16 to 23 of the last int.
        Dim aintData() As Int32 = [Decimal].GetBits(decData)

        WriteBytes(BitConverter.GetBytes(aintData(0)))
        WriteBytes(BitConverter.GetBytes(aintData(1)))
        WriteBytes(BitConverter.GetBytes(aintData(2)))
        WriteBytes(BitConverter.GetBytes(aintData(3)))
    End Sub

    Public Function ReadString() As String
        ' The prefix is read unsigned, so a body is at most 65535 bytes and the length here can
        ' never be negative.
        Dim intLength As Int32 = BitConverter.ToUInt16(ReadBytes(2), 0)
        Dim abytData() As Byte = ReadBytes(intLength)
        Return Encoding.UTF8.GetString(abytData)
    End Function

    Public Sub WriteString(strData As String)
        Dim abytData() As Byte = Encoding.UTF8.GetBytes(strData)
        ' The prefix counts UTF-8 bytes, not characters. "héllo" has 5 characters but 6 bytes, so
        ' the prefix 6 is written and then 6 body bytes. A body longer than 65535 bytes does not
        ' fit the UInt16 prefix.
        WriteBytes(BitConverter.GetBytes(CType(abytData.Length, UInt16)))
        WriteBytes(abytData)
    End Sub

    Public Function ReadVersion() As Version
        Dim intMajor As Int32 = BitConverter.ToInt32(ReadBytes(4), 0)
        Dim intMinor As Int32 = BitConverter.ToInt32(ReadBytes(4), 0)
        Dim intBuild As Int32 = BitConverter.ToInt32(ReadBytes(4), 0)
        Dim intRevision As Int32 = BitConverter.ToInt32(ReadBytes(4), 0)
        ' System.Version rejects negative parts, and an unset Build or Revision is -1, so only
        ' versions with all four parts set survive WriteVersion then ReadVersion.
        Return New Version(intMajor, intMinor, intBuild, intRevision)
    End Function

    Public Sub WriteVersion(vVersion As Version)
        WriteBytes(BitConverter.GetBytes(vVersion.Major))
        WriteBytes(BitConverter.GetBytes(vVersion.Minor))
        WriteBytes(BitConverter.GetBytes(vVersion.Build))
        WriteBytes(BitConverter.GetBytes(vVersion.Revision))
    End Sub

    Public Function ReadByteArray() As Byte()
        Dim intLength As Int32 = BitConverter.ToInt32(ReadBytes(4), 0)
        Return ReadBytes(intLength)
    End Function

    Public Sub WriteByteArray(abytData() As Byte)
        WriteBytes(BitConverter.GetBytes(abytData.Length))
        WriteBytes(abytData)
    End Sub

#End Region

#Region "  Private Methods  "

    Private Function ReadBytes(intLength As Int32) As Byte()
        If intLength < 0 Then Throw New InvalidDataException()

        ' On a seekable stream the bytes left are known, so a prefix claiming more than remains
        ' fails before abytData of that size is allocated.
        If m_sStream.CanSeek Then
            If intLength > m_sStream.Length - m_sStream.Position Then Throw New EndOfStreamException()
        Else
            ' When the remaining length is unknown, bytes are gathered in chunks of at most 81920.
            ' Memory then grows only with the bytes that actually arrive, not with the claimed
            ' length.
            Using msBuffer As New MemoryStream()
                ' For intLength 0 the chunk is empty and the loop exits at once, returning an
                ' empty array.
                Dim abytChunk(Math.Min(intLength, 81920) - 1) As Byte

                Do Until msBuffer.Length >= intLength
                    ' Each read asks only for the bytes still missing, so nothing past this field
                    ' is consumed. For example, intLength 100000 reads up to 81920 bytes, then up
                    ' to 18080.
                    Dim intRead As Integer = m_sStream.Read(abytChunk, 0, CInt(Math.Min(abytChunk.Length, intLength - msBuffer.Length)))
                    If intRead = 0 Then Throw New EndOfStreamException()
                    msBuffer.Write(abytChunk, 0, intRead)
                Loop

                Return msBuffer.ToArray()
            End Using
        End If

        ' Only the seekable path gets here. Read may return fewer bytes than requested, so the
        ' loop keeps reading at the advancing offset until the buffer is full; a 0 return means
        ' the stream ended early.
        Dim abytData(intLength - 1) As Byte, intCount As Int32 = 0

        Do Until intCount >= intLength
            Dim intIncrement As Integer = m_sStream.Read(abytData, intCount, intLength - intCount)
            If intIncrement = 0 Then Throw New EndOfStreamException()
            intCount += intIncrement
        Loop

        Return abytData
    End Function

    Private Sub WriteBytes(abytData() As Byte)
        m_sStream.Write(abytData, 0, abytData.Length)
    End Sub

#End Region

End Class
