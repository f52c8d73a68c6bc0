''' <summary>
''' Config and operator state as the program reads and writes them in the POS database.
''' </summary>
Public Class DataStoreTests
	Implements IDisposable

	''' <summary>
	''' xUnit makes a new instance of this class for each Fact and calls Dispose after it, so every
	''' test gets its own TestDatabase object.
	''' </summary>
	Private ReadOnly m_tdDatabase As New TestDatabase()

	Public Sub Dispose() Implements IDisposable.Dispose
		m_tdDatabase.Dispose()
	End Sub

	Private Sub AddConfigRow(ByVal strKey As String, ByVal strValue As String, ByVal strDescription As String)
		m_tdDatabase.Query("INSERT INTO [Config] ([fldConfigKey], [fldConfigValue], [ConfigDescription]) VALUES (@p0, @p1, @p2)", strKey, strValue, strDescription)
	End Sub

	Private Function ConfigColumn(ByVal strColumn As String, ByVal strKey As String) As Object
		Return m_tdDatabase.Query("SELECT [" & strColumn & "] FROM [Config] WHERE [fldConfigKey] = @p0", strKey)
	End Function

	<Fact>
	Public Sub LoadConfig_ParsesValues_IgnoresUnparsable_RewritesChangedDescription()
		AddConfigRow("POSSyncServer", "till-server", "Sync server address to use for POS terminals to talk to each other.")
		AddConfigRow("POSSyncPort", "not a number", "Sync server port to use for POS temrinals to talk to each other.")
		AddConfigRow("POSSyncMonitorPort", "40000", "old text")
		Dim cfgConfig As New Config()

		cfgConfig.LoadConfig(m_tdDatabase.ConnectionString)

		Assert.Equal("till-server", cfgConfig.SyncServer)
		Assert.Equal(32019, cfgConfig.SyncPort)
		Assert.Equal(40000, cfgConfig.SyncMonitorPort)
		Assert.Equal("not a number", ConfigColumn("fldConfigValue", "POSSyncPort"))
		Assert.Equal("Sync server monitor port to use for the POS Monitor application.", ConfigColumn("ConfigDescription", "POSSyncMonitorPort"))
	End Sub

	<Fact>
	Public Sub SaveConfig_UpdatesExistingKeyAndInsertsMissingOnes()
		' Only POSSyncPort exists before the save, with a NULL description. Afterwards there must
		' be exactly three rows: that one updated in place with its NULL kept, and the two missing
		' keys inserted.
		AddConfigRow("POSSyncPort", "1", Nothing)
		Dim cfgConfig As New Config With {.SyncServer = "till-server", .SyncPort = 5000, .SyncMonitorPort = 5001}

		cfgConfig.SaveConfig(m_tdDatabase.ConnectionString)

		' This is written as 3L because the boxed count is compared with Equals, and a Long never
		' equals an Integer there.
		Assert.Equal(3L, m_tdDatabase.Query("SELECT COUNT(*) FROM [Config]"))
		Assert.Equal("5000", ConfigColumn("fldConfigValue", "POSSyncPort"))
		Assert.Equal(DBNull.Value, ConfigColumn("ConfigDescription", "POSSyncPort"))
		Assert.Equal("5001", ConfigColumn("fldConfigValue", "POSSyncMonitorPort"))
		Assert.Equal("Sync server monitor port to use for the POS Monitor application.", ConfigColumn("ConfigDescription", "POSSyncMonitorPort"))
		Assert.Equal("till-server", ConfigColumn("fldConfigValue", "POSSyncServer"))
	End Sub

	<Fact>
	Public Sub SaveOperators_PairsRowsByPosition_KeepsNulls()
		DatabaseUpgrade.DoDatabaseUpgrade()
		DataStoreOperator.SaveOperators(New List(Of OperatorInformation) From {
			New OperatorInformation With {.OperatorCode = 1, .TerminalName = "Till 1", .SaleID = 10, .Total = 2.5D, .InTender = True},
			New OperatorInformation With {.OperatorCode = 2}})
		' The first row's ID is kept so that a later one-operator save can be checked to reuse
		' that row rather than insert a new one.
		Dim lngFirstID As Long = CLng(m_tdDatabase.Query("SELECT MIN([ID]) FROM [PosSyncOperatorState]"))

		Dim lstLoaded As List(Of OperatorInformation) = DataStoreOperator.LoadOperators()
		' The total is formatted with the current culture's "C2" currency format, so the expected
		' text uses the same call. True shows as "YES".
		Assert.Equal("OperatorCode=1, TerminalName=Till 1, SaleID=10, Total=" & 2.5D.ToString("C2") & ", InTender=YES", lstLoaded(0).ToString())
		' Unset nullable fields print "-", while an unset InTender prints "no".
		Assert.Equal("OperatorCode=2, TerminalName=-, SaleID=-, Total=-, InTender=no", lstLoaded(1).ToString())

		DataStoreOperator.SaveOperators(New List(Of OperatorInformation) From {New OperatorInformation With {.OperatorCode = 3}})
		Assert.Equal(3, DataStoreOperator.LoadOperators().Single().OperatorCode)
		Assert.Equal(lngFirstID, CLng(m_tdDatabase.Query("SELECT [ID] FROM [PosSyncOperatorState]")))

		' The store grows back from one row to two, and the codes come back in the order they were
		' saved.
		DataStoreOperator.SaveOperators(New List(Of OperatorInformation) From {New OperatorInformation With {.OperatorCode = 3}, New OperatorInformation With {.OperatorCode = 4}})
		Assert.Equal({3, 4}, DataStoreOperator.LoadOperators().Select(Function(oiOperator) oiOperator.OperatorCode).ToArray())
	End Sub
End Class
