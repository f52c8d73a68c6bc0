' Holds one operator's state, the terminal in use and any sale in progress, with a one-line text
' summary.
Imports Valtatia.PosSync

Public Class OperatorInformation

    Public Property OperatorCode As Integer

    Public Property TerminalName As String

    Public Property SaleID As Long?

    Public Property Total As Decimal?

    Public Property InTender As Boolean

    Public Overrides Function ToString() As String
        ' A missing terminal, sale or total prints as a dash.
        Return "OperatorCode=" & OperatorCode & ", TerminalName=" & If(TerminalName, "-") & ", SaleID=" & If(SaleID.HasValue, SaleID.Value, "-") & ", Total=" & If(Total.HasValue, Total.Value.ToString("C2"), "-") & ", InTender=" & If(InTender, "YES", "no")
    End Function

End Class
