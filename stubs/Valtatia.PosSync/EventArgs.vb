' Stand-in for the maker's terminal-sync library (Valtatia.PosSync): the terminal that raised an
' event, and the arguments of the server's and the terminal's events.

''' <summary>
''' A terminal as it named itself when it connected.
''' </summary>
Public Class PosDevice
	Public Property ClientID As Guid
	Public Property ClientName As String
	Public Property ClientVersion As Version
End Class

''' <summary>
''' The terminal that sent a message; a handler that sets RequestDenied refuses it.
''' </summary>
Public Class PosDeviceEventArgs
	Inherits EventArgs
	Public Property PosDevice As PosDevice
	Public Property RequestDenied As Boolean
End Class

Public Class PosNotifyClientOnlineEventArgs
	Inherits PosDeviceEventArgs
End Class

Public Class PosNotifyClientOfflineEventArgs
	Inherits PosDeviceEventArgs
End Class

Public Class PosDeviceLostEventArgs
	Inherits PosDeviceEventArgs
End Class

''' <summary>
''' A terminal's message about one sale.
''' </summary>
Public Class PosSaleEventArgs
	Inherits PosDeviceEventArgs
	Public Property SaleID As Long
End Class

Public Class PosNotifySaleCreatedEventArgs
	Inherits PosSaleEventArgs
End Class

Public Class PosNotifySaleCompletedEventArgs
	Inherits PosSaleEventArgs
End Class

Public Class PosNotifySaleUnloadedEventArgs
	Inherits PosSaleEventArgs
End Class

Public Class PosNotifySaleDeletedEventArgs
	Inherits PosSaleEventArgs
End Class

Public Class PosRequestSaleOwnershipEventArgs
	Inherits PosSaleEventArgs
End Class

Public Class PosNotifySaleInTenderEventArgs
	Inherits PosSaleEventArgs
	Public Property TenderState As Boolean
End Class

Public Class PosRequestOperatorLogOnEventArgs
	Inherits PosDeviceEventArgs
	Public Property OperatorCode As Integer
	''' <summary>
	''' The operator's sale, handed back to the terminal when the log-on is granted.
	''' </summary>
	Public Property SaleID As Long?
End Class

Public Class PosNotifyOperatorLoggedOffEventArgs
	Inherits PosDeviceEventArgs
	Public Property OperatorCode As Integer
End Class

Public Class PosNotifyOperatorUpdatedEventArgs
	Inherits PosDeviceEventArgs
	Public Property OperatorCode As Integer?
	Public Property SaleID As Long?
	Public Property Total As Decimal?
	Public Property InTender As Boolean?
End Class

Public Class PosRequestOperatorStatusesEventArgs
	Inherits PosDeviceEventArgs
	Public Property OperatorStatuses As List(Of OperatorStatus)
End Class

''' <summary>
''' The server's answer to RequestOperatorLogOn.
''' </summary>
Public Class PosOperatorLogOnResult
	Public Property Success As Boolean
	Public Property SaleID As Long?
End Class

''' <summary>
''' The server asks this terminal to let go of an operator or a sale; setting RequestDenied refuses.
''' </summary>
Public Class ServerRequestLogOutOperatorEventArgs
	Inherits EventArgs
	Public Property OperatorCode As Integer
	Public Property RequestDenied As Boolean
End Class

Public Class ServerRequestUnloadSaleEventArgs
	Inherits EventArgs
	Public Property SaleID As Long
	Public Property RequestDenied As Boolean
End Class

Public Class ServerBroadcastUserUpdatedEventArgs
	Inherits EventArgs
	Public Property OperatorCode As Integer
	Public Property Terminal As String
	Public Property SaleID As Long?
	Public Property Total As Decimal?
	Public Property InTender As Boolean?
End Class
