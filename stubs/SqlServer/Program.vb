' Stand-in for SQL Server, the POS database server: listens for TDS on 127.0.0.1 and hands the SQL
' to a SQLite database file. Arguments: [port] [database file], default 1433 pos.db.

Module Program
	Sub Main(ByVal args() As String)
		Dim intPort As Integer = If(args.Length > 0, Integer.Parse(args(0)), 1433)
		Dim strDatabaseFile As String = If(args.Length > 1, args(1), "pos.db")
		Dim tsServer As New TdsServer(intPort, strDatabaseFile)
		tsServer.Start()
		Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & intPort & ", database " & IO.Path.GetFullPath(strDatabaseFile))
		Threading.Thread.Sleep(Threading.Timeout.Infinite)
	End Sub
End Module
