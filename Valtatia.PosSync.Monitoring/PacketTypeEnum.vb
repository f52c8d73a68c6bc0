''' <summary>
''' Message kinds a monitoring client receives, covering terminal presence, operator changes, sale
''' lifecycle, log output and a full-status snapshot.
''' </summary>
Public Enum PacketTypeEnum
    ClientOnline
    ClientOffline
    ClientTimeout

    OperatorChanged

    SaleCreated
    SaleLoaded
    SaleCancelled
    SaleUnloaded
    SaleUpdated
    SaleCompleted
    EnterTenderMode
    LeaveTenderMode

    OperatorUpdated

    Log

    FullStatusUpdate
End Enum
