' Turns status and log messages into byte arrays and back. Parse reads a leading type byte and
' then, according to that type, the fields the message carries, using NetworkStreamBinary over a
' MemoryStream. Compile writes the same fields in the same order, so the two Select blocks must
' always be changed together. An optional field is marked in one of two ways: by a Boolean before
' the value (OperatorChanged), or by a flags byte from GetFlags whose bits say which values
' follow. Each constructor fills only the properties one group of types needs, and the rest stay
' Nothing.
Imports System.IO
Imports Valtatia.Logging

Friend Class Packet

#Region "  Properties  "

    Public Property PacketType As PacketTypeEnum

    Public Property ClientID As System.Guid

    Public Property TerminalName As String

    Public Property TerminalVersion As System.Version

    Public Property OperatorCode As Integer?

    Public Property SaleID As Long?

    Public Property Total As Decimal?

    Public Property InTender As Boolean?

    Public Property LogLevel As LogLevel

    Public Property LogText As String

    Public Property TerminalStatuses As List(Of TerminalStatus)

    Public Property OperatorStatuses As List(Of OperatorStatus)

#End Region

#Region "  Constructors  "

    ''' <summary>
    ''' Used by Parse, which creates an empty packet and fills properties as it reads them.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(ptePacketType As PacketTypeEnum, gClientID As System.Guid)
        PacketType = ptePacketType
        ClientID = gClientID
    End Sub

    Public Sub New(ptePacketType As PacketTypeEnum, llLogLevel As LogLevel, strLogText As String)
        PacketType = ptePacketType
        LogLevel = llLogLevel
        LogText = strLogText
    End Sub

    Public Sub New(ptePacketType As PacketTypeEnum, gClientID As System.Guid, strTerminalName As String, vTerminalVersion As System.Version)
        PacketType = ptePacketType
        ClientID = gClientID
        TerminalName = strTerminalName
        TerminalVersion = vTerminalVersion
    End Sub

    Public Sub New(ptePacketType As PacketTypeEnum, intOperatorCode As Integer?)
        PacketType = ptePacketType
        OperatorCode = intOperatorCode
    End Sub

    Public Sub New(ptePacketType As PacketTypeEnum, gClientID As System.Guid, intOperatorCode As Integer?)
        PacketType = ptePacketType
        ClientID = gClientID
        OperatorCode = intOperatorCode
    End Sub

    ''' <summary>
    ''' Matches what Compile writes for the sale and tender-mode types, which carry only a client ID
    ''' and a sale ID.
    ''' </summary>
    Public Sub New(ptePacketType As PacketTypeEnum, gClientID As System.Guid, lngSaleID As Int64)
        PacketType = ptePacketType
        ClientID = gClientID
        SaleID = lngSaleID
    End Sub

    Public Sub New(ptePacketType As PacketTypeEnum, gClientID As System.Guid, lngSaleID As Int64, decTotal As Decimal, blnInTender As Boolean)
        PacketType = ptePacketType
        ClientID = gClientID
        SaleID = lngSaleID
        Total = decTotal
        InTender = blnInTender
    End Sub

    ''' <summary>
    ''' Fills what Compile writes for OperatorUpdated: the operator code plus four optional values.
    ''' Each value that is Nothing is left out of the message. ClientID stays empty because that
    ''' message carries none.
    ''' </summary>
    Public Sub New(ptePacketType As PacketTypeEnum, intOperatorCode As Integer, strTerminalName As String, lngSaleID As Int64?, decTotal As Decimal?, blnInTender As Boolean?)
        PacketType = ptePacketType
        TerminalName = strTerminalName
        OperatorCode = intOperatorCode
        SaleID = lngSaleID
        Total = decTotal
        InTender = blnInTender
    End Sub

    Public Sub New(ptePacketType As PacketTypeEnum, lstTerminalStatuses As List(Of TerminalStatus), lstOperatorStatuses As List(Of OperatorStatus))
        PacketType = ptePacketType
        TerminalStatuses = lstTerminalStatuses
        OperatorStatuses = lstOperatorStatuses
    End Sub

#End Region

#Region "  Methods  "

    ''' <summary>
    ''' Returns Nothing when the type byte matches no case below. A message shorter than its fields
    ''' raises EndOfStreamException from ReadBytes, and any bytes after the last field are ignored.
    ''' </summary>
    Public Shared Function Parse(abytData() As Byte) As Packet
        Dim pReturn As New Packet

        Using msStream As New MemoryStream(abytData)
            Dim nsBinary As New NetworkStreamBinary(msStream)

            pReturn.PacketType = CType(nsBinary.ReadByte(), PacketTypeEnum)

            Select Case pReturn.PacketType
                Case PacketTypeEnum.ClientOnline
                    pReturn.ClientID = nsBinary.ReadGuid
                    pReturn.TerminalName = nsBinary.ReadString
                    pReturn.TerminalVersion = nsBinary.ReadVersion
                    Return pReturn

                Case PacketTypeEnum.ClientOffline, PacketTypeEnum.ClientTimeout
                    pReturn.ClientID = nsBinary.ReadGuid
                    Return pReturn

                Case PacketTypeEnum.OperatorChanged
                    pReturn.ClientID = nsBinary.ReadGuid
                    ' A presence Boolean comes before the operator code. When it is False, no code
                    ' follows and OperatorCode stays Nothing.
                    Dim blnHasOperator As Boolean = nsBinary.ReadBoolean
                    If blnHasOperator Then pReturn.OperatorCode = nsBinary.ReadInteger
                    Return pReturn

                Case PacketTypeEnum.SaleCreated, PacketTypeEnum.SaleLoaded, PacketTypeEnum.SaleCancelled, PacketTypeEnum.SaleUnloaded, PacketTypeEnum.SaleCompleted, PacketTypeEnum.EnterTenderMode, PacketTypeEnum.LeaveTenderMode
                    pReturn.ClientID = nsBinary.ReadGuid
                    pReturn.SaleID = nsBinary.ReadLong
                    Return pReturn

                Case PacketTypeEnum.SaleUpdated
                    pReturn.ClientID = nsBinary.ReadGuid
                    pReturn.SaleID = nsBinary.ReadLong
                    pReturn.Total = nsBinary.ReadDecimal
                    Return pReturn

                Case PacketTypeEnum.OperatorUpdated
                    pReturn.OperatorCode = nsBinary.ReadInteger

                    ' The present values follow in bit order: name (1), sale ID (2), total (4),
                    ' tender flag (8). Flags 6 means a Long and then a Decimal follow, and nothing
                    ' else.
                    Dim bytFlags As Byte = nsBinary.ReadByte

                    If (bytFlags And 1) <> 0 Then pReturn.TerminalName = nsBinary.ReadString
                    If (bytFlags And 2) <> 0 Then pReturn.SaleID = nsBinary.ReadLong
                    If (bytFlags And 4) <> 0 Then pReturn.Total = nsBinary.ReadDecimal
                    If (bytFlags And 8) <> 0 Then pReturn.InTender = nsBinary.ReadBoolean

                    Return pReturn

                Case PacketTypeEnum.Log
                    pReturn.LogLevel = CType(nsBinary.ReadByte(), LogLevel)
                    pReturn.LogText = nsBinary.ReadString
                    Return pReturn

                Case PacketTypeEnum.FullStatusUpdate
                    pReturn.TerminalStatuses = New List(Of TerminalStatus)

                    ' The count is read once, as the loop's upper bound. A count of 0, or a
                    ' negative count, gives no iterations and leaves an empty list.
                    For iLoop As Integer = 0 To nsBinary.ReadInteger - 1
                        Dim tsTerminalStatus As New TerminalStatus
                        ' Each entry starts with its own flags byte, then the client ID, name and
                        ' version that are always present, then only the flagged values.
                        Dim bytFlags As Byte = nsBinary.ReadByte
                        tsTerminalStatus.ClientID = nsBinary.ReadGuid
                        tsTerminalStatus.TerminalName = nsBinary.ReadString
                        tsTerminalStatus.TerminalVersion = nsBinary.ReadVersion
                        If (bytFlags And 1) <> 0 Then tsTerminalStatus.OperatorCode = nsBinary.ReadInteger
                        If (bytFlags And 2) <> 0 Then tsTerminalStatus.SaleID = nsBinary.ReadLong
                        If (bytFlags And 4) <> 0 Then tsTerminalStatus.Total = nsBinary.ReadDecimal
                        If (bytFlags And 8) <> 0 Then tsTerminalStatus.InTender = nsBinary.ReadBoolean
                        pReturn.TerminalStatuses.Add(tsTerminalStatus)
                    Next

                    ' Operator entries follow straight after the last terminal entry, preceded by
                    ' their own Int32 count.
                    pReturn.OperatorStatuses = New List(Of OperatorStatus)

                    For iLoop As Integer = 0 To nsBinary.ReadInteger - 1
                        Dim osOperatorStatus As New OperatorStatus
                        Dim bytFlags As Byte = nsBinary.ReadByte
                        osOperatorStatus.OperatorCode = nsBinary.ReadInteger
                        If (bytFlags And 1) <> 0 Then osOperatorStatus.TerminalName = nsBinary.ReadString
                        If (bytFlags And 2) <> 0 Then osOperatorStatus.SaleID = nsBinary.ReadLong
                        If (bytFlags And 4) <> 0 Then osOperatorStatus.Total = nsBinary.ReadDecimal
                        If (bytFlags And 8) <> 0 Then osOperatorStatus.InTender = nsBinary.ReadBoolean
                        pReturn.OperatorStatuses.Add(osOperatorStatus)
                    Next

                    Return pReturn

            End Select
        End Using

        ' Reached only when the type byte matched no case.
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes this message as Parse reads it: the type byte, then the same fields in the same
    ''' order, with the same presence flags.
    ''' </summary>
    Public Function Compile() As Byte()
        Using msStream As New MemoryStream()
            Dim nsBinary As New NetworkStreamBinary(msStream)

            ' The type is written as one byte, so its enum value must lie between 0 and 255.
            nsBinary.WriteByte(CByte(PacketType))

            Select Case PacketType
                Case PacketTypeEnum.ClientOnline
                    nsBinary.WriteGuid(ClientID)
                    nsBinary.WriteString(TerminalName)
                    nsBinary.WriteVersion(TerminalVersion)

                Case PacketTypeEnum.ClientOffline, PacketTypeEnum.ClientTimeout
                    nsBinary.WriteGuid(ClientID)

                Case PacketTypeEnum.OperatorChanged
                    nsBinary.WriteGuid(ClientID)
                    nsBinary.WriteBoolean(OperatorCode.HasValue)
                    If OperatorCode.HasValue Then nsBinary.WriteInteger(OperatorCode.Value)

                Case PacketTypeEnum.SaleCreated, PacketTypeEnum.SaleLoaded, PacketTypeEnum.SaleCancelled, PacketTypeEnum.SaleUnloaded, PacketTypeEnum.SaleCompleted, PacketTypeEnum.EnterTenderMode, PacketTypeEnum.LeaveTenderMode
                    nsBinary.WriteGuid(ClientID)
                    ' SaleID.Value throws when SaleID is Nothing, so these types need a sale ID
                    ' set, as the matching constructors do.
                    nsBinary.WriteLong(SaleID.Value)

                Case PacketTypeEnum.SaleUpdated
                    nsBinary.WriteGuid(ClientID)
                    nsBinary.WriteLong(SaleID.Value)
                    nsBinary.WriteDecimal(Total.Value)

                Case PacketTypeEnum.OperatorUpdated
                    ' OperatorCode must have a value here. The flags byte goes out before any
                    ' optional value so that Parse knows which ones to read.
                    nsBinary.WriteInteger(OperatorCode.Value)
                    ' Example: a name, SaleID 42, no Total and InTender False give flags 1+2+8 =
                    ' 11. The body is then the name, the Long 42 and a 0 byte. False still counts
                    ' as present.
                    nsBinary.WriteByte(GetFlags(TerminalName IsNot Nothing, SaleID, Total, InTender))
                    If TerminalName IsNot Nothing Then nsBinary.WriteString(TerminalName)
                    WriteOptionalValues(nsBinary, SaleID, Total, InTender)

                Case PacketTypeEnum.Log
                    nsBinary.WriteByte(CByte(LogLevel))
                    nsBinary.WriteString(LogText)

                Case PacketTypeEnum.FullStatusUpdate
                    ' Both status lists must be non-null, even when empty, because each count is
                    ' written without a check.
                    nsBinary.WriteInteger(TerminalStatuses.Count)
                    For Each tsTerminalStatus As TerminalStatus In TerminalStatuses
                        ' The operator code takes bit 1 here, where OperatorUpdated has the name.
                        nsBinary.WriteByte(GetFlags(tsTerminalStatus.OperatorCode.HasValue, tsTerminalStatus.SaleID, tsTerminalStatus.Total, tsTerminalStatus.InTender))
                        nsBinary.WriteGuid(tsTerminalStatus.ClientID)
                        ' Name and version carry no flag, so every terminal entry needs both set.
                        nsBinary.WriteString(tsTerminalStatus.TerminalName)
                        nsBinary.WriteVersion(tsTerminalStatus.TerminalVersion)
                        If tsTerminalStatus.OperatorCode.HasValue Then nsBinary.WriteInteger(tsTerminalStatus.OperatorCode.Value)
                        WriteOptionalValues(nsBinary, tsTerminalStatus.SaleID, tsTerminalStatus.Total, tsTerminalStatus.InTender)
                    Next

                    ' The operator count is written only after every terminal entry, which is
                    ' where Parse looks for it.
                    nsBinary.WriteInteger(OperatorStatuses.Count)
                    For Each osOperatorStatus As OperatorStatus In OperatorStatuses
                        nsBinary.WriteByte(GetFlags(osOperatorStatus.TerminalName IsNot Nothing, osOperatorStatus.SaleID, osOperatorStatus.Total, osOperatorStatus.InTender))
                        nsBinary.WriteInteger(osOperatorStatus.OperatorCode)
                        If osOperatorStatus.TerminalName IsNot Nothing Then nsBinary.WriteString(osOperatorStatus.TerminalName)
                        WriteOptionalValues(nsBinary, osOperatorStatus.SaleID, osOperatorStatus.Total, osOperatorStatus.InTender)
                    Next

            End Select

            Return msStream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Bit 1 is the name (the operator code in a terminal entry), 2 the sale ID, 4 the total and 8
    ''' the tender flag.
    ''' </summary>
    Private Shared Function GetFlags(blnFirst As Boolean, lngSaleID As Long?, decTotal As Decimal?, blnInTender As Boolean?) As Byte
        ' Example: (True, Nothing, 9.5, True) gives 1 Or 0 Or 4 Or 8 = 13.
        Return CByte(If(blnFirst, 1, 0) Or If(lngSaleID.HasValue, 2, 0) Or If(decTotal.HasValue, 4, 0) Or If(blnInTender.HasValue, 8, 0))
    End Function

    Private Shared Sub WriteOptionalValues(nsBinary As NetworkStreamBinary, lngSaleID As Long?, decTotal As Decimal?, blnInTender As Boolean?)
        ' Writes the values in the order of flag bits 2, 4 and 8, the order Parse reads them. Only
        ' values that are present are written, in step with the bits GetFlags set for the same
        ' arguments.
        If lngSaleID.HasValue Then nsBinary.WriteLong(lngSaleID.Value)
        If decTotal.HasValue Then nsBinary.WriteDecimal(decTotal.Value)
        If blnInTender.HasValue Then nsBinary.WriteBoolean(blnInTender.Value)
    End Sub

#End Region

End Class
