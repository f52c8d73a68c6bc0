' Holds the reported state of one client, including its current sale and whether it is in tender,
' and renders it as a one-line summary.
Imports Valtatia.PosSync

Public Class ClientInformation

    Public Property ClientID As Guid

    Public Property ClientName As String

    Public Property ClientVersion As Version

    Public Property OperatorCode As Integer?

    Public Property SaleID As Long?

    Public Property Total As Decimal?

    Public Property InTender As Boolean

    Public Overrides Function ToString() As String
        ' Absent values print as a dash, and Total uses the current culture's two-decimal currency
        ' format.
        Return "ClientName=" & If(ClientName, "-") & ", OperatorCode=" & If(OperatorCode.HasValue, OperatorCode.Value, "-") & ", SaleID=" & If(SaleID.HasValue, SaleID.Value, "-") & ", Total=" & If(Total.HasValue, Total.Value.ToString("C2"), "-") & ", InTender=" & If(InTender, "YES", "no")
    End Function

End Class
