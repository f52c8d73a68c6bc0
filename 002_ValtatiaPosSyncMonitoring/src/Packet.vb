Imports System.IO
Imports Valtatia.Logging

''' <summary>
''' One monitoring message. The first byte is the packet type, which decides which properties are
''' filled; the rest stay Nothing.
''' </summary>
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
    ''' Used only by Parse, which fills the properties as it reads.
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
    ''' Reads one message from a complete byte array. It returns Nothing for an unknown type byte
    ''' and throws an EndOfStreamException when the array is too short. Trailing bytes are ignored.
    ''' </summary>
    Public Shared Function Parse(abytData() As Byte) As Packet
        Dim pReturn As New Packet

        Using msStream As New MemoryStream(abytData)
            Dim nsBinary As New NetworkStreamBinary(msStream)

            ' CType does not check the value against the enum, so an unknown byte falls through
            ' the Select to Return Nothing.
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
                    ' The presence byte comes before the code. When it is zero, no code follows
                    ' and OperatorCode stays Nothing.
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

                    ' Bit 1 is the name, 2 the sale ID, 4 the total and 8 the tender flag, and the
                    ' present fields follow in that order. Flags 6 means a sale ID and then a
                    ' total. Higher bits are ignored.
                    Dim bytFlags As Byte = nsBinary.ReadByte

                    If (bytFlags And 1) <> 0 Then pReturn.TerminalName = nsBinary.ReadString
                    If (bytFlags And 2) <> 0 Then pReturn.SaleID = nsBinary.ReadLong
                    If (bytFlags And 4) <> 0 Then pReturn.Total = nsBinary.ReadDecimal
                    If (bytFlags And 8) <> 0 Then pReturn.InTender = nsBinary.ReadBoolean

                    Return pReturn

                Case PacketTypeEnum.Log
                    ' The log level travels as one byte and is cast without a range check.
                    pReturn.LogLevel = CType(nsBinary.ReadByte(), LogLevel)
                    pReturn.LogText = nsBinary.ReadString
                    Return pReturn

                Case PacketTypeEnum.FullStatusUpdate
                    pReturn.TerminalStatuses = New List(Of TerminalStatus)

                    ' The count is read once, as the loop bound, and zero or a negative count
                    ' gives an empty list.
                    For iLoop As Integer = 0 To nsBinary.ReadInteger - 1
                        Dim tsTerminalStatus As New TerminalStatus
                        ' Each terminal entry is a flags byte, identifier, name and version, then
                        ' the optional fields chosen by the same bits as OperatorUpdated.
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

                    ' The operator count follows directly after the last terminal entry, so every
                    ' terminal entry must be read in full first.
                    pReturn.OperatorStatuses = New List(Of OperatorStatus)

                    For iLoop As Integer = 0 To nsBinary.ReadInteger - 1
                        Dim osOperatorStatus As New OperatorStatus
                        ' Each operator entry is a flags byte and then the code, with optional
                        ' fields as in OperatorUpdated.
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

        Return Nothing
    End Function

#End Region

End Class
